' Serves the transform-option window from Revit's external-event callback, acting on the request
' field. The request is a selection change, removal of the chosen option, or opening the edit
' dialog. The branches that change the model group their transactions and assimilate them into one
' undo step. The options, the selected option and the element count live on
' ExtApp.thisApp.SelTransformOpt and are updated in place. RefreshSelection keeps them consistent
' with the model, and RefreshLabels redraws the active view's labels for one option.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports CGVisions.XRAY.Entities.Doc
Imports LotSpec.Revit.Models

Public Class SelTransOptHandler
    Implements IExternalEventHandler


    ''' <summary>
    ''' Holds the pending action; Execute reads it once per run and does not reset it.
    ''' </summary>
    Public request As SelTransOptRequest
    ''' <summary>
    ''' Schema whose entity on an element records the element's transform option.
    ''' </summary>
    Private schem = MySchemas.TransformOptionSchema

    Public Sub Execute(app As Autodesk.Revit.UI.UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = SelTransOptRequest.SelChanged Then

            Using tg As New TransactionGroup(doc, "Select Transform Option")
                tg.Start()
                If RefreshSelection(uidoc) Then
                    RefreshLabels(doc, ExtApp.thisApp.SelTransformOpt.SelOpt)
                End If

                tg.Assimilate()
            End Using

        ElseIf request = SelTransOptRequest.RemoveOpt Then

            ' Captured before any change, because SelTransformOpt.SelOpt is reassigned later in
            ' this branch.
            Dim SelOpt As TransformOpt = ExtApp.thisApp.SelTransformOpt.SelOpt

            Using tg As New TransactionGroup(doc, "Remove Transform Option")
                tg.Start()

                Using t As New Transaction(uidoc.Document, "Remove Transform Option")
                    t.Start()

                    For Each el In SelOpt.Elems
                        ' Only valid elements that actually carry the entity are touched;
                        ' DeleteEntity is not called on the rest.
                        If el.IsValidObject AndAlso el.GetEntity(schem).IsValid Then
                            el.DeleteEntity(schem)
                        End If
                    Next

                    t.Commit()
                End Using

                ' Merge candidates are other options whose first condition has an empty Rule, with
                ' no check on the type of Elem. The first one in Opts order is used.
                Dim SelOptList = ExtApp.thisApp.SelTransformOpt.Opts.Where(Function(TmpOpt) TmpOpt IsNot SelOpt AndAlso TmpOpt.Conditions.Count > 0 _
                                                                                AndAlso String.IsNullOrEmpty(TmpOpt.Conditions(0).Rule)).ToList
                Dim NewSelOpt As TransformOpt
                If SelOptList.Count > 0 Then
                    NewSelOpt = SelOptList(0)
                    ' The elements are appended to the existing option, which then becomes the
                    ' selected one.
                    For Each el In SelOpt.Elems
                        NewSelOpt.Elems.Add(el)
                    Next
                Else
                    NewSelOpt = New TransformOpt
                    NewSelOpt.Elem = SelOpt.Elem
                    ' Copying into a new collection keeps the new option independent of the list
                    ' owned by the removed one.
                    NewSelOpt.Elems = New ObjectModel.ObservableCollection(Of Autodesk.Revit.DB.Element)(SelOpt.Elems.ToList)
                    ExtApp.thisApp.SelTransformOpt.Opts.Add(NewSelOpt)
                End If
                ExtApp.thisApp.SelTransformOpt.SelOpt = NewSelOpt

                ExtApp.thisApp.SelTransformOpt.Opts.Remove(SelOpt)

                'Refresh Selection
                Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
                For Each el As Autodesk.Revit.DB.Element In NewSelOpt.Elems
                    ' Elements invalidated in the model are left out, so the selection holds only
                    ' live ids.
                    If el.IsValidObject Then SelElIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(SelElIds)

                RefreshLabels(doc, NewSelOpt)

                tg.Assimilate()
            End Using

        ElseIf request = SelTransOptRequest.ShowEditDialog Then

            ' Opens the edit dialog on the current option, then clears WaitingForRevit and closes
            ' this window.
            ExtApp.thisApp.ShowEditTransOptDialog(app, ExtApp.thisApp.SelTransformOpt.SelOpt)

            'Exit SelectWallTransOpt Dialog
            ExtApp.thisApp.SelTransformOpt.WaitingForRevit = False
            ExtApp.thisApp.SelTransformOpt.Close()

        End If

        If ExtApp.thisApp.SelTransformOpt IsNot Nothing Then ExtApp.thisApp.SelTransformOpt.WaitingForRevit = False

    End Sub

    Private Sub RefreshLabels(doc As Autodesk.Revit.DB.Document, SelOpt As TransformOpt)

        Dim SelOptList = New List(Of TransformOpt)
        SelOptList.Add(SelOpt)
        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ' Deletion is limited to the transform label schema and the active view;
            ' AddTransformOptionLabels then receives a one-item list.
            ProjectTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)

            ProjectTools.AddTransformOptionLabels(doc, SelOptList)

            t.Commit()
        End Using
    End Sub

    Private Function RefreshSelection(uidoc As Autodesk.Revit.UI.UIDocument) As Boolean

        Dim SelTransformOpt = ExtApp.thisApp.SelTransformOpt
        Dim Opts = SelTransformOpt.Opts
        Dim SelOpt = SelTransformOpt.SelOpt


        'Refresh Options
        'Check if elements still exist
        Dim ObsoleteOptList As New List(Of ObjectOptBase)
        For Each TmpOpt As ObjectOptBase In Opts
            Dim RemoveList As New List(Of Autodesk.Revit.DB.Element)
            For Each El In TmpOpt.Elems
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
            ' SelElemCount is the sum of element counts across all surviving options, not only the
            ' selected one; for example, 2 and 5 give 7.
            SelTransformOpt.SelElemCount = SelElCount
        Else
            'No more Options to deal with...
            SelTransformOpt.Close()
            Return False
        End If

        ' A current option that pruning emptied is replaced by the first one still in Opts.
        If SelOpt.Elems.Count < 1 Then
            SelOpt = Opts(0)
            SelTransformOpt.SelOpt = SelOpt
        End If

        'Refresh Selection
        Dim SelElIds As New List(Of Autodesk.Revit.DB.ElementId)()
        For Each el As Autodesk.Revit.DB.Element In SelOpt.Elems
            SelElIds.Add(el.Id)
        Next
        uidoc.Selection.SetElementIds(SelElIds)

        ' Redraws the view so the new selection shows immediately.
        uidoc.RefreshActiveView()

        Return True

    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
    End Function

End Class
