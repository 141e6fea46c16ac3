Imports Autodesk.Revit.UI

''' <summary>
''' Runs the Dynamo graph chosen in the Dynomite window (ProjectTools.ExecuteDynamo) and reports
''' the result back to it.
''' </summary>
Public Class DynomiteHandler
    Implements IExternalEventHandler

    Public DynamoPath As String
    Public Finished As Action(Of Result)

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim r = ProjectTools.ExecuteDynamo(app, DynamoPath)
        Finished?.Invoke(r)
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "LotSpec Dynomite"
    End Function
End Class
