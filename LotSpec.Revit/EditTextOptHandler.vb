' Handles text-option edit requests for the dialog at ExtApp.thisApp.EditTextOpt, following the
' same request dispatch as the property handler. Save writes the edited TextOpt, re-reads it into
' OriginalOpt, reselects its valid elements and redraws labels, all in one transaction group.
' Unlike the property path, no owner type is exempt from selection or labelling. WaitingForRevit
' is cleared after every request.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

''' <summary>
''' SearchCondition, Measure and the other values Execute does not test only reach the closing
''' WaitingForRevit reset.
''' </summary>
Public Enum EditTextOptRequest
    Save
    SaveAndClose
    Close
    RefreshLabels
    SkipRefresh
    MakeActive
    NeedsActive
    SearchCondition
    Measure
    None
End Enum

Public Class EditTextOptHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Assigned by the caller before the external event is raised; Execute does not clear it
    ''' afterwards.
    ''' </summary>
    Public request As EditTextOptRequest

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = EditTextOptRequest.RefreshLabels Then
            RefreshLabels(doc, ExtApp.thisApp.EditTextOpt.EditOpt)
        ElseIf request = EditTextOptRequest.Save Then
            SaveOption(uidoc)
        ElseIf request = EditTextOptRequest.Close Then
            ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
            ExtApp.thisApp.EditTextOpt.Close()
        ElseIf request = EditTextOptRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
            ExtApp.thisApp.EditTextOpt.Close()
        Else

        End If

        If ExtApp.thisApp.EditTextOpt IsNot Nothing Then
            ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
        End If

    End Sub

    Private Sub SaveOption(uidoc As UIDocument)

        Dim doc = uidoc.Document
        Dim EditOpt = ExtApp.thisApp.EditTextOpt.EditOpt

        ' Assimilating the group folds the save and the label transaction into one undo step.
        Using tg As New TransactionGroup(doc, "Save Text Option")

            tg.Start()

            ProjectTools.SaveTextOptions(doc, EditOpt)

            ' OriginalOpt is reloaded from the document so that it reflects what the save actually
            ' stored.
            ExtApp.thisApp.EditTextOpt.OriginalOpt =
                SolveTools.GetTextOption(doc, EditOpt.Elem)

            Dim elemids As New List(Of ElementId)
            For Each elem As Element In EditOpt.Elems
                ' Invalid elements are filtered out before their ids are read.
                If elem.IsValidObject Then
                    elemids.Add(elem.Id)
                End If
            Next
            uidoc.Selection.SetElementIds(elemids)

            RefreshLabels(doc, EditOpt)

            tg.Assimilate()

        End Using

    End Sub

    Private Sub RefreshLabels(doc As Document,
                              EditOpt As TextOpt)

        ' AddTextOptionLabels takes a list, so the single edited option is wrapped in one.
        Dim newopts As New List(Of TextOpt)
        newopts.Add(EditOpt)

        ' Clears all text-option labels in the active view, then labels only the edited option, so
        ' earlier labels from other options disappear.
        Using t As New Transaction(doc, "Refresh Text Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc,
                                            MySchemas.TextOptionLabelSchema, doc.ActiveView)
            ProjectTools.AddTextOptionLabels(doc, newopts)
            t.Commit()
        End Using

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
