Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Public Enum EditExtOpeningAutoDimRequest
    Save
    SaveAndClose
    Close
    RefreshLabels
End Enum

''' <summary>
''' Runs the exterior opening auto dim edit window's requests on Revit's API thread. The window
''' sets request before it raises the external event (held on its EditOpt).
''' </summary>
Public Class EditExtOpeningAutoDimHandler
    Implements IExternalEventHandler

    Public request As EditExtOpeningAutoDimRequest

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document
        Dim win = ExtApp.thisApp.EditExtOpeningAutoDim
        If win Is Nothing Then Return

        Try
            If request = EditExtOpeningAutoDimRequest.RefreshLabels Then
                RefreshLabels(doc, win.EditOpt)
            ElseIf request = EditExtOpeningAutoDimRequest.Save Then
                SaveOption(uidoc, win)
            ElseIf request = EditExtOpeningAutoDimRequest.Close Then
                win.Close()
            ElseIf request = EditExtOpeningAutoDimRequest.SaveAndClose Then
                ' Saves before Close, so EditOpt is read while the window still holds it.
                SaveOption(uidoc, win)
                win.Close()
            End If
        Finally
            ' Cleared after every request, also a failed one, so the window is never left waiting.
            win.WaitingForRevit = False
        End Try

    End Sub

    Private Sub SaveOption(uidoc As UIDocument, win As Views.EditExtOpeningAutoDim)

        Dim doc = uidoc.Document
        Dim EditOpt = win.EditOpt

        ' Assimilate merges the save and the label transaction into one undo step.
        Using tg As New TransactionGroup(doc, "Save Exterior Opening Auto Dim")

            tg.Start()

            ProjectTools.SaveExtOpeningAutoDims(doc, EditOpt)

            ' Read back from the element and prepared like the original ExtApp gives the window.
            win.OriginalOpt = SolveTools.GetExtOpeningAutoDim(doc, EditOpt.Elem)
            win.OriginalOpt.PrepareForEdit(doc)

            uidoc.Selection.SetElementIds(EditOpt.Elems.Where(Function(e) e.IsValidObject).Select(Function(e) e.Id).ToList)

            RefreshLabels(doc, EditOpt)

            tg.Assimilate()

        End Using

    End Sub

    ''' <summary>
    ''' Deletes every exterior opening auto dim label in the active view and labels only EditOpt.
    ''' </summary>
    Private Sub RefreshLabels(doc As Document, EditOpt As ExtOpeningAutoDim)

        Using t As New Transaction(doc, "Refresh Exterior Opening Auto Dim Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, doc.ActiveView)
            ProjectTools.AddExtOpeningAutoDimLabels(doc, New List(Of ExtOpeningAutoDim) From {EditOpt})
            t.Commit()
        End Using

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "Edit Exterior Opening Auto Dim"
    End Function

End Class
