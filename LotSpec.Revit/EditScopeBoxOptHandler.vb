' Carries out, inside Revit's API context, the action that a scope box option editing window asks
' for through the request field, which is set together with sbo, sboc and v before the external
' event is raised. Plane-selection requests hide the window, have the user pick two reference
' planes, and store them with their intersection point as the 'from' or 'to' end of sboc, then
' redraw the labels. Save, close and refresh requests write the option through ProjectTools,
' redraw or delete its labels, and may close the window. Every request ends by clearing the
' window's WaitingForRevit flag.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models

Public Class EditScopeBoxOptHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Selects which branch of Execute runs; it is read only there.
    ''' </summary>
    Public request As EditScopeBoxOptRequest
    ''' <summary>
    ''' The scope box option being edited; it is saved, labelled and, on close, replaced by the copy
    ''' reloaded from the document.
    ''' </summary>
    Public sbo As ScopeBoxOpt
    ''' <summary>
    ''' Receives the picked planes and their intersection points; it is read for the 'from' and 'to'
    ''' picks.
    ''' </summary>
    Public sboc As ScopeBoxOptCond
    ''' <summary>
    ''' View whose option labels are deleted when closing leaves no saved option; RefreshLabels
    ''' works on the active view instead.
    ''' </summary>
    Public v As View
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        ' The window is hidden during picking so the user can click in the model, and is shown
        ' again after the Try whatever the outcome.
        If request = EditScopeBoxOptRequest.SelFromPlanes Or request = EditScopeBoxOptRequest.SelToPlanes Then
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = System.Windows.Visibility.Collapsed
            Dim filter As ISelectionFilter = New SelReferencePlaneFilter
            Dim info As ProjectInfo = doc.ProjectInformation
            Dim subCatSchema As Schema = MySchemas.ReferencePlaneSubCategorySchema
            Dim subCatEntity As Entity = info.GetEntity(subCatSchema)
            ' A cancelled pick throws. These catches end the request quietly, other errors with
            ' their message, and the window is still restored below.
            Try
                Dim r1 As Reference = uidoc.Selection.PickObject(ObjectType.Element, filter, "Select First Reference Plane")
                Dim rp1 = doc.GetElement(r1)
                ' This inner Try catches only a cancel on the second pick. Any other error passes
                ' to the outer Catch, which shows its message.
                Try
                    Dim r2 As Reference = uidoc.Selection.PickObject(ObjectType.Element, filter, "Select Second Reference Plane")
                    Dim rp2 = doc.GetElement(r2)
                    ' Picking the same plane twice gets the same message as planes that do not
                    ' intersect.
                    If r1.ElementId <> r2.ElementId Then
                        Dim xyz = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(rp1), ProjectTools.GetLineFromRefPlane(rp2))
                        If xyz IsNot Nothing Then
                            If request = EditScopeBoxOptRequest.SelFromPlanes Then
                                ' Points are compared by their ToString text. A new 'from' point
                                ' is refused when it prints the same as the intersection rebuilt
                                ' from the stored 'to' planes.
                                If sboc.ToPlanesSet AndAlso xyz.ToString = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2)).ToString Then
                                    TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.")
                                Else
                                    ' Both planes are kept as well as the point, so the 'to'
                                    ' request can rebuild this point later for its own comparison.
                                    sboc.FromPlane1 = rp1
                                    sboc.FromPlane2 = rp2
                                    sboc.FromPlanesSet = True
                                    sboc.xyzFrom = xyz
                                    Dim param = sboc.FromPlane1.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                    ' Only a plane whose subcategory id is negative, such as the
                                    ' invalid id -1, is given the subcategory id stored in the
                                    ' "Value" field of the project information entity. A plane
                                    ' that already has one keeps it.
                                    If param.AsElementId.IntegerValue < 0 Then
                                        If subCatEntity.IsValid Then
                                            Using tr As New Transaction(doc, "Set reference plan sub category")
                                                tr.Start()

                                                ' If setting the parameter fails, the rollback
                                                ' leaves the plane unchanged and the pick still
                                                ' counts.
                                                Try
                                                    Dim newId As ElementId = subCatEntity.Get(Of ElementId)("Value")
                                                    param.Set(newId)
                                                    tr.Commit()
                                                Catch ex As Exception
                                                    tr.RollBack()
                                                End Try
                                            End Using
                                        End If
                                    End If
                                    ' The second plane is checked in its own transaction, so a
                                    ' failure there does not undo the first plane's change.
                                    Dim param2 = sboc.FromPlane2.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                    If param2.AsElementId.IntegerValue < 0 Then
                                        If subCatEntity.IsValid Then
                                            Using tr As New Transaction(doc, "Set reference plan sub category")
                                                tr.Start()

                                                Try
                                                    Dim newId As ElementId = subCatEntity.Get(Of ElementId)("Value")
                                                    param2.Set(newId)
                                                    tr.Commit()
                                                Catch ex As Exception
                                                    tr.RollBack()
                                                End Try
                                            End Using
                                        End If
                                    End If
                                    ' Redraws the labels so the new 'from' point shows at once.
                                    RefreshLabels(doc)
                                End If
                            ElseIf request = EditScopeBoxOptRequest.SelToPlanes Then
                                ' Mirror of the 'from' check: a 'to' point that prints the same as
                                ' the stored 'from' intersection is refused.
                                If sboc.FromPlanesSet AndAlso xyz.ToString = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2)).ToString Then
                                    TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.")
                                Else
                                    ' Stores the 'to' end and gives both planes the project
                                    ' subcategory in the same way as for 'from'.
                                    sboc.ToPlane1 = rp1
                                    sboc.ToPlane2 = rp2
                                    sboc.ToPlanesSet = True
                                    sboc.xyzTo = xyz
                                    Dim param = sboc.ToPlane1.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                    If param.AsElementId.IntegerValue < 0 Then
                                        If subCatEntity.IsValid Then
                                            Using tr As New Transaction(doc, "Set reference plan sub category")
                                                tr.Start()

                                                Try
                                                    Dim newId As ElementId = subCatEntity.Get(Of ElementId)("Value")
                                                    param.Set(newId)
                                                    tr.Commit()
                                                Catch ex As Exception
                                                    tr.RollBack()
                                                End Try
                                            End Using
                                        End If
                                    End If
                                    ' The second 'to' plane gets its own transaction, as on the
                                    ' 'from' side.
                                    Dim param2 = sboc.ToPlane2.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                    If param2.AsElementId.IntegerValue < 0 Then
                                        If subCatEntity.IsValid Then
                                            Using tr As New Transaction(doc, "Set reference plan sub category")
                                                tr.Start()

                                                Try
                                                    Dim newId As ElementId = subCatEntity.Get(Of ElementId)("Value")
                                                    param2.Set(newId)
                                                    tr.Commit()
                                                Catch ex As Exception
                                                    tr.RollBack()
                                                End Try
                                            End Using
                                        End If
                                    End If
                                    RefreshLabels(doc)
                                End If
                            End If
                        Else
                            TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                        End If
                    Else
                        TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                    End If
                Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                End Try
            Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
            Catch ex As Exception
                TaskDialog.Show("LotSpec", ex.Message)
            End Try
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = System.Windows.Visibility.Visible
        Else
            If request = EditScopeBoxOptRequest.Save Then
                ' The group gathers the transactions made by the save and the label refresh, and
                ' Assimilate merges them into one undo step.
                Using t1 As New TransactionGroup(doc, "Save Scope Box Option")
                    t1.Start()
                    ProjectTools.SaveScopeBoxOption(doc, sbo, "")
                    Dim selScopeBoxes As New List(Of ElementId)
                    ' Selecting the scope box after saving leaves it highlighted in the model.
                    selScopeBoxes.Add(sbo.ScopeBox.Id)
                    uidoc.Selection.SetElementIds(selScopeBoxes)
                    RefreshLabels(doc)
                    t1.Assimilate()
                End Using
            ElseIf request = EditScopeBoxOptRequest.RefreshLabels Then
                RefreshLabels(doc)
            ElseIf request = EditScopeBoxOptRequest.Close Then
                CloseScopeBoxDialog(doc)
            ElseIf request = EditScopeBoxOptRequest.SaveAndClose Then
                ' Here the save and the close run without a group, so each inner transaction stays
                ' a separate undo step.
                ProjectTools.SaveScopeBoxOption(doc, sbo, "")
                CloseScopeBoxDialog(doc)
            End If
        End If
        ' The check guards against the window reference being absent before the flag is cleared.
        If ExtApp.thisApp.EditScopeBoxOpt IsNot Nothing Then
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = False
        End If
    End Sub
    Private Sub CloseScopeBoxDialog(doc As Document)
        ' Reloads the option from the document, so unsaved changes to sbo are dropped. If no saved
        ' option exists for the scope box, its labels are removed. Otherwise they are redrawn from
        ' the reloaded copy.
        sbo = SolveTools.GetScopeBoxOptionForEdit(doc, sbo.ScopeBox)
        If sbo Is Nothing Then
            DeleteLabels(doc)
        Else
            RefreshLabels(doc)
        End If
        ' The flag is cleared before Close, because the window is gone afterwards.
        ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = False
        ExtApp.thisApp.EditScopeBoxOpt.Close()
    End Sub
    Private Sub DeleteLabels(doc As Document)
        Using tr As New Transaction(doc, "Delete Scope Box Option Labels")
            tr.Start()
            ' Labels are deleted from the view held in v, not from the active view.
            ProjectTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, v)
            tr.Commit()
        End Using
    End Sub
    Private Sub RefreshLabels(doc As Document)
        Using tr As New Transaction(doc, "Refresh Scope Box Option Labels")
            ' Any failure skips the commit. Disposing the started transaction at End Using then
            ' rolls back the label changes, and no message is shown.
            Try
                tr.Start()
                Dim scopeBoxOptList As New List(Of ScopeBoxOpt)
                scopeBoxOptList.Add(sbo)
                ' Old labels in the active view are removed first, so adding labels for sbo alone
                ' leaves just this option's labels there.
                ProjectTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, doc.ActiveView)
                ProjectTools.AddScopeBoxOptionLabels(doc, scopeBoxOptList)
                tr.Commit()
            Catch ex As Exception

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Revit asks for this name to identify the handler. This one returns Nothing.
    ''' </summary>
    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function
End Class
