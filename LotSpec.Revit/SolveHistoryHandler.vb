Imports System.IO
Imports Autodesk.Revit.UI

''' <summary>
''' Opens (or activates) the solved file chosen in the solve history window.
''' </summary>
Public Class SolveHistoryHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Opens the file at FilePath as the active document when Revit runs this external event, or
    ''' shows a dialog when the path is empty, missing or cannot be opened; FilePath must be set
    ''' before the event is raised.
    ''' </summary>
    Public FilePath As String

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        If String.IsNullOrEmpty(FilePath) OrElse Not File.Exists(FilePath) Then
            TaskDialog.Show("LotSpec", "The solved file '" & FilePath & "' no longer exists.")
            Return
        End If
        Try
            app.OpenAndActivateDocument(FilePath)
        Catch ex As Exception
            ' Open failures are reported to the user instead of being thrown out of Execute.
            TaskDialog.Show("LotSpec", "Unable to open '" & FilePath & "': " & ex.Message)
        End Try
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "LotSpec Solve History"
    End Function
End Class
