' Runs inside Revit as the handler of an external event and carries out whatever the Option
' Browser window asks for in `request`, reading and writing that window through `vOptionBrowser`.
' A refresh rebuilds the browser's list of option tools from the document. For each option kind it
' collects the option-bearing elements and groups those whose options are duplicates. It then
' builds a readable rule summary for each group and flags any whose rules fail validation against
' the LotSpec XML. Select and Show pass the grid's chosen elements to Revit. Edit opens a modal
' dialog for the one distinct option shared by the chosen elements, then saves and refreshes.
' Remove deletes the matching extensible-storage entities in one transaction. The three public
' fields must be set before Execute runs, and WaitingForRevit on the window is cleared when it
' finishes.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports System.Windows

''' <summary>
''' Implements IExternalEventHandler, so Execute is called by Revit in its API context, where
''' starting transactions and changing the selection are allowed.
''' </summary>
Public Class OptionBrowserHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Chooses the branch the next Execute takes; a value matching none of the branches does
    ''' nothing except clear WaitingForRevit.
    ''' </summary>
    Public request As OptionBrowserRequest
    ''' <summary>
    ''' The window whose grids, filters and result list this handler reads and fills; it must be set
    ''' before Execute, because WaitingForRevit is cleared on it outside the Try block.
    ''' </summary>
    Public vOptionBrowser As Views.OptionBrowser
    ''' <summary>
    ''' When True, edit and remove work on SelOptionToolElements, the elements picked in the element
    ''' grid. When False, edit uses every element of the selected tool and remove uses every element
    ''' of every selected tool.
    ''' </summary>
    Public EditSelElemsOnly As Boolean

    ''' <summary>
    ''' Dispatches on `request`; any exception is caught and shown as a message box, so a failed
    ''' request never leaves WaitingForRevit set.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements Autodesk.Revit.UI.IExternalEventHandler.Execute
        Try
            ' The UI application is kept only for MainWindowHandle, used below to parent the edit
            ' dialogs; with no active document these lookups throw and the Catch reports it.
            Dim uiApp As UIApplication = app.ActiveUIDocument.Application
            Dim uiDoc As UIDocument = app.ActiveUIDocument
            Dim doc As Document = uiDoc.Document

            ' A refresh only reads the document and rebuilds the browser list; nothing in the
            ' model changes.
            If request = OptionBrowserRequest.Refresh Then
                RefreshOptionBrowser(doc)

            ElseIf request = OptionBrowserRequest.SelectElements Then
                Dim selElemIds As New List(Of ElementId)
                ' Grid rows are elements captured at the last refresh; IsValidObject drops any
                ' that have since been deleted or undone so their ids are never passed to Revit.
                For Each uiElem As Element In vOptionBrowser.dgOptionToolElements.SelectedItems
                    If uiElem.IsValidObject Then selElemIds.Add(uiElem.Id)
                Next
                ' SetElementIds replaces the whole Revit selection, so picking no rows clears the
                ' current selection.
                uiDoc.Selection.SetElementIds(selElemIds)

            ElseIf request = OptionBrowserRequest.ShowElements Then
                Dim selElemIds As New List(Of ElementId)
                ' Same filtering as for selection, but the ids are handed to ShowElements so Revit
                ' brings them into view instead of selecting them.
                For Each uiElem As Element In vOptionBrowser.dgOptionToolElements.SelectedItems
                    If uiElem.IsValidObject Then selElemIds.Add(uiElem.Id)
                Next
                uiDoc.ShowElements(selElemIds)

            ElseIf request = OptionBrowserRequest.EditOptionTool Then

                ' The element set chosen here drives the duplicate grouping below, so editing a
                ' subset re-evaluates only those elements.
                Dim selElems As List(Of Element)
                If EditSelElemsOnly = True Then
                    selElems = vOptionBrowser.SelOptionToolElements.ToList
                Else
                    selElems = vOptionBrowser.SelOptionTool.Elems.ToList
                End If

                ' Every kind follows the same pattern. The elements are regrouped by their current
                ' stored option, and exactly one distinct option is required. The dialog gets a
                ' working copy and a separately read original, and it is shown modally over Revit.
                ' The option is saved and the browser refreshed only when the dialog returns True.
                If vOptionBrowser.SelOptionTool.Type = OptionToolType.ObjectOption Then

                    ' One distinct option means every chosen element still carries the same stored
                    ' option. If, say, three elements were grouped at refresh time and one was
                    ' changed since, the count becomes two and the edit is refused with the
                    ' out-of-date message.
                    Dim distinctOpts As List(Of ObjectOpt) = ProjectTools.GetDistinctObjectOptions(selElems)
                    If distinctOpts.Count = 1 Then
                        Dim pObjOpt As New Views.EditObjectOpt(doc.ActiveView)
                        pObjOpt.IsModalDialog = True ' use ShowDialog vs Show
                        pObjOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        pObjOpt.EditOpt = distinctOpts(0)
                        ' OriginalOpt is read again from the first element rather than taken from
                        ' EditOpt, so the dialog holds the stored state alongside the copy being
                        ' edited.
                        pObjOpt.OriginalOpt = SolveTools.GetObjectOption(pObjOpt.EditOpt.Elem)
                        pObjOpt.SelElemCount = pObjOpt.EditOpt.Elems.Count
                        ' Setting Owner to Revit's main window handle parents this WPF dialog to
                        ' Revit, keeping it in front of Revit and tied to it while open.
                        Dim wih As New Interop.WindowInteropHelper(pObjOpt)
                        wih.Owner = uiApp.MainWindowHandle
                        ' ShowDialog returns a nullable Boolean, and only True leads to a save;
                        ' False or Nothing leaves the document untouched.
                        If pObjOpt.ShowDialog = True Then
                            ProjectTools.SaveObjectOptions(doc, pObjOpt.EditOpt)
                            ' Refreshing after the save regroups elements, since the edited option
                            ' may now match or differ from other groups.
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.PropertyOption Then

                    ' Property options are grouped with the document passed in, unlike object
                    ' options, which are grouped from the elements alone.
                    Dim distinctOpts As List(Of PropertyOpt) = ProjectTools.GetDistinctPropertyOptions(doc, selElems)
                    If distinctOpts.Count = 1 Then
                        Dim editOpt As PropertyOpt = distinctOpts(0)
                        ' PrepareForEdit runs before Properties is checked, so the count reflects
                        ' the prepared option; zero properties gives an information message
                        ' instead of the dialog.
                        editOpt.PrepareForEdit(doc)
                        If editOpt.Properties.Count > 0 Then
                            Dim pPropOpt As New Views.EditPropertyOpt(doc.ActiveView)
                            pPropOpt.EditOpt = editOpt
                            ' The third argument False is the same value the refresh uses when it
                            ' re-reads property options, so the original matches what the browser
                            ' grouped on.
                            pPropOpt.OriginalOpt = SolveTools.GetPropertyOption(doc, editOpt.Elem, False)
                            ' The dialog opens on the first condition of the option.
                            pPropOpt.EditOpt.SelCond = editOpt.Conditions(0)
                            pPropOpt.SelElemCount = editOpt.Elems.Count
                            pPropOpt.IsModalDialog = True ' use ShowDialog vs Show
                            pPropOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                            Dim wih As New Interop.WindowInteropHelper(pPropOpt)
                            wih.Owner = uiApp.MainWindowHandle
                            If pPropOpt.ShowDialog = True Then
                                ProjectTools.SavePropertyOptions(doc, pPropOpt.EditOpt)
                                RefreshOptionBrowser(doc)
                            End If
                        Else
                            MessageBox.Show("Selected Object(s) has no Properties.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.TextOption Then

                    Dim distinctOpts As List(Of TextOpt) = ProjectTools.GetDistinctTextOptions(doc, selElems)
                    If distinctOpts.Count = 1 Then
                        Dim pTextOpt As New Views.EditTextOpt(doc.ActiveView)
                        pTextOpt.EditOpt = distinctOpts(0)
                        pTextOpt.OriginalOpt = SolveTools.GetTextOption(doc, pTextOpt.EditOpt.Elem)
                        ' As with property options, the starting condition is set on EditOpt
                        ' itself.
                        pTextOpt.EditOpt.SelCond = pTextOpt.EditOpt.Conditions(0)
                        pTextOpt.SelElemCount = pTextOpt.EditOpt.Elems.Count
                        pTextOpt.IsModalDialog = True ' use ShowDialog vs Show
                        pTextOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        Dim wih As New Interop.WindowInteropHelper(pTextOpt)
                        wih.Owner = uiApp.MainWindowHandle
                        If pTextOpt.ShowDialog = True Then
                            ProjectTools.SaveTextOptions(doc, pTextOpt.EditOpt)
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.TransformOption Then

                    Dim distinctOpts As List(Of TransformOpt) = ProjectTools.GetDistinctTransformOptions(doc, selElems)
                    If distinctOpts.Count = 1 Then
                        Dim pTransOpt As New Views.EditTransformOpt(doc.ActiveView)
                        pTransOpt.EditOpt = distinctOpts(0)
                        pTransOpt.OriginalOpt = SolveTools.GetTransformOption(doc, pTransOpt.EditOpt.Elem)
                        ' For transform options the starting condition is set on the dialog's own
                        ' SelCond rather than on EditOpt.
                        pTransOpt.SelCond = pTransOpt.EditOpt.Conditions(0)
                        pTransOpt.SelElemCount = pTransOpt.EditOpt.Elems.Count
                        pTransOpt.IsModalDialog = True ' use ShowDialog vs Show
                        pTransOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        Dim wih As New Interop.WindowInteropHelper(pTransOpt)
                        wih.Owner = uiApp.MainWindowHandle
                        If pTransOpt.ShowDialog = True Then
                            ProjectTools.SaveTransformOptions(doc, pTransOpt.EditOpt)
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.ScopeBoxOption Then

                    ' Scope box tools are not grouped; the refresh builds each one with exactly
                    ' one scope box, so only the first element is edited.
                    Dim pScopeBoxOpt As New Views.EditScopeBoxOpt(doc.ActiveView)
                    ' The target scope box is set on the dialog's default option first; that
                    ' option is replaced below when a stored option is found.
                    pScopeBoxOpt.ScopeBoxOpt.ScopeBox = selElems(0) 'assign target selElem
                    Dim editSBO As ScopeBoxOpt = SolveTools.GetScopeBoxOptionForEdit(doc, selElems(0))
                    ' Nothing from GetScopeBoxOptionForEdit is treated as the browser being out of
                    ' date.
                    If editSBO IsNot Nothing Then
                        pScopeBoxOpt.ScopeBoxOpt = editSBO
                        pScopeBoxOpt.OriginalScopeBoxOpt = SolveTools.GetScopeBoxOptionForEdit(doc, selElems(0))
                        pScopeBoxOpt.IsModalDialog = True ' use ShowDialog vs Show
                        pScopeBoxOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        Dim wih As New Interop.WindowInteropHelper(pScopeBoxOpt)
                        wih.Owner = uiApp.MainWindowHandle
                        If pScopeBoxOpt.ShowDialog = True Then
                            ' editSBO is the object handed to the dialog as ScopeBoxOpt, and it is
                            ' the one passed to the save.
                            ProjectTools.SaveScopeBoxOption(doc, editSBO, "")
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.GlobalParameterOption Then

                    ' Global parameter tools are built during refresh with the parameter element
                    ' as their only element, which is what this cast relies on.
                    Dim elemGP As GlobalParameter = DirectCast(selElems(0), GlobalParameter)
                    ' This dialog receives its option through the constructor. Unlike the other
                    ' branches, it is shown without an owner window and without IsModalDialog
                    ' being set.
                    Dim pGlobalParamOpt As New Views.EditGlobalParameterOpt(SolveTools.GetGlobalParameterOption(doc, elemGP))
                    pGlobalParamOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                    ' An option with no conditions is taken as a stale browser entry.
                    If pGlobalParamOpt.EditOpt.Conditions.Count > 0 Then
                        If pGlobalParamOpt.ShowDialog = True Then
                            ProjectTools.SaveGlobalParameterOption(doc, pGlobalParamOpt.EditOpt)
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.ExtOpeningAutoDim Then

                    Dim distinctOpts As List(Of ExtOpeningAutoDim) = ProjectTools.GetDistinctExtOpeningAutoDims(doc, selElems)
                    If distinctOpts.Count = 1 Then
                        Dim pEditOpt As New Views.EditExtOpeningAutoDim
                        pEditOpt.EditOpt = distinctOpts(0)
                        ' Both the working copy and the separately read original are prepared for
                        ' edit, so the dialog gets the two in the same prepared form.
                        pEditOpt.EditOpt.PrepareForEdit(doc)
                        pEditOpt.OriginalOpt = SolveTools.GetExtOpeningAutoDim(doc, pEditOpt.EditOpt.Elem)
                        pEditOpt.OriginalOpt.PrepareForEdit(doc)
                        pEditOpt.SelCond = pEditOpt.EditOpt.Conditions(0)
                        pEditOpt.SelElemCount = pEditOpt.EditOpt.Elems.Count
                        pEditOpt.IsModalDialog = True ' use ShowDialog vs Show
                        pEditOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
                        Dim wih As New Interop.WindowInteropHelper(pEditOpt)
                        wih.Owner = uiApp.MainWindowHandle
                        If pEditOpt.ShowDialog = True Then
                            ProjectTools.SaveExtOpeningAutoDims(doc, pEditOpt.EditOpt)
                            RefreshOptionBrowser(doc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If
                End If

            ElseIf request = OptionBrowserRequest.RemoveOptionTool Then

                ' Each schema identifies the extensible-storage entity that stores one option kind
                ' on an element; deleting that entity removes the option from the element.
                Dim schOO As Schema = MySchemas.ObjectOptionSchema
                Dim schPO As Schema = MySchemas.PropertyOptionSchema
                Dim schTO As Schema = MySchemas.TextOptionSchema
                Dim schTFO As Schema = MySchemas.TransformOptionSchema
                Dim schSBO As Schema = MySchemas.ScopeBoxOptionSchema
                Dim schGB As Schema = MySchemas.GlobalParameterOptionSchema
                Dim schEOAD As Schema = MySchemas.ExtOpeningAutoDimSchema

                ' The confirmation shows the option type and the number of picked elements;
                ' answering No leaves the document and the browser unchanged.
                If EditSelElemsOnly = True Then
                    If MessageBox.Show("Remove " & vOptionBrowser.SelOptionTool.TypeDisplay & " Option from (" & vOptionBrowser.SelOptionToolElements.Count & ") selected objects?",
                                   "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' All deletions run in one named transaction, so a single Undo in Revit
                        ' restores every removed option.
                        Using t As New Transaction(doc, "Remove " & vOptionBrowser.SelOptionTool.TypeDisplay & " Options")
                            t.Start()
                            Dim ot As OptionTool = vOptionBrowser.SelOptionTool
                            ' For each element only the entity of the tool's own kind is deleted,
                            ' and only if the element has one. A WorksetOption tool matches none
                            ' of the branches, so its elements are left unchanged.
                            For Each elem As Element In vOptionBrowser.SelOptionToolElements
                                If ot.Type = OptionToolType.ObjectOption Then
                                    If elem.GetEntity(schOO).IsValid Then elem.DeleteEntity(schOO)
                                ElseIf ot.Type = OptionToolType.PropertyOption Then
                                    If elem.GetEntity(schPO).IsValid Then elem.DeleteEntity(schPO)
                                ElseIf ot.Type = OptionToolType.TextOption Then
                                    If elem.GetEntity(schTO).IsValid Then elem.DeleteEntity(schTO)
                                ElseIf ot.Type = OptionToolType.TransformOption Then
                                    If elem.GetEntity(schTFO).IsValid Then elem.DeleteEntity(schTFO)
                                ElseIf ot.Type = OptionToolType.ScopeBoxOption Then
                                    If elem.GetEntity(schSBO).IsValid Then elem.DeleteEntity(schSBO)
                                ElseIf ot.Type = OptionToolType.GlobalParameterOption Then
                                    If elem.GetEntity(schGB).IsValid Then elem.DeleteEntity(schGB)
                                ElseIf ot.Type = OptionToolType.ExtOpeningAutoDim Then
                                    If elem.GetEntity(schEOAD).IsValid Then elem.DeleteEntity(schEOAD)
                                End If
                            Next
                            ' The commit comes before the refresh, so the rebuilt list reads the
                            ' document without the removed options.
                            t.Commit()
                        End Using
                        RefreshOptionBrowser(doc)
                    End If
                Else
                    ' Removing whole tools clears the option from every element each selected tool
                    ' was built with, not just the picked rows.
                    If MessageBox.Show("Remove (" & vOptionBrowser.SelOptionTools.Count & ") selected 'Option Tools' from project?", "LotSpec",
                                       MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Using t As New Transaction(doc, "Remove Option Tools")
                            t.Start()
                            ' Each selected tool keeps its own type, so one transaction can remove
                            ' options of several kinds at once.
                            For Each ot As OptionTool In vOptionBrowser.SelOptionTools
                                For Each elem As Element In ot.Elems
                                    If ot.Type = OptionToolType.ObjectOption Then
                                        If elem.GetEntity(schOO).IsValid Then elem.DeleteEntity(schOO)
                                    ElseIf ot.Type = OptionToolType.PropertyOption Then
                                        If elem.GetEntity(schPO).IsValid Then elem.DeleteEntity(schPO)
                                    ElseIf ot.Type = OptionToolType.TextOption Then
                                        If elem.GetEntity(schTO).IsValid Then elem.DeleteEntity(schTO)
                                    ElseIf ot.Type = OptionToolType.TransformOption Then
                                        If elem.GetEntity(schTFO).IsValid Then elem.DeleteEntity(schTFO)
                                    ElseIf ot.Type = OptionToolType.ScopeBoxOption Then
                                        If elem.GetEntity(schSBO).IsValid Then elem.DeleteEntity(schSBO)
                                    ElseIf ot.Type = OptionToolType.GlobalParameterOption Then
                                        If elem.GetEntity(schGB).IsValid Then elem.DeleteEntity(schGB)
                                    ElseIf ot.Type = OptionToolType.ExtOpeningAutoDim Then
                                        If elem.GetEntity(schEOAD).IsValid Then elem.DeleteEntity(schEOAD)
                                    End If
                                Next
                            Next
                            t.Commit()
                        End Using
                        RefreshOptionBrowser(doc)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are reported only by message; the Using blocks dispose any open transaction
            ' as the exception leaves them.
            MsgBox(ex.Message)
        End Try
        ' This sits after the Try block, so the window is told Revit is free whether the request
        ' succeeded or failed.
        vOptionBrowser.WaitingForRevit = False
    End Sub

    Public Function GetName() As String Implements Autodesk.Revit.UI.IExternalEventHandler.GetName
        ' The handler supplies no name to Revit.
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds OptionTools from scratch in a fixed order: object, property, text, transform, scope
    ''' box, global parameter, opening auto-dimension and workset options. Each kind is gated by its
    ''' Show flag, and every tool must pass the category filter (where the kind uses it) and the
    ''' condition-text filter. Each tool carries a summary string, its elements and an error flag
    ''' from rule validation.
    ''' </summary>
    Private Sub RefreshOptionBrowser(doc As Document)
        ' The LotSpec XML is loaded once and reused for every rule parse and validation below.
        Dim lsXDoc As System.Xml.Linq.XDocument = Common.LotSpecXml.GetXdoc(vOptionBrowser.lspecFile)
        ' Nothing means the collectors search the whole project; a view is set only when
        ' ActiveViewOnly is True.
        Dim activeView As View = Nothing
        If vOptionBrowser.ActiveViewOnly = True Then
            activeView = doc.ActiveView
            ' The scope label reads, for example, "View: Level 1"; project-wide, a document saved
            ' as House.rvt gives "Project: House", and an unsaved document with an empty path
            ' gives just "Project: ".
            vOptionBrowser.SearchScope = "View: " & activeView.Name
        Else
            vOptionBrowser.SearchScope = "Project: " & System.IO.Path.GetFileNameWithoutExtension(doc.PathName)
        End If
        ' A new collection replaces the old one, so tools from the previous refresh are never
        ' mixed in.
        vOptionBrowser.OptionTools = New System.Collections.ObjectModel.ObservableCollection(Of OptionTool)

        'Object Options
        If vOptionBrowser.ShowObjectOptions = True Then
            Dim distinctObjectOpts As New List(Of ObjectOpt)
            ' The collector gives one option per element. Each element's option is read again and
            ' matched with FindDuplicate against the groups found so far. A match adds the element
            ' to that group; otherwise the option starts a new group. Five elements where three
            ' share option A and two share option B yield two tools holding three and two
            ' elements.
            For Each objOpt As ObjectOpt In SolveTools.GetObjectOptions(doc, activeView)
                Dim opEl As Element = objOpt.Elem
                If IncludeElemCategory(opEl) = False Then Continue For
                ' Object options are filtered on the raw rule before grouping, whereas the other
                ' kinds are filtered on their built summary after grouping.
                If IncludeCondition(objOpt.Rule) = False Then Continue For
                Dim optionEvaluated As ObjectOpt = SolveTools.GetObjectOption(opEl)
                Dim existingOpt As ObjectOpt = optionEvaluated.FindDuplicate(distinctObjectOpts, Nothing, Nothing)
                If existingOpt Is Nothing Then
                    optionEvaluated.Elems.Add(opEl)
                    distinctObjectOpts.Add(optionEvaluated)
                Else
                    existingOpt.Elems.Add(opEl)
                End If
            Next
            For Each objOpt As ObjectOpt In distinctObjectOpts
                Dim hasErrRtrn As Boolean = False
                ' The rule is parsed against the XML, and a non-Nothing result from ValidRule
                ' marks the tool as having an error.
                Dim condRule As New OptRule(lsXDoc, objOpt.Rule)
                Dim partInvalid = condRule.ValidRule(lsXDoc)
                If partInvalid IsNot Nothing Then hasErrRtrn = True
                ' For object options the summary shown is the rule text itself.
                Dim ot As New OptionTool(OptionToolType.ObjectOption, objOpt.Rule, objOpt.Elems.ToList, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'Property Options
        If vOptionBrowser.ShowPropertyOptions = True Then
            Dim distinctPropOpts As New List(Of PropertyOpt)
            ' PropertyOptionCollectMode.All is passed, and no condition filter is applied until
            ' the summary is built.
            For Each propOpt As PropertyOpt In SolveTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, activeView)
                Dim opEl As Element = propOpt.Elem
                If IncludeElemCategory(opEl) = False Then Continue For
                Dim optPropOpt As PropertyOpt = SolveTools.GetPropertyOption(doc, opEl, False)
                Dim existingOpt As PropertyOpt = optPropOpt.FindDuplicate(distinctPropOpts, Nothing, Nothing)
                If existingOpt Is Nothing Then
                    optPropOpt.Elems.Add(opEl)
                    distinctPropOpts.Add(optPropOpt)
                Else
                    existingOpt.Elems.Add(opEl)
                End If
            Next
            For Each propOpt As PropertyOpt In distinctPropOpts
                Dim hasErrRtrn As Boolean = False
                Dim propOptString As String = ""
                ' Each condition with a rule adds one line of the form "IF rule THEN property =
                ' value", with lines joined by vbNewLine; conditions with an empty rule add
                ' nothing.
                For Each propOptCond As PropertyOptCond In propOpt.Conditions
                    If String.IsNullOrEmpty(propOptCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(propOptString) = False Then propOptString &= vbNewLine
                    propOptString = propOptString & "IF " & propOptCond.Rule & " THEN "
                    ' ParameterId is used as a built-in parameter through its integer value. A
                    ' missing or invalid id, or a parameter the element lacks, writes a MISSING
                    ' TARGET PROPERTY marker and flags the tool.
                    If propOptCond.ParameterId IsNot Nothing AndAlso propOptCond.ParameterId <> ElementId.InvalidElementId Then
                        Dim propParam As Parameter = propOpt.Elem.Parameter(CType(propOptCond.ParameterId.IntegerValue, BuiltInParameter))
                        If propParam IsNot Nothing Then
                            propOptString = propOptString & propParam.Definition.Name & " = "
                            ' For ElementId parameters the target is shown as "Family: Type" when
                            ' it is an element type, by Name for any other element, and as a
                            ' missing-target marker when the id is invalid or no longer resolves.
                            If propParam.StorageType = StorageType.ElementId Then
                                If propOptCond.ElementId IsNot Nothing AndAlso propOptCond.ElementId <> ElementId.InvalidElementId Then
                                    Dim linkElem As Element = doc.GetElement(propOptCond.ElementId)
                                    Dim linkElemTy As ElementType = TryCast(linkElem, ElementType)
                                    If linkElemTy IsNot Nothing Then
                                        propOptString = propOptString & linkElemTy.FamilyName & ": " & linkElemTy.Name
                                    ElseIf linkElem IsNot Nothing Then
                                        propOptString = propOptString & linkElem.Name
                                    Else
                                        propOptString = propOptString & "**MISSING TARGET FAMILY OR TYPE**"
                                        hasErrRtrn = True
                                    End If
                                Else
                                    propOptString = propOptString & "**MISSING TARGET FAMILY OR TYPE**"
                                    hasErrRtrn = True
                                End If
                            Else
                                ' Other storage types show the stored OptValue text unchanged.
                                propOptString = propOptString & propOptCond.OptValue
                            End If
                        Else
                            propOptString = propOptString & "**MISSING TARGET PROPERTY**"
                            hasErrRtrn = True
                        End If
                    Else
                        propOptString = propOptString & "**MISSING TARGET PROPERTY**"
                        hasErrRtrn = True
                    End If
                Next
                ' The condition filter runs on the full summary, including the marker texts, so
                ' searching for "missing" finds broken tools.
                If IncludeCondition(propOptString) = False Then Continue For
                ' Rules are validated only when no missing target was found, since the tool is
                ' already flagged; this loop does not skip empty rules as the summary loop did.
                If hasErrRtrn = False Then
                    For Each propOptCond As PropertyOptCond In propOpt.Conditions
                        Dim condRule As New OptRule(lsXDoc, propOptCond.Rule)
                        Dim partInvalid = condRule.ValidRule(lsXDoc)
                        If partInvalid IsNot Nothing Then
                            hasErrRtrn = True
                            Exit For
                        End If
                    Next
                End If
                Dim ot As New OptionTool(OptionToolType.PropertyOption, propOptString, propOpt.Elems.ToList, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'Text Options
        If vOptionBrowser.ShowTextOptions = True Then
            Dim distinctTextOpts As New List(Of TextOpt)
            For Each txtOpt As TextOpt In SolveTools.GetTextOptions(doc, activeView)
                Dim opEl As Element = txtOpt.Elem
                If IncludeElemCategory(opEl) = False Then Continue For
                Dim optionEvaluated As TextOpt = SolveTools.GetTextOption(doc, opEl)
                Dim existingOpt As TextOpt = optionEvaluated.FindDuplicate(distinctTextOpts, Nothing, Nothing)
                If existingOpt Is Nothing Then
                    optionEvaluated.Elems.Add(opEl)
                    distinctTextOpts.Add(optionEvaluated)
                Else
                    existingOpt.Elems.Add(opEl)
                End If
            Next
            For Each txtOpt As TextOpt In distinctTextOpts
                Dim txtOptString As String = ""
                ' A condition can add up to three lines: PREFIX when the prefix is non-empty, TEXT
                ' when ReplaceText is True, and SUFFIX when the suffix is non-empty. For example,
                ' rule A with prefix X, ReplaceText False and an empty suffix gives "IF A THEN
                ' PREFIX = X".
                For Each txtOptCond As TextOptCond In txtOpt.Conditions
                    If String.IsNullOrEmpty(txtOptCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(txtOptCond.Prefix) = False Then
                        If String.IsNullOrEmpty(txtOptString) = False Then txtOptString &= vbNewLine
                        txtOptString = txtOptString & "IF " & txtOptCond.Rule & " THEN PREFIX = " & txtOptCond.Prefix
                    End If
                    If txtOptCond.ReplaceText = True Then
                        If String.IsNullOrEmpty(txtOptString) = False Then txtOptString &= vbNewLine
                        txtOptString = txtOptString & "IF " & txtOptCond.Rule & " THEN TEXT = " & txtOptCond.Text
                    End If
                    If String.IsNullOrEmpty(txtOptCond.Suffix) = False Then
                        If String.IsNullOrEmpty(txtOptString) = False Then txtOptString &= vbNewLine
                        txtOptString = txtOptString & "IF " & txtOptCond.Rule & " THEN SUFFIX = " & txtOptCond.Suffix
                    End If
                Next
                If IncludeCondition(txtOptString) = False Then Continue For
                Dim hasErrRtrn As Boolean = False
                ' Validation stops at the first invalid rule, since one failure is enough to flag
                ' the tool.
                For Each txtOptCond As TextOptCond In txtOpt.Conditions
                    Dim condRule As New OptRule(lsXDoc, txtOptCond.Rule)
                    Dim partInvalid = condRule.ValidRule(lsXDoc)
                    If partInvalid IsNot Nothing Then
                        hasErrRtrn = True
                        Exit For
                    End If
                Next
                Dim ot As New OptionTool(OptionToolType.TextOption, txtOptString, txtOpt.Elems.ToList, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'TransformOption
        If vOptionBrowser.ShowTransformOptions = True Then
            Dim distinctTransformOpts As New List(Of TransformOpt)
            For Each transOpt As TransformOpt In SolveTools.GetTransformOptions(doc, activeView)
                Dim opEl As Element = transOpt.Elem
                If IncludeElemCategory(opEl) = False Then Continue For
                Dim optionEvaluated As TransformOpt = SolveTools.GetTransformOption(doc, opEl)
                Dim existingOpt As TransformOpt = optionEvaluated.FindDuplicate(distinctTransformOpts, Nothing, Nothing)
                If existingOpt Is Nothing Then
                    optionEvaluated.Elems.Add(opEl)
                    distinctTransformOpts.Add(optionEvaluated)
                Else
                    existingOpt.Elems.Add(opEl)
                End If
            Next
            For Each transOpt As TransformOpt In distinctTransformOpts
                Dim transOptString As String = ""
                ' A condition adds TRANSLATE when any of X, Y or Z is non-zero, ROTATE with a
                ' degree sign when rotation is on and the angle is non-zero, and MIRROR and COPY
                ' when set. For example, X 0, Y 2, Z 0 gives "IF r THEN TRANSLATE 0, 2, 0".
                For Each transOptCond As TransformOptCond In transOpt.Conditions
                    If String.IsNullOrEmpty(transOptCond.Rule) Then Continue For
                    If transOptCond.X <> 0 OrElse transOptCond.Y <> 0 OrElse transOptCond.Z <> 0 Then
                        If String.IsNullOrEmpty(transOptString) = False Then transOptString &= vbNewLine
                        transOptString = transOptString & "IF " & transOptCond.Rule & " THEN TRANSLATE " & transOptCond.X & ", " & transOptCond.Y & ", " & transOptCond.Z
                    End If
                    If transOptCond.Rotate = True AndAlso transOptCond.RotateAngle <> 0 Then
                        If String.IsNullOrEmpty(transOptString) = False Then transOptString &= vbNewLine
                        transOptString = transOptString & "IF " & transOptCond.Rule & " THEN ROTATE " & transOptCond.RotateAngle & Chr(176)
                    End If
                    If transOptCond.Mirror = True Then
                        If String.IsNullOrEmpty(transOptString) = False Then transOptString &= vbNewLine
                        transOptString = transOptString & "IF " & transOptCond.Rule & " THEN MIRROR"
                    End If
                    If transOptCond.Copy = True Then
                        If String.IsNullOrEmpty(transOptString) = False Then transOptString &= vbNewLine
                        transOptString = transOptString & "IF " & transOptCond.Rule & " THEN COPY"
                    End If
                Next
                If IncludeCondition(transOptString) = False Then Continue For
                Dim hasErrRtrn As Boolean = False
                For Each transOptCond As TransformOptCond In transOpt.Conditions
                    Dim condRule As New OptRule(lsXDoc, transOptCond.Rule)
                    Dim partInvalid = condRule.ValidRule(lsXDoc)
                    If partInvalid IsNot Nothing Then
                        hasErrRtrn = True
                        Exit For
                    End If
                Next
                Dim ot As New OptionTool(OptionToolType.TransformOption, transOptString, transOpt.Elems.ToList, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'Scope Box Options
        If vOptionBrowser.ShowScopeBoxOptions = True Then
            ' Scope box options are not grouped; each one becomes its own tool holding its single
            ' scope box, with the summary made of its rules alone, one per line.
            For Each sbo As ScopeBoxOpt In SolveTools.GetScopeBoxOptions(doc, activeView, Nothing, False, False)
                If IncludeElemCategory(sbo.ScopeBox) = False Then Continue For
                Dim sboCondStr As String = ""
                For Each sboCond As ScopeBoxOptCond In sbo.Conditions
                    If String.IsNullOrEmpty(sboCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(sboCondStr) = False Then sboCondStr &= vbNewLine
                    sboCondStr = sboCondStr & sboCond.Rule
                Next
                If IncludeCondition(sboCondStr) = False Then Continue For
                Dim selElems As New List(Of Element)
                selElems.Add(sbo.ScopeBox)
                Dim hasErrRtrn As Boolean = False
                For Each sboCond As ScopeBoxOptCond In sbo.Conditions
                    Dim condRule As New OptRule(lsXDoc, sboCond.Rule)
                    Dim partInvalid = condRule.ValidRule(lsXDoc)
                    If partInvalid IsNot Nothing Then
                        hasErrRtrn = True
                        Exit For
                    End If
                Next
                Dim ot As New OptionTool(OptionToolType.ScopeBoxOption, sboCondStr, selElems, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'Global Parameters
        If vOptionBrowser.ShowGlobalParameterOptions = True AndAlso vOptionBrowser.ActiveViewOnly = False Then
            Dim distinctGPCOpts As New List(Of GlobalParameterOpt)
            For Each gpOpt As GlobalParameterOpt In SolveTools.GetGlobalParameterOptions(doc)
                Dim gpCondString As String = ""
                For Each gpc As GlobalParameterOptCond In gpOpt.Conditions
                    If String.IsNullOrEmpty(gpc.Rule) Then Continue For
                    If String.IsNullOrEmpty(gpCondString) = False Then gpCondString &= vbNewLine
                    gpCondString = gpCondString & "IF " & gpc.Rule & " THEN '" & gpOpt.Elem.Name & "' = " & gpc.OptDisplayValue
                Next
                If IncludeCondition(gpCondString) = False Then Continue For
                Dim gpElems As New List(Of Element)
                gpElems.Add(gpOpt.Elem)
                Dim hasErrRtrn As Boolean = False
                For Each gpc As GlobalParameterOptCond In gpOpt.Conditions
                    Dim condRule As New OptRule(lsXDoc, gpc.Rule)
                    Dim partInvalid = condRule.ValidRule(lsXDoc)
                    If partInvalid IsNot Nothing Then
                        hasErrRtrn = True
                        Exit For
                    End If
                Next
                Dim ot As New OptionTool(OptionToolType.GlobalParameterOption, gpCondString, gpElems, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'External Opening Auto Dims
        If vOptionBrowser.ShowExtOpeningAutoDims = True Then
            Dim distinctAutoDimOpts As New List(Of ExtOpeningAutoDim)
            For Each autoDimOpt As ExtOpeningAutoDim In SolveTools.GetExtOpeningAutoDims(doc, activeView)
                ' Entries whose IsValid is False are dropped before the category filter and
                ' grouping.
                If autoDimOpt.IsValid = False Then Continue For
                Dim opEl As Element = autoDimOpt.Elem
                If IncludeElemCategory(opEl) = False Then Continue For
                Dim optionEvaluated As ExtOpeningAutoDim = SolveTools.GetExtOpeningAutoDim(doc, opEl)
                Dim existingOpt As ExtOpeningAutoDim = optionEvaluated.FindDuplicate(distinctAutoDimOpts, Nothing, Nothing)
                If existingOpt Is Nothing Then
                    optionEvaluated.Elems.Add(opEl)
                    distinctAutoDimOpts.Add(optionEvaluated)
                Else
                    existingOpt.Elems.Add(opEl)
                End If
            Next
            For Each autoDimOpt As ExtOpeningAutoDim In distinctAutoDimOpts
                Dim extOpeningAutoDimString As String = ""
                ' Each condition that names a view adds one line, such as "Dimension To
                ' RIGHT/CENTER @FRONT/RIGHT In Level 1 If r". A slash is written only when an
                ' earlier flag in the same group was set, so the separators fall between set
                ' flags.
                For Each extOpeningAutoDimCond As ExtOpeningAutoDimCond In autoDimOpt.Conditions
                    If extOpeningAutoDimCond.ViewId Is Nothing Then Continue For
                    Dim dimToView As View = doc.GetElement(extOpeningAutoDimCond.ViewId)
                    If String.IsNullOrEmpty(extOpeningAutoDimString) = False Then extOpeningAutoDimString &= vbNewLine
                    extOpeningAutoDimString = extOpeningAutoDimString & "Dimension To "
                    If extOpeningAutoDimCond.DimLeft Then extOpeningAutoDimString = extOpeningAutoDimString & "LEFT"
                    If extOpeningAutoDimCond.DimRight Then
                        If extOpeningAutoDimCond.DimLeft Then extOpeningAutoDimString = extOpeningAutoDimString & "/"
                        extOpeningAutoDimString = extOpeningAutoDimString & "RIGHT"
                    End If
                    If extOpeningAutoDimCond.DimCenter Then
                        If extOpeningAutoDimCond.DimLeft OrElse extOpeningAutoDimCond.DimRight Then extOpeningAutoDimString = extOpeningAutoDimString & "/"
                        extOpeningAutoDimString = extOpeningAutoDimString & "CENTER"
                    End If
                    extOpeningAutoDimString = extOpeningAutoDimString & " @"
                    If extOpeningAutoDimCond.IsFront Then extOpeningAutoDimString = extOpeningAutoDimString & "FRONT"
                    If extOpeningAutoDimCond.IsBack Then
                        If extOpeningAutoDimCond.IsFront Then extOpeningAutoDimString = extOpeningAutoDimString & "/"
                        extOpeningAutoDimString = extOpeningAutoDimString & "BACK"
                    End If
                    If extOpeningAutoDimCond.IsLeft Then
                        If extOpeningAutoDimCond.IsFront OrElse extOpeningAutoDimCond.IsBack Then extOpeningAutoDimString = extOpeningAutoDimString & "/"
                        extOpeningAutoDimString = extOpeningAutoDimString & "LEFT"
                    End If
                    If extOpeningAutoDimCond.IsRight Then
                        If extOpeningAutoDimCond.IsFront OrElse extOpeningAutoDimCond.IsBack OrElse extOpeningAutoDimCond.IsLeft Then extOpeningAutoDimString = extOpeningAutoDimString & "/"
                        extOpeningAutoDimString = extOpeningAutoDimString & "RIGHT"
                    End If
                    extOpeningAutoDimString = extOpeningAutoDimString & " In " & dimToView.Name
                    ' The "If" part is appended only when a rule exists, so a dimension without a
                    ' rule shows none.
                    If String.IsNullOrEmpty(extOpeningAutoDimCond.Rule) = False Then
                        extOpeningAutoDimString = extOpeningAutoDimString & " If " & extOpeningAutoDimCond.Rule
                    End If
                Next
                If IncludeCondition(extOpeningAutoDimString) = False Then Continue For
                Dim hasErrRtrn As Boolean = False
                ' Only conditions with a rule are validated here, unlike the other kinds, which
                ' pass every condition to OptRule.
                For Each extOpeningAutoDimCond As ExtOpeningAutoDimCond In autoDimOpt.Conditions.Where(Function(c) Not String.IsNullOrEmpty(c.Rule))
                    Dim condRule As New OptRule(lsXDoc, extOpeningAutoDimCond.Rule)
                    Dim partInvalid = condRule.ValidRule(lsXDoc)
                    If partInvalid IsNot Nothing Then
                        hasErrRtrn = True
                        Exit For
                    End If
                Next
                Dim ot As New OptionTool(OptionToolType.ExtOpeningAutoDim, extOpeningAutoDimString, autoDimOpt.Elems.ToList, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If

        'Worksets
        If vOptionBrowser.ShowWorksetOptions = True AndAlso vOptionBrowser.ActiveViewOnly = False Then
            Dim worksetConditions As List(Of WorksetModel) = ProjectTools.GetWorksets(doc)
            Dim filteredConditions = From wsm In worksetConditions
                                     Where String.IsNullOrEmpty(wsm.Rule) = False
            For Each wsModel As WorksetModel In filteredConditions
                If IncludeCondition(wsModel.Rule) = False Then Continue For
                ' The workset's elements are collected live with a non-inverted
                ' ElementWorksetFilter, which matches every element in that workset.
                Dim filtElemCol = New FilteredElementCollector(doc)
                Dim Filter = New ElementWorksetFilter(wsModel.Workset.Id, False)
                Dim evaluatedElems = filtElemCol.WherePasses(Filter).ToElements
                Dim hasErrRtrn As Boolean = False
                Dim condRule As New OptRule(lsXDoc, wsModel.Rule)
                Dim partInvalid = condRule.ValidRule(lsXDoc)
                If partInvalid IsNot Nothing Then hasErrRtrn = True
                ' The summary reads, for example, "KEEP 'Garage' IF r"; unlike the other kinds,
                ' workset tools skip the category filter.
                Dim txt As String = "KEEP '" & wsModel.Workset.Name & "' IF " & wsModel.Rule
                Dim ot As New OptionTool(OptionToolType.WorksetOption, txt, evaluatedElems, hasErrRtrn)
                vOptionBrowser.OptionTools.Add(ot)
            Next
        End If
    End Sub

    ''' <summary>
    ''' With ShowAllCategories off, an element passes only if it has a category whose name matches a
    ''' checked category entry, ignoring case, so "walls" matches "Walls". Elements without a
    ''' category never pass in that mode.
    ''' </summary>
    Private Function IncludeElemCategory(elem As Element) As Boolean
        If vOptionBrowser.ShowAllCategories = False Then
            For Each cm As Models.CategoryModel In vOptionBrowser.Categories
                If elem.Category IsNot Nothing AndAlso cm.IsChecked = True _
                AndAlso elem.Category.Name.ToLower = cm.Category.Name.ToLower Then Return True
            Next
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' An empty filter lets everything through. Otherwise the match is a case-insensitive substring
    ''' test, so the filter "roof" matches "IF Roof=Hip THEN COPY".
    ''' </summary>
    Private Function IncludeCondition(txt As String) As Boolean
        If String.IsNullOrEmpty(vOptionBrowser.ConditionContains) Then
            Return True
        Else
            Return txt.ToLower.Contains(vOptionBrowser.ConditionContains.ToLower)
        End If
    End Function

End Class
