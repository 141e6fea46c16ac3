Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Public Enum EditTransOptRequest
    Save
    SaveAndClose
    Close
    RefreshLabels
End Enum

''' <summary>
''' Runs the transform edit window's requests on Revit's API thread. The window sets request
''' before it raises the external event (held on its EditOpt).
''' </summary>
Public Class EditTransOptHandler
    Implements IExternalEventHandler

    Public request As EditTransOptRequest

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document
        Dim win = ExtApp.thisApp.EditTransformOpt
        If win Is Nothing Then Return

        Try
            If request = EditTransOptRequest.RefreshLabels Then
                RefreshLabels(doc, win.EditOpt)
            ElseIf request = EditTransOptRequest.Save Then
                SaveOption(uidoc, win)
            ElseIf request = EditTransOptRequest.Close Then
                win.Close()
            ElseIf request = EditTransOptRequest.SaveAndClose Then
                ' Saves before Close, so EditOpt is read while the window still holds it.
                SaveOption(uidoc, win)
                win.Close()
            End If
        Finally
            ' Cleared after every request, also a failed one, so the window is never left waiting.
            win.WaitingForRevit = False
        End Try

    End Sub

    Private Sub SaveOption(uidoc As UIDocument, win As Views.EditTransformOpt)

        Dim doc = uidoc.Document
        Dim EditOpt = win.EditOpt

        ' Assimilate merges the save and the label transaction into one undo step.
        Using tg As New TransactionGroup(doc, "Save Transform Option")

            tg.Start()

            ProjectTools.SaveTransformOptions(doc, EditOpt)

            ' Read back from the element, so OriginalOpt matches what was stored.
            win.OriginalOpt = SolveTools.GetTransformOption(doc, EditOpt.Elem)

            uidoc.Selection.SetElementIds(EditOpt.Elems.Where(Function(e) e.IsValidObject).Select(Function(e) e.Id).ToList)

            RefreshLabels(doc, EditOpt)

            tg.Assimilate()

        End Using

    End Sub

    ''' <summary>
    ''' Deletes every transform option label in the active view and labels only EditOpt.
    ''' </summary>
    Private Sub RefreshLabels(doc As Document, EditOpt As TransformOpt)

        Using t As New Transaction(doc, "Refresh Transform Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)
            ProjectTools.AddTransformOptionLabels(doc, New List(Of TransformOpt) From {EditOpt})
            t.Commit()
        End Using

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "Edit Transform Option"
    End Function

End Class
