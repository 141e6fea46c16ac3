' Implements two Revit external-event handlers that carry out work requested by modeless LotSpec
' windows, since model changes must happen inside Revit's API context. EditObjectOptHandler serves
' the object-option editor: it saves the edited option, re-reads the saved state, reselects the
' affected elements and redraws option labels. BatchOptionBrowserHandler serves the batch option
' browser: it refreshes the option list, selects or shows elements, adds, edits and deletes batch
' property options, and keeps per-element include and exclude GUID lists. Batch options are stored
' as Extensible Storage entities on the Project Information element. Both handlers read a request
' field set before the event is raised, and each clears its window's WaitingForRevit flag when
' done.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common

Public Class EditObjectOptHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Chosen by the caller before raising the external event; Execute branches on it each time it
    ''' runs.
    ''' </summary>
    Public request As EditObjectOptRequest

    ''' <summary>
    ''' Dispatches on the pending request and uses ExtApp.thisApp.EditObjectOpt, which holds the
    ''' option being edited, as shared state.
    ''' </summary>
    Public Sub Execute(ByVal app As UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        If request = EditObjectOptRequest.RefreshLabels Then
            RefreshLabels(doc, ExtApp.thisApp.EditObjectOpt.EditOpt)
        ElseIf request = EditObjectOptRequest.Save Then
            SaveOption(uidoc)
        ElseIf request = EditObjectOptRequest.Close Then
            ' The waiting flag is cleared before Close so the window is not left waiting on Revit
            ' while it shuts.
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False
            ExtApp.thisApp.EditObjectOpt.Close()
        ElseIf request = EditObjectOptRequest.SaveAndClose Then
            ' SaveAndClose runs the full save, including reselection and label refresh, before
            ' closing.
            SaveOption(uidoc)
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False
            ExtApp.thisApp.EditObjectOpt.Close()
        End If

        ' Cleared for every request, including one that matches no branch; the IsNot Nothing check
        ' avoids a null reference when no editor window is set.
        If ExtApp.thisApp.EditObjectOpt IsNot Nothing Then
            ExtApp.thisApp.EditObjectOpt.WaitingForRevit = False
        End If
    End Sub

    ''' <summary>
    ''' Writes the edited option to the model, then refreshes the editor's baseline and the
    ''' on-screen feedback.
    ''' </summary>
    Private Sub SaveOption(uidoc As UIDocument)
        Dim doc As Document = uidoc.Document
        Dim schem As Schema = MySchemas.ObjectOptionSchema
        Dim eObjectOption As Models.ObjectOpt = ExtApp.thisApp.EditObjectOpt.EditOpt

        ' The group gathers the transactions opened by the calls below; Assimilate then merges
        ' them so the user sees a single "Save Object Option" undo step.
        Using tg = New TransactionGroup(doc, "Save Object Option")
            tg.Start()

            ProjectTools.SaveObjectOptions(doc, eObjectOption)

            ' Re-read from the element after saving, so OriginalOpt reflects what is now stored
            ' rather than what the dialog held.
            ExtApp.thisApp.EditObjectOpt.OriginalOpt = SolveTools.GetObjectOption(eObjectOption.Elem)

            ' An option attached to the active view itself has no objects to select or label, so
            ' selection and label refresh are skipped in that case.
            If eObjectOption.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
                Dim selElems As New List(Of ElementId)
                For Each elem In eObjectOption.Elems
                    ' Elements deleted since the option was loaded are no longer valid objects;
                    ' skipping them keeps SetElementIds from receiving stale ids.
                    If elem.IsValidObject Then
                        selElems.Add(elem.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(selElems)
                RefreshLabels(doc, eObjectOption)
            End If

            tg.Assimilate()
        End Using

    End Sub

    ''' <summary>
    ''' Redraws option labels in the active view for the single edited option, inside its own
    ''' transaction.
    ''' </summary>
    Private Sub RefreshLabels(doc As Document, EditOpt As Models.ObjectOpt)
        ' Same guard as in SaveOption: a view-level option gets no labels.
        If EditOpt.Elem.Id.IntegerValue = doc.ActiveView.Id.IntegerValue Then
            Return
        End If

        Dim sDefault = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ProjSettings As LotSpec.Common.Models.ProjectSettings = LotSpecXml.GetProjectSettings(sDefault)

        ' AddObjectOptionLabels takes a list, so the one edited option is wrapped in a list of
        ' one.
        Dim optHosts As New List(Of Models.ObjectOpt)
        optHosts.Add(EditOpt)

        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ' Labels are removed from the whole active view before the edited option's labels are
            ' added back in the same transaction.
            ProjectTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema(), doc.ActiveView)
            ProjectTools.AddObjectOptionLabels(doc, optHosts)
            t.Commit()
        End Using
    End Sub

    Public Function GetName() As String Implements Autodesk.Revit.UI.IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class

#Region "BatchOptionBrowserHandler"

Public Class BatchOptionBrowserHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Set by the browser window before raising the event; SelElems and BatchOptionGuid below are
    ''' also inputs that the window fills for specific requests.
    ''' </summary>
    Public request As BatchOptionBrowserRequest
    Public vBatchOptionBrowser As Views.BatchOptionBrowser

    ''' <summary>
    ''' Read by SelectElements and ShowElements; AddExcludeInclude and RemoveExcludeInclude
    ''' overwrite it with the user's new pick.
    ''' </summary>
    Public SelElems As List(Of Element)
    ''' <summary>
    ''' The batch option whose GUID is added to or removed from elements' include and exclude lists.
    ''' </summary>
    Public BatchOptionGuid As Guid

    ''' <summary>
    ''' All request branches run inside one Try, so any failure is shown as a message box rather
    ''' than escaping into Revit, and the browser's flags are reset afterwards in every case.
    ''' </summary>
    Public Sub Execute(ByVal app As UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Try
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim doc As Document = uidoc.Document

            If request = BatchOptionBrowserRequest.Refresh Then

                RefreshAll(doc)

            ElseIf request = BatchOptionBrowserRequest.SelectElements Then

                Dim selIds As New List(Of ElementId)
                ' Invalid (deleted) elements are filtered out before selecting, so the id list
                ' holds only live elements.
                For Each elem As Element In SelElems
                    If elem.IsValidObject Then
                        selIds.Add(elem.Id)
                    End If
                Next

                uidoc.Selection.SetElementIds(selIds)

            ElseIf request = BatchOptionBrowserRequest.ShowElements Then

                ' Same filtering as SelectElements, but ShowElements zooms the view to the
                ' elements instead of selecting them.
                Dim selIds As New List(Of ElementId)
                For Each elem As Element In SelElems
                    If elem.IsValidObject Then
                        selIds.Add(elem.Id)
                    End If
                Next

                uidoc.ShowElements(selIds)

            ElseIf request = BatchOptionBrowserRequest.ExcludeObjects Then

                AddExcludeInclude(uidoc, MySchemas.ExcludeBatchOptionsSchema(), "exclusion")

            ElseIf request = BatchOptionBrowserRequest.IncludeObjects Then

                AddExcludeInclude(uidoc, MySchemas.IncludeBatchOptionsSchema(), "inclusion")

            ElseIf request = BatchOptionBrowserRequest.RemoveExcludeObjects Then

                RemoveExcludeInclude(uidoc, MySchemas.ExcludeBatchOptionsSchema(), "exclusion")

            ElseIf request = BatchOptionBrowserRequest.RemoveIncludeObjects Then

                RemoveExcludeInclude(uidoc, MySchemas.IncludeBatchOptionsSchema(), "inclusion")

            ElseIf request = BatchOptionBrowserRequest.AddPropertyOption Then
                ' This inner Try ends the user pressing Esc during PickObject silently, so the outer
                ' Catch shows no message box for a cancelled pick; other failures reach it.
                Try
                    vBatchOptionBrowser.ErrorMessage = "Select Sample Object :"
                    ' SelObjectOptionFilter limits which elements can be picked; the picked
                    ' element becomes the sample whose parameters the new option is built from.
                    Dim selRef As Reference = uidoc.Selection.PickObject(ObjectType.Element, New SelObjectOptionFilter, "Select Sample Object")
                    vBatchOptionBrowser.ErrorMessage = ""
                    Dim selObject As Element = doc.GetElement(selRef)

                    Dim eBatchPropertyOpt As New Models.BatchPropertyOpt
                    ' A fresh GUID identifies the new option in storage and in elements' include
                    ' and exclude lists.
                    eBatchPropertyOpt.Id = Guid.NewGuid
                    eBatchPropertyOpt.PropertyOpt = New Models.PropertyOpt(selObject)
                    eBatchPropertyOpt.PropertyOpt.PrepareForEdit(doc)

                    Dim dlgEditBatchOptionProperty = New Views.EditBatchPropertyOpt
                    With dlgEditBatchOptionProperty
                        .lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        .EditOpt = eBatchPropertyOpt
                    End With
                    ' The option is written only if the dialog is confirmed; the list is refreshed
                    ' either way.
                    If dlgEditBatchOptionProperty.ShowDialog() = True Then
                        Using t As New Transaction(doc, "Add Property Option")
                            t.Start()
                            AddPropertyOption(doc, dlgEditBatchOptionProperty.EditOpt)
                            t.Commit()
                        End Using
                    End If
                    RefreshAll(doc)

                Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                End Try

            ElseIf request = BatchOptionBrowserRequest.EditPropertyOption Then
                ' The option is reloaded from storage by the browser's selected Id, so the dialog
                ' edits the stored state rather than the list's copy.
                Dim eBatchPropertyOpt As Models.BatchPropertyOpt = SolveTools.GetBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption.Id)
                Dim dlgEditBatchOptionProperty As New Views.EditBatchPropertyOpt

                With dlgEditBatchOptionProperty
                    .doc = doc
                    .lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                    .EditOpt = eBatchPropertyOpt
                End With

                ' A live element of the option's category is needed as the sample element for
                ' PrepareForEdit; when the category has none, the dialog cannot be shown and a
                ' message is given instead.
                Dim fec = New FilteredElementCollector(doc)
                Dim objects As List(Of Element) = fec.OfCategoryId(eBatchPropertyOpt.CategoryId).WhereElementIsNotElementType.ToElements
                If objects.Count > 0 Then
                    Dim sampleElem As Element = objects.Item(0)
                    dlgEditBatchOptionProperty.EditOpt.PropertyOpt.Elem = sampleElem
                    dlgEditBatchOptionProperty.EditOpt.PrepareForEdit(doc)
                    If dlgEditBatchOptionProperty.ShowDialog() = True Then
                        Using t As New Transaction(doc, "Edit Property Option")
                            t.Start()
                            ' Editing is a delete followed by an add inside one transaction; the
                            ' option keeps its Id, so elements' include and exclude entries for it
                            ' stay valid.
                            DeletePropertyOption(doc, dlgEditBatchOptionProperty.EditOpt)
                            AddPropertyOption(doc, dlgEditBatchOptionProperty.EditOpt)
                            t.Commit()
                        End Using
                    End If
                Else
                    ' GetCategory can return Nothing for the stored id, so the name is then taken
                    ' from the BuiltInCategory enum value of the same integer.
                    Dim optCategory As Category = Category.GetCategory(doc, eBatchPropertyOpt.CategoryId)
                    If Not optCategory Is Nothing Then
                        MsgBox("No objects of category '" + optCategory.Name + "' found in project.")
                    Else
                        Dim cat As BuiltInCategory = eBatchPropertyOpt.CategoryId.IntegerValue
                        MsgBox("No objects of category '" + cat.ToString + "' found in project.")
                    End If
                End If
                RefreshAll(doc)

            ElseIf request = BatchOptionBrowserRequest.DeletePropertyOption Then

                Using t As New Transaction(doc, "Delete Property Option")
                    t.Start()
                    ' PurgeExceptions is True only here, so a deleted option's GUID is also
                    ' removed from every element's include and exclude lists.
                    DeletePropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption, True)
                    t.Commit()
                End Using
                RefreshAll(doc)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Runs after both success and a caught error so the window leaves its waiting state.
        vBatchOptionBrowser.ErrorMessage = ""
        vBatchOptionBrowser.WaitingForRevit = False
    End Sub

    Public Function GetName() As String Implements Autodesk.Revit.UI.IExternalEventHandler.GetName
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the browser's option list from storage and marks options whose condition rules fail
    ''' validation against the LotSpec XML.
    ''' </summary>
    Private Sub RefreshAll(doc As Document)
        Dim LotSpecDoc As XDocument = LotSpecXml.GetXdoc(vBatchOptionBrowser.lspecFile)

        ' Replacing the whole collection, rather than editing it, gives the browser a new list
        ' that reflects the stored options.
        vBatchOptionBrowser.BatchPropertyOptions = New ObjectModel.ObservableCollection(Of Models.BatchPropertyOpt)(SolveTools.GetBatchPropertyOptions(doc))
        For Each eBatchPropertyOpt As Models.BatchPropertyOpt In vBatchOptionBrowser.BatchPropertyOptions
            eBatchPropertyOpt.PropertyOpt.PrepareForEdit(doc)
            eBatchPropertyOpt.GetAffectedElements(doc, True)
            For Each BatchFilter As Models.BatchPropertyOptFilter In eBatchPropertyOpt.Filters
                BatchFilter.PrepareForEdit(doc)
            Next

            Try
                ' The first condition whose rule ValidRule reports as invalid (a non-Nothing
                ' result) sets HasErrors and stops checking that option.
                For Each Condition As Models.PropertyOptCond In eBatchPropertyOpt.PropertyOpt.Conditions
                    Dim condRule As New LotSpec.Common.Models.OptRule(LotSpecDoc, Condition.Rule)
                    Dim partInvalid = condRule.ValidRule(LotSpecDoc)
                    If partInvalid IsNot Nothing Then
                        eBatchPropertyOpt.HasErrors = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                eBatchPropertyOpt.HasErrors = True
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Appends one batch option as a new entity to the "Options" list stored on the Project
    ''' Information element; the caller must have a transaction open.
    ''' </summary>
    Private Sub AddPropertyOption(doc As Document, bpo As Models.BatchPropertyOpt)

        Dim fec As FilteredElementCollector = New FilteredElementCollector(doc)
        fec.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim projInfo As Element = fec.ElementAtOrDefault(0)

        Dim schBatchPropertyOptions As Schema = MySchemas.BatchPropertyOptionsSchema
        Dim schBatchPropertyOption As Schema = MySchemas.BatchPropertyOptionSchema()
        Dim schPropertyOption As Schema = MySchemas.PropertyOptionSchema()
        Dim schPropertyOptionCondition As Schema = MySchemas.PropertyOptionConditionSchema()
        Dim schBatchPropertyOptionFilter As Schema = MySchemas.BatchPropertyOptionFilterSchema()
        Dim schBatchPropertyOptionFilterCondition As Schema = MySchemas.BatchPropertyOptionFilterConditionSchema()

        Dim BatchPropertyOptions As Entity = projInfo.GetEntity(schBatchPropertyOptions)

        Dim ListBatchPropertyOptions As IList(Of Entity)
        ' When no batch-options entity exists yet, a new one with an empty list is created, so the
        ' first option added starts the list.
        If BatchPropertyOptions.IsValid Then
            ListBatchPropertyOptions = BatchPropertyOptions.Get(Of IList(Of Entity))("Options")
        Else
            BatchPropertyOptions = New Entity(schBatchPropertyOptions)
            ListBatchPropertyOptions = New List(Of Entity)
        End If

        Dim eBatchPropertyOpt As Entity = New Entity(schBatchPropertyOption)
        Dim ePropertyOpt As Entity = New Entity(schPropertyOption)

        Dim condList As IList(Of Entity) = New List(Of Entity)

        For Each condition As Models.PropertyOptCond In bpo.PropertyOpt.Conditions
            Dim eCondition As New Entity(schPropertyOptionCondition)
            eCondition.Set("Rule", condition.Rule.Trim)
            eCondition.Set("ParameterId", condition.ParameterId)
            ' Each condition stores one value field, chosen in this order: ElementId storage uses
            ' AsElementId; otherwise enum values, Yes/No, then plain text go to AsString.
            If condition.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                eCondition.Set("AsElementId", condition.ElementId)
            ElseIf condition.SelProperty.EnumValues.Count > 0 Then
                eCondition.Set("AsString", condition.SelEnumValue.Value.ToString)
            ElseIf condition.SelProperty.Parameter.Definition.ParameterType = ParameterType.YesNo Then
                ' A Yes/No value is stored as an integer string; for example True gives
                ' Convert.ToInt32(True) = 1, stored as "1".
                eCondition.Set("AsString", Convert.ToInt32(condition.YesNoValue).ToString)
            Else
                eCondition.Set("AsString", condition.OptValue)
            End If
            condList.Add(New Entity(eCondition))
        Next

        ePropertyOpt.Set("Conditions", condList)

        eBatchPropertyOpt.Set("GUID", bpo.Id)
        eBatchPropertyOpt.Set("Name", bpo.Name)
        ' The option's category is taken from the sample element's category, which
        ' EditPropertyOption later uses to find a sample element again.
        eBatchPropertyOpt.Set("Category", bpo.PropertyOpt.Elem.Category.Id)
        eBatchPropertyOpt.Set("IsDisabled", bpo.IsDisabled)
        eBatchPropertyOpt.Set("PropertyOption", ePropertyOpt)

        Dim filterList As IList(Of Entity) = New List(Of Entity)

        For Each batchFilter As Models.BatchPropertyOptFilter In bpo.Filters
            ' Filters with no conditions are not stored at all, so they disappear once the option
            ' is saved and reloaded.
            If batchFilter.Conditions.Count < 1 Then Continue For

            Dim eBatchFilter As Entity = New Entity(schBatchPropertyOptionFilter)

            Dim filterCondList As IList(Of Entity) = New List(Of Entity)

            For Each filterCondition As Models.BatchPropertyOptFilterCond In batchFilter.Conditions
                Dim filterCond As Entity = New Entity(schBatchPropertyOptionFilterCondition)
                filterCond.Set("ParameterId", filterCondition.ParameterId)
                filterCond.Set("IsEqual", filterCondition.IsEqual)
                ' Filter conditions use the same value-field order as option conditions, plus an
                ' IsEqual flag.
                If filterCondition.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                    filterCond.Set("AsElementId", filterCondition.ElementId)
                ElseIf filterCondition.SelProperty.EnumValues.Count > 0 Then
                    filterCond.Set("AsString", filterCondition.SelEnumValue.Value.ToString)
                ElseIf filterCondition.SelProperty.Parameter.Definition.ParameterType = ParameterType.YesNo Then
                    filterCond.Set("AsString", Convert.ToInt32(filterCondition.YesNoValue).ToString)
                Else
                    filterCond.Set("AsString", filterCondition.OptValue)
                End If

                filterCondList.Add(filterCond)
            Next

            eBatchFilter.Set("Conditions", filterCondList)
            filterList.Add(eBatchFilter)

        Next

        eBatchPropertyOpt.Set("Filters", filterList)

        ' New options go to the end, so the stored order follows the order they were added.
        ListBatchPropertyOptions.Add(eBatchPropertyOpt)

        BatchPropertyOptions.Set("Options", ListBatchPropertyOptions)


        ' The updated list is written back by setting the whole entity on the element again.
        projInfo.SetEntity(BatchPropertyOptions)

    End Sub

    ''' <summary>
    ''' Removes the first stored option whose Id matches, found by converting each stored entity to
    ''' a model; with PurgeExceptions it also strips the GUID from every element's include and
    ''' exclude lists.
    ''' </summary>
    Private Sub DeletePropertyOption(doc As Document, bpo As Models.BatchPropertyOpt, Optional PurgeExceptions As Boolean = False)

        Dim fec As FilteredElementCollector = New FilteredElementCollector(doc)
        fec.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim projInfo As Element = fec.ElementAtOrDefault(0)

        Dim schBatchPropertyOptions As Schema = MySchemas.BatchPropertyOptionsSchema

        Dim BatchPropertyOptions As Entity = projInfo.GetEntity(schBatchPropertyOptions)

        If BatchPropertyOptions.IsValid = True Then

            Dim ListBatchPropertyOptions As IList(Of Entity) = BatchPropertyOptions.Get(Of IList(Of Entity))("Options")

            If ListBatchPropertyOptions IsNot Nothing Then
                Dim eBatchPropertyOpt As Entity = Nothing
                For Each ent In ListBatchPropertyOptions
                    If SolveTools.GetBatchPropertyOption(doc, ent).Id = bpo.Id Then
                        eBatchPropertyOpt = ent
                        Exit For
                    End If
                Next
                If eBatchPropertyOpt IsNot Nothing Then

                    ListBatchPropertyOptions.Remove(eBatchPropertyOpt)

                    ' When the last option is removed, the whole entity is deleted instead of
                    ' saving an empty list.
                    If ListBatchPropertyOptions.Count > 0 Then
                        BatchPropertyOptions.Set("Options", ListBatchPropertyOptions)
                        projInfo.SetEntity(BatchPropertyOptions)
                    Else
                        projInfo.DeleteEntity(schBatchPropertyOptions)
                    End If
                End If
            End If

        End If

        If PurgeExceptions Then
            Dim FilterExclude As Schema = MySchemas.ExcludeBatchOptionsSchema
            Dim FilterInclude As Schema = MySchemas.IncludeBatchOptionsSchema
            ' Scans every non-type element in the document, since any of them may carry include or
            ' exclude GUIDs.
            Dim col As New FilteredElementCollector(doc)
            col.WhereElementIsNotElementType()
            For Each elem In col.ToElements
                RemoveException(elem, bpo.Id, FilterExclude)
                RemoveException(elem, bpo.Id, FilterInclude)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Asks the user to pick elements and adds BatchOptionGuid to each one's GUID list under the
    ''' given schema, in one transaction.
    ''' </summary>
    Private Sub AddExcludeInclude(uidoc As UIDocument, schem As Schema, varPrompt As String)
        vBatchOptionBrowser.ErrorMessage = "Select Object(s) :"
        Dim doc As Document = uidoc.Document
        SelElems = New List(Of Element)
        ' Nothing or an empty list from the pick means nothing is changed and no message is shown.
        SelElems = UserInput.SelectElems(uidoc, Nothing, "Select Object(s) to add Batch Option " & varPrompt, True)
        If SelElems IsNot Nothing Then
            If SelElems.Count > 0 Then
                Using t As New Transaction(doc, "Add Batch Option " & varPrompt)
                    t.Start()
                    For Each elem In SelElems
                        Dim ExceptionEntity As Entity = elem.GetEntity(schem)
                        Dim LstBatchOptions As IList(Of Guid)
                        If ExceptionEntity.IsValid Then
                            LstBatchOptions = ExceptionEntity.Get(Of IList(Of Guid))("GUIDS")
                        Else
                            ExceptionEntity = New Entity(schem)
                            LstBatchOptions = New List(Of Guid)
                        End If

                        Dim found As Boolean = False

                        ' A GUID already in the list is not added again, so the list never gets a
                        ' duplicate from this method.
                        For Each guid1 As Guid In LstBatchOptions
                            If guid1 = BatchOptionGuid Then
                                found = True
                                Exit For
                            End If
                        Next

                        If found = False Then
                            LstBatchOptions.Add(BatchOptionGuid)
                            ExceptionEntity.Set("GUIDS", LstBatchOptions)
                            elem.SetEntity(ExceptionEntity)
                        End If
                    Next
                    t.Commit()
                End Using
                ' The count is of elements picked, including any that already held the GUID.
                MessageBox.Show("Batch Option " & varPrompt & " added to (" & SelElems.Count & ") objects.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                RefreshAll(doc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the user to pick elements and removes BatchOptionGuid from each one's GUID list under
    ''' the given schema.
    ''' </summary>
    Private Sub RemoveExcludeInclude(uidoc As UIDocument, schem As Schema, varPrompt As String)
        vBatchOptionBrowser.ErrorMessage = "Select Object(s) :"
        Dim doc As Document = uidoc.Document
        SelElems = New List(Of Element)
        SelElems = UserInput.SelectElems(uidoc, Nothing, "Select Object(s) to remove Batch Option " & varPrompt, True)
        If SelElems IsNot Nothing Then
            If SelElems.Count > 0 Then
                Using t As New Transaction(doc, "Remove Batch Option Exception" & varPrompt)
                    t.Start()
                    For Each elem In SelElems
                        RemoveException(elem, BatchOptionGuid, schem)
                    Next
                    t.Commit()
                End Using
                MessageBox.Show("Batch Option " & varPrompt & " removed from (" & SelElems.Count & ") objects.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                RefreshAll(doc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes one GUID from an element's list under the schema; the caller must have a transaction
    ''' open, since the element's entity is modified.
    ''' </summary>
    Private Sub RemoveException(elem As Element, guid As Guid, schem As Schema)
        Dim ExceptionEntity As Entity = elem.GetEntity(schem)
        Dim LstBatchOptions As IList(Of Guid)
        Dim RemoveGuid As Guid
        If ExceptionEntity.IsValid Then
            LstBatchOptions = ExceptionEntity.Get(Of IList(Of Guid))("GUIDS")
            For Each guid1 As Guid In LstBatchOptions
                If guid1 = guid Then
                    RemoveGuid = guid1
                    Exit For
                End If
            Next
            If RemoveGuid <> Nothing Then
                LstBatchOptions.Remove(RemoveGuid)
                ' An element left with an empty list loses the entity altogether rather than
                ' keeping an empty one.
                If LstBatchOptions.Count < 1 Then
                    elem.DeleteEntity(schem)
                Else
                    ExceptionEntity.Set("GUIDS", LstBatchOptions)
                    elem.SetEntity(ExceptionEntity)
                End If
            End If
        End If
    End Sub

End Class

#End Region
