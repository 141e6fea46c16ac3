' Carries out the property-option window's requests from Revit's external-event callback: reacting
' to a selection change, removing the selected option, or opening the edit dialog for it. The
' request field chooses the branch. The selection-change and removal branches each run in a
' TransactionGroup whose Assimilate call leaves a single undo entry. Both branches work on the
' window's Opts and SelOpt through ExtApp.thisApp.SelPropertyOpt. They prune or merge options,
' then push SelOpt's elements into Revit's selection before RefreshLabels relabels the active
' view. Whatever branch runs, WaitingForRevit ends up False if the window object exists.
Imports System.Windows.Threading
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports CGVisions.XRAY.Entities.Doc
Imports LotSpec.Revit.Models

Public Class SelPropertyOptHandler
    Implements IExternalEventHandler


    ''' <summary>
    ''' The window chooses this value before it raises the event; Execute compares it against the
    ''' three known requests in turn.
    ''' </summary>
    Public request As SelPropertyOptRequest
    ''' <summary>
    ''' Schema of the entity that marks an element as belonging to a property option.
    ''' </summary>
    Private schem = MySchemas.PropertyOptionSchema

    Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = SelPropertyOptRequest.SelChanged Then

            Using tg As New TransactionGroup(doc, "Select Property Option")
                tg.Start()

                ' RefreshSelection closes the window and returns False when nothing is left;
                ' labels are refreshed only while an option remains selected.
                If RefreshSelection(uidoc) Then
                    RefreshLabels(doc, ExtApp.thisApp.SelPropertyOpt.SelOpt)
                End If

                tg.Assimilate()
            End Using

        ElseIf request = SelPropertyOptRequest.RemoveOpt Then

            Dim SelOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt

            Using tg As New TransactionGroup(doc, "Remove Property Option")
                tg.Start()

                'Remove Entities from Elements in Option
                Using t As New Transaction(uidoc.Document, "Remove Property Option")
                    t.Start()

                    For Each el In SelOpt.Elems
                        ' Removing the entity from each still-valid element is what detaches that
                        ' element from this option in the model.
                        If el.IsValidObject AndAlso el.GetEntity(schem).IsValid Then
                            el.DeleteEntity(schem)
                        End If
                    Next

                    t.Commit()
                End Using

                'Check if there is a selection similar to input Option
                Dim SelOptList = ExtApp.thisApp.SelPropertyOpt.Opts.Where(Function(TmpOpt) TmpOpt IsNot SelOpt AndAlso TmpOpt.Elem.GetType.Equals(SelOpt.Elem.GetType) _
                                                                                AndAlso TmpOpt.Conditions.Count > 0 _
                                                                                AndAlso String.IsNullOrEmpty(TmpOpt.Conditions(0).Rule)).ToList
                Dim NewSelOpt As PropertyOpt
                If SelOptList.Count > 0 Then
                    'Similar selected option found, moving element to that 
                    NewSelOpt = SelOptList(0)
                    For Each el In SelOpt.Elems
                        NewSelOpt.Elems.Add(el)
                    Next
                Else
                    'No similar selected option found, creating new
                    NewSelOpt = New PropertyOpt(Nothing)
                    NewSelOpt.Elem = SelOpt.Elem
                    NewSelOpt.Elems = New ObjectModel.ObservableCollection(Of Autodesk.Revit.DB.Element)(SelOpt.Elems.ToList)
                    ExtApp.thisApp.SelPropertyOpt.Opts.Add(NewSelOpt)
                End If
                ExtApp.thisApp.SelPropertyOpt.SelOpt = NewSelOpt

                ' The old option is dropped only after SelOpt points at its replacement, so SelOpt
                ' is an entry of Opts at this point.
                ExtApp.thisApp.SelPropertyOpt.Opts.Remove(SelOpt)

                'Refresh Selection
                Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
                For Each el As Autodesk.Revit.DB.Element In NewSelOpt.Elems
                    If el.IsValidObject Then SelElIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(SelElIds)

                'Refresh Labels
                RefreshLabels(doc, NewSelOpt)

                tg.Assimilate()
            End Using

        ElseIf request = SelPropertyOptRequest.ShowEditDialog Then

            ' The window is closed right after this call, with WaitingForRevit cleared first.
            ExtApp.thisApp.ShowEditPropertyOptDialog(app, ExtApp.thisApp.SelPropertyOpt.SelOpt)

            'Exit SelectParamOption Dialog
            ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = False
            ExtApp.thisApp.SelPropertyOpt.Close()

        End If

        If ExtApp.thisApp.SelPropertyOpt IsNot Nothing Then ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = False

    End Sub

    Private Sub RefreshLabels(doc As Autodesk.Revit.DB.Document, SelOpt As PropertyOpt)

        Dim SelOptList = New List(Of PropertyOpt)
        SelOptList.Add(SelOpt)
        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ' Only labels under the property label schema in the active view are deleted, so
            ' labels of the other option kinds stay.
            ProjectTools.DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, doc.ActiveView)

            ProjectTools.AddPropertyOptionLabels(doc, SelOptList)

            t.Commit()
        End Using
    End Sub

    Private Function RefreshSelection(uidoc As Autodesk.Revit.UI.UIDocument) As Boolean

        Dim SelPropertyOpt = ExtApp.thisApp.SelPropertyOpt
        Dim Opts = SelPropertyOpt.Opts
        Dim SelOpt = SelPropertyOpt.SelOpt


        'Refresh Options
        'Check if elements still exist
        Dim ObsoleteOptList As New List(Of ObjectOptBase)
        For Each TmpOpt As ObjectOptBase In Opts
            Dim RemoveList As New List(Of Autodesk.Revit.DB.Element)
            For Each El In TmpOpt.Elems
                ' An entry with no Location is treated the same as a deleted element and pruned.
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
            ' Empty options are removed in a second loop because Opts is being enumerated in the
            ' first.
            Opts.Remove(TmpOpt)
        Next

        'refresh count and selected option
        If Opts.Count > 0 Then
            Dim SelElCount As Integer = 0
            For Each TmpOpt In Opts
                SelElCount += TmpOpt.Elems.Count
            Next
            SelPropertyOpt.SelElemCount = SelElCount
        Else
            'No more Options to deal with...
            SelPropertyOpt.Close()
            Return False
        End If

        ' If pruning emptied the current option, the first surviving option becomes selected; Opts
        ' is non-empty here because the empty case returned earlier.
        If SelOpt.Elems.Count < 1 Then
            SelOpt = Opts(0)
            SelPropertyOpt.SelOpt = SelOpt
        End If

        'Refresh Selection
        Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
        For Each el As Autodesk.Revit.DB.Element In SelOpt.Elems
            SelElIds.Add(el.Id)
        Next
        ' SetElementIds replaces Revit's selection with exactly this option's elements, and
        ' RefreshActiveView then redraws the view to show it.
        uidoc.Selection.SetElementIds(SelElIds)
        uidoc.RefreshActiveView()

        Return True

    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
    End Function

End Class
