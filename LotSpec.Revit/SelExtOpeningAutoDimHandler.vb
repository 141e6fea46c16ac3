' Handles the exterior-opening auto-dim window's requests inside Revit's external-event callback.
' A request is either a selection change, removal of the chosen option, or opening that option's
' edit dialog. Execute picks the branch from the request field. The two branches that change the
' document run inside a TransactionGroup, and Assimilate folds that group into one undo step.
' RefreshSelection prunes dead elements and empty options from the shared Opts list and copies
' SelOpt's elements into Revit's selection; RefreshLabels then redraws the labels for that single
' option. WaitingForRevit is cleared at the end whenever the window is still held.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Public Class SelExtOpeningAutoDimHandler
    Implements Autodesk.Revit.UI.IExternalEventHandler


    ''' <summary>
    ''' The caller sets this before raising the event; a value that matches no branch changes
    ''' nothing and only clears WaitingForRevit.
    ''' </summary>
    Public request As SelExtOpeningAutoDimRequest
    ''' <summary>
    ''' Schema of the entity that ties an element to its option; the remove branch deletes this
    ''' entity from each element.
    ''' </summary>
    Private schem = MySchemas.ExtOpeningAutoDimSchema

    Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = SelExtOpeningAutoDimRequest.SelChanged Then

            Using tg As New TransactionGroup(doc, "Select Exterior Opening Auto Dim")
                tg.Start()

                ' False means every option became empty and the window was closed, so no labels
                ' are redrawn and the group ends without any transaction.
                If RefreshSelection(uidoc) Then
                    RefreshLabels(doc, ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt)
                End If

                tg.Assimilate()
            End Using

        ElseIf request = SelExtOpeningAutoDimRequest.RemoveOpt Then

            Dim SelOpt = ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt

            Using tg As New TransactionGroup(doc, "Remove Exterior Opening Auto Dim")
                tg.Start()

                'Remove Entities from Elements in Option
                Using t As New Transaction(uidoc.Document, "Remove Exterior Opening Auto Dim")
                    t.Start()

                    For Each el In SelOpt.Elems
                        ' Elements deleted from the model can remain in the list, so validity is
                        ' checked before GetEntity touches them.
                        If el.IsValidObject AndAlso el.GetEntity(schem).IsValid Then
                            el.DeleteEntity(schem)
                        End If
                    Next

                    t.Commit()
                End Using

                'Check if there is a selection similar to input Option
                Dim SelOptList = ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Where(Function(TmpOpt) TmpOpt IsNot SelOpt AndAlso TmpOpt.Conditions.Count > 0 AndAlso TmpOpt.Conditions(0).ViewId Is Nothing).ToList
                Dim NewSelOpt As ExtOpeningAutoDim
                If SelOptList.Count > 0 Then
                    'Similar selected option found, moving element to that 
                    NewSelOpt = SelOptList(0)
                    For Each el In SelOpt.Elems
                        NewSelOpt.Elems.Add(el)
                    Next
                Else
                    'No similar selected option found, creating new
                    NewSelOpt = New ExtOpeningAutoDim()
                    NewSelOpt.Elem = SelOpt.Elem
                    ' The list is copied so the new option does not share the collection of the
                    ' option being removed.
                    NewSelOpt.Elems = New ObjectModel.ObservableCollection(Of Autodesk.Revit.DB.Element)(SelOpt.Elems.ToList)
                    ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Add(NewSelOpt)
                End If
                ' SelOpt is repointed before the old option leaves Opts, so the window never holds
                ' an option that is absent from the list.
                ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt = NewSelOpt

                ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Remove(SelOpt)

                'Refresh Selection
                Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
                For Each el As Autodesk.Revit.DB.Element In NewSelOpt.Elems
                    ' Invalid elements are skipped here because this path runs no pruning before
                    ' it builds the selection.
                    If el.IsValidObject Then SelElIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(SelElIds)

                'Refresh Labels
                RefreshLabels(doc, NewSelOpt)

                tg.Assimilate()
            End Using

        ElseIf request = SelExtOpeningAutoDimRequest.ShowEditDialog Then

            ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(app, ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt)

            'Exit SelectParamOption Dialog
            ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = False
            ExtApp.thisApp.SelExtOpeningAutoDim.Close()

        End If

        If ExtApp.thisApp.SelExtOpeningAutoDim IsNot Nothing Then ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = False

    End Sub

    ''' <summary>
    ''' Deletes the active view's labels stored under the label schema, then adds labels for the
    ''' given option only, all in one transaction; labels for other options are not redrawn.
    ''' </summary>
    Private Sub RefreshLabels(doc As Autodesk.Revit.DB.Document, SelOpt As ExtOpeningAutoDim)

        Dim SelOptList = New List(Of ExtOpeningAutoDim)
        SelOptList.Add(SelOpt)
        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, doc.ActiveView)
            ProjectTools.AddExtOpeningAutoDimLabels(doc, SelOptList)
            t.Commit()
        End Using
    End Sub

    Private Function RefreshSelection(uidoc As Autodesk.Revit.UI.UIDocument) As Boolean

        Dim SelExtOpeningAutoDim = ExtApp.thisApp.SelExtOpeningAutoDim
        Dim Opts = SelExtOpeningAutoDim.Opts
        Dim SelOpt = SelExtOpeningAutoDim.SelOpt


        'Refresh Options
        'Check if elements still exist
        Dim ObsoleteOptList As New List(Of ObjectOptBase)
        For Each TmpOpt As ObjectOptBase In Opts
            Dim RemoveList As New List(Of Autodesk.Revit.DB.Element)
            For Each El In TmpOpt.Elems
                ' An element is dropped when Revit has invalidated it or it has no Location.
                ' Removals are gathered first because the collection cannot change while it is
                ' being enumerated.
                If Not El.IsValidObject OrElse El.Location Is Nothing Then
                    'Element does not exist remove
                    RemoveList.Add(El)
                End If
            Next
            'Remove elements
            For Each El In RemoveList
                TmpOpt.Elems.Remove(El)
            Next
            'check if any elements left in option
            If TmpOpt.Elems.Count < 1 Then
                ObsoleteOptList.Add(TmpOpt)
            End If

        Next
        'Remove elements and empty Options
        For Each TmpOpt As ObjectOptBase In ObsoleteOptList
            Opts.Remove(TmpOpt)
        Next

        'refresh count and selected option
        If Opts.Count > 0 Then
            Dim SelElCount As Integer = 0
            For Each TmpOpt In Opts
                SelElCount += TmpOpt.Elems.Count
            Next
            ' Example: options holding 3 and 0 live elements leave one option, so SelElemCount
            ' becomes 3.
            SelExtOpeningAutoDim.SelElemCount = SelElCount
        Else
            'No more Options to deal with...
            SelExtOpeningAutoDim.Close()
            Return False
        End If

        If SelOpt.Elems.Count < 1 Then
            SelOpt = Opts(0)
            SelExtOpeningAutoDim.SelOpt = SelOpt
        End If

        'Refresh Selection
        Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
        For Each el As Autodesk.Revit.DB.Element In SelOpt.Elems
            SelElIds.Add(el.Id)
        Next
        uidoc.Selection.SetElementIds(SelElIds)
        uidoc.RefreshActiveView()

        Return True

    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
    End Function
End Class
