' Handles property-option edit requests in Revit's external-event context for the dialog at
' ExtApp.thisApp.EditPropertyOpt, which sets request before raising the event. Save writes the
' edited option and re-reads it into OriginalOpt. For most owners it also reselects the option's
' elements and redraws its labels, all inside one transaction group. Close and SaveAndClose also
' close the dialog. The dialog's WaitingForRevit flag is cleared at the end of every request while
' the dialog reference is not Nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

''' <summary>
''' Execute acts only on RefreshLabels, Save, Close and SaveAndClose; every other value just reaches
''' the final WaitingForRevit reset.
''' </summary>
Public Enum EditPropertyOptRequest
    Save
    SaveAndClose
    Close
    RefreshLabels
    SkipRefresh
    MakeActive
    NeedsActive
    None
End Enum

Public Class EditPropertyOptHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Execute reads this once per call and never resets it, so it keeps its value until the caller
    ''' changes it.
    ''' </summary>
    Public request As EditPropertyOptRequest

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = EditPropertyOptRequest.RefreshLabels Then
            RefreshLabels(doc, ExtApp.thisApp.EditPropertyOpt.EditOpt)
        ElseIf request = EditPropertyOptRequest.Save Then
            SaveOption(uidoc)
        ElseIf request = EditPropertyOptRequest.Close Then
            ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
            ExtApp.thisApp.EditPropertyOpt.Close()
        ElseIf request = EditPropertyOptRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
            ExtApp.thisApp.EditPropertyOpt.Close()
        Else

        End If

        ' Runs after every branch, including the unhandled request values.
        If ExtApp.thisApp.EditPropertyOpt IsNot Nothing Then
            ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
        End If

    End Sub

    Private Sub SaveOption(uidoc As UIDocument)

        Dim doc = uidoc.Document
        Dim EditOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt

        ' Assimilate merges every transaction started inside the group, including the one in
        ' RefreshLabels, into a single undo entry.
        Using tg As New TransactionGroup(doc, "Save Property Option")

            tg.Start()

            ProjectTools.SavePropertyOptions(doc, EditOpt)

            ' Re-reading from the document means OriginalOpt holds the values as they were stored,
            ' not the in-memory edited copy.
            ExtApp.thisApp.EditPropertyOpt.OriginalOpt =
                SolveTools.GetPropertyOption(doc, EditOpt.Elem, False)

            ' When the option belongs to a View or to ProjectInfo, the selection and label steps
            ' are skipped entirely.
            If TypeOf EditOpt.Elem IsNot View AndAlso
                    TypeOf EditOpt.Elem IsNot ProjectInfo Then

                Dim elemids As New List(Of ElementId)
                For Each elem As Element In EditOpt.Elems
                    ' Elements deleted since the option was loaded fail IsValidObject and are left
                    ' out before their Id is read.
                    If elem.IsValidObject Then
                        elemids.Add(elem.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(elemids)

                RefreshLabels(doc, EditOpt)

            End If

            tg.Assimilate()

        End Using

    End Sub

    Private Sub RefreshLabels(doc As Document,
                              EditOpt As PropertyOpt)

        ' Ids are compared by IntegerValue, so an option stored on the active view itself gets no
        ' labels, and neither does project information.
        If EditOpt.Elem.Id.IntegerValue =
                doc.ActiveView.Id.IntegerValue OrElse
                TypeOf EditOpt.Elem Is ProjectInfo Then
            Exit Sub
        End If

        Dim newopts As New List(Of PropertyOpt)
        newopts.Add(EditOpt)

        ' Existing property-option labels in the active view are removed first, then labels are
        ' added for this one option only.
        Using t As New Transaction(doc, "Refresh Property Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc,
                                            MySchemas.PropertyOptionLabelSchema, doc.ActiveView)
            ProjectTools.AddPropertyOptionLabels(doc, newopts)
            t.Commit()
        End Using

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
