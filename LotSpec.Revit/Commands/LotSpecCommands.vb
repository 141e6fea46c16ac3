' These are the Revit external commands for the LotSpec add-in. Most of them gather target
' elements from the current selection, a filtered pick prompt, the active view or the project
' information. They then group those elements into distinct options through ProjectTools and pass
' the result to the shared ExtApp.thisApp instance. A single option opens that object's edit
' dialog, and several open a selection dialog that also receives the element count. The settings
' command first makes sure the project's lotspec.xml exists, then fills a WPF dialog with view
' templates and scope boxes. It saves inside a TransactionGroup while
' ExtApp.thisApp.RollBackFailures and a SolveLog collect Revit failures to show afterwards.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common


Namespace Commands

    ''' <summary>
    ''' Manual transaction mode means Revit opens no transaction for the command, so any model
    ''' change here must run inside a Transaction or TransactionGroup that the command opens itself.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class EditMasterSetSettings
        Implements IExternalCommand

        ''' <summary>
        ''' Every exit returns Result.Succeeded, including when LotSpec is unavailable or the user
        ''' declines or cancels, so Revit never reports these outcomes as failures.
        ''' </summary>
        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim uiApp As UIApplication = commandData.Application
            Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document


            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            ' If lotspec.xml file does not exist in current project folder, then check if installer lotspec.xml
            ' is available and if not, do not run command
            Dim lsFileName As String = LotSpecDefaults.GetLotSpecXML(doc)
            ' The project's lotspec.xml must exist before the dialog can open; when it is missing,
            ' the user is offered a new one instead.
            If System.IO.File.Exists(lsFileName) = False Then
                ' The availability result is read by index: position 0 is tested as the yes/no
                ' flag and position 1 is shown as the message text.
                Dim availability = SettingTools.IsLotSpecAvailable(doc)
                If availability(0) = False Then
                    System.Windows.MessageBox.Show(availability(1), "LotSpec", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                    Return Result.Succeeded
                End If

                ' The create prompt is reached only when LotSpec is available but the project file
                ' is missing.
                Dim meb As System.Windows.MessageBoxResult = System.Windows.MessageBox.Show(
                "Create new 'lotspec.xml' file for active project?",
                "Create new 'lotspec.xml' file?",
                System.Windows.MessageBoxButton.YesNo,
                System.Windows.MessageBoxImage.Warning)

                If meb = System.Windows.MessageBoxResult.Yes Then
                    LotSpecXml.CreateNewFileIfDontExist(lsFileName)
                    ' The file is checked again after creation, so that if nothing was written the
                    ' command stops instead of opening a dialog with no backing file.
                    If System.IO.File.Exists(lsFileName) = False Then Return Result.Succeeded
                Else
                    Return Result.Succeeded
                End If

            End If


            ' ShowDialog
            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            Dim settings As New Views.MasterSetSettings(doc)
            ' The mapping built on the next line reads settings.MasterSetViewMapTemplate, so the
            ' view settings are refreshed before it.
            settings.RefreshViewSettings()
            settings.MasterSetViewMaps = New ObjectModel.ObservableCollection(Of Models.MasterSetViewMap)(
                SettingTools.GetMasterSetViewMapping(doc, settings.MasterSetViewMapTemplate))

            ' ViewTemplates
            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            Dim viewColl As New FilteredElementCollector(doc)
            ' OfClass(View) returns ordinary views and templates alike, so the loop below keeps
            ' only those with IsTemplate set.
            viewColl.OfClass(GetType(View))
            Dim templateModels As New List(Of Models.ViewModel)
            For Each v As View In viewColl
                If v.IsTemplate Then templateModels.Add(New Models.ViewModel(v))
            Next
            ' The templates are sorted by title and wrapped in an ObservableCollection, so the
            ' dialog's bound list also picks up the blank entry inserted later.
            settings.ViewTemplates = New ObjectModel.ObservableCollection(Of Models.ViewModel)(templateModels.OrderBy(Function(vt) vt.ViewTitle).ToList)

            ' This reads the template ElementId stored in the project setting for this schema;
            ' Nothing means no template has been saved yet.
            Dim elId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema)
            If elId IsNot Nothing Then
                ' Ids are compared by IntegerValue. If the saved template no longer exists,
                ' nothing matches, SelViewTemplate stays Nothing and the blank entry is chosen
                ' below.
                Dim matchingTemplates = From vm As Models.ViewModel In settings.ViewTemplates
                                        Where vm.View.Id.IntegerValue = elId.IntegerValue
                If matchingTemplates.Count > 0 Then settings.SelViewTemplate = matchingTemplates(0)
            End If

            ' The blank ViewModel is inserted at index 0 only after matching, so it can never
            ' match a stored id. For example, templates B and A with no saved setting become the
            ' list [blank, A, B], with blank selected.
            settings.ViewTemplates.Insert(0, New Models.ViewModel())
            If settings.SelViewTemplate Is Nothing Then
                settings.SelViewTemplate = settings.ViewTemplates(0)
            End If


            ' ScopeBoxTemplates
            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            Dim elColl As New FilteredElementCollector(doc)
            ' OST_VolumeOfInterest is Revit's built-in category for scope boxes.
            elColl.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
            Dim scopeBoxModels As New List(Of Models.ElementModel)
            For Each el As Element In elColl
                scopeBoxModels.Add(New Models.ElementModel(el))
            Next
            settings.ScopeBoxTemplates = New ObjectModel.ObservableCollection(Of Models.ElementModel)(scopeBoxModels.OrderBy(Function(em) em.ElementName).ToList)

            ' Scope boxes use the same pattern as view templates: a stored id is matched by
            ' IntegerValue, then a blank entry is placed at index 0 as the fallback selection.
            Dim scopeBoxId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema)
            If scopeBoxId IsNot Nothing Then
                Dim matchingScopeBoxes = From em As Models.ElementModel In settings.ScopeBoxTemplates
                                         Where em.Element.Id.IntegerValue = scopeBoxId.IntegerValue
                If matchingScopeBoxes.Count > 0 Then settings.SelScopeBoxTemplate = matchingScopeBoxes(0)
            End If

            settings.ScopeBoxTemplates.Insert(0, New Models.ElementModel())
            If settings.SelScopeBoxTemplate Is Nothing Then
                settings.SelScopeBoxTemplate = settings.ScopeBoxTemplates(0)
            End If

            ' Set Window Owner
            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            Dim helper As New System.Windows.Interop.WindowInteropHelper(settings)
            ' Setting the WPF window's owner to Revit's main window handle keeps the modal dialog
            ' in front of Revit and tied to it.
            helper.Owner = uiApp.MainWindowHandle


            ' Display Dialog
            '----------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            Dim diagResult = settings.ShowDialog

            ' ShowDialog returns a nullable Boolean, and only True saves anything; False and
            ' Nothing both leave the project unchanged.
            If diagResult = True Then
                ' The failure flag and a fresh SolveLog are set before the save starts, so failure
                ' handling that runs during the inner transactions sees them and records messages
                ' into this log.
                ExtApp.thisApp.RollBackFailures = True
                ExtApp.thisApp.sl = New Models.SolveLog(SolveRequest.None)


                ' Assimilate merges whatever transactions the two save calls commit into one undo
                ' item named "Edit Master Set Settings".
                Using tran As New TransactionGroup(doc, "Edit Master Set Settings")
                    tran.Start()
                    ' Save LotSpecSettings
                    settings.SaveViewSettings(False)

                    ' Save Master Set View Mapping
                    SettingTools.SaveMasterSetViewMapping(doc, settings.MasterSetViewMaps.ToList)

                    tran.Assimilate()
                End Using


                ' The flag is cleared once the group has closed, so Revit failures raised after
                ' this command are not affected by it.
                ExtApp.thisApp.RollBackFailures = False


                ' The log dialog appears only when failures were captured, and duplicate messages
                ' are removed from the list before it is shown.
                If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                    ProjectTools.RemoveDuplicateFailureMessages()

                    Dim log As Views.FailureMessageLog = New Views.FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                    log.ShowDialog()
                End If
                ' The shared SolveLog is cleared so that later code sees no active log, and the
                ' edit-options panel is refreshed to reflect the new settings.
                ExtApp.thisApp.sl = Nothing
                ExtApp.thisApp.dpEditOptions.RefreshAll()
            End If
            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds or edits the object option for the selected elements, or for the active view when the
    ''' user picks nothing.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditObjectOption
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            ' Nothing is passed where AddEditTextOption passes a category, so here the current
            ' selection is taken as it comes.
            Dim selElems = ProjectTools.GetSelectionFromActiveView(uidoc, Nothing)
            If selElems.Count < 1 Then
                ' With nothing preselected, the user picks elements through SelObjectOptionFilter.
                selElems = UserInput.SelectElems(uidoc, New SelObjectOptionFilter(), "Select Object(s) to Add/Edit Object Option", False)
            End If
            ' A Nothing result from the pick prompt is treated as the user cancelling.
            If selElems Is Nothing Then Return Result.Cancelled
            ' An empty but non-null pick result differs from cancelling: the user is offered the
            ' active view itself as the target.
            If selElems.Count < 1 Then
                Dim msgb = System.Windows.MessageBox.Show(
                    "Edit Object Option on Active View?",
                    "Active View?",
                    System.Windows.MessageBoxButton.YesNo,
                    System.Windows.MessageBoxImage.Question)
                If msgb = System.Windows.MessageBoxResult.Yes Then
                    selElems.Add(doc.ActiveView)
                Else
                    Return Result.Cancelled
                End If
            End If

            ' The elements are grouped by their distinct object options. One group goes straight
            ' to the edit dialog, and several go to a selection dialog.
            Dim objOptColl As List(Of Models.ObjectOpt) = ProjectTools.GetDistinctObjectOptions(selElems)
            If objOptColl.Count = 1 Then
                ' The selection is reset only when the single option belongs to something other
                ' than the active view, so a view target leaves the current selection alone.
                If objOptColl(0).Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
                    Dim selElemIds As New List(Of Autodesk.Revit.DB.ElementId)
                    For Each el As Element In selElems
                        selElemIds.Add(el.Id)
                    Next
                    ' Selecting the target elements highlights in the model what the edit dialog
                    ' will change.
                    uidoc.Selection.SetElementIds(selElemIds)
                    uidoc.RefreshActiveView()
                End If

                ExtApp.thisApp.ShowEditObjectOptDialog(commandData.Application, objOptColl(0))
            Else
                ExtApp.thisApp.ShowSelObjectOptDialog(commandData.Application, objOptColl, selElems.Count)
            End If

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds or edits transform options for the selected elements. Unlike the object option command,
    ''' it has no active-view fallback.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditTransformOption
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            Dim selElems = ProjectTools.GetSelectionFromActiveView(uidoc, Nothing)
            If selElems.Count < 1 Then
                selElems = UserInput.SelectElems(uidoc, New SelObjectOptionFilter(), "Select Object(s) to Add/Edit Transform Option", False)
            End If
            If selElems Is Nothing OrElse selElems.Count < 1 Then Return Result.Cancelled

            ' The elements are grouped by distinct transform option. A single group is highlighted
            ' and edited directly; several go to the selection dialog along with the element
            ' count.
            Dim objTransColl As List(Of Models.TransformOpt) = ProjectTools.GetDistinctTransformOptions(doc, selElems)
            If objTransColl.Count = 1 Then
                Dim selElemIds As New List(Of Autodesk.Revit.DB.ElementId)
                For Each el As Element In selElems
                    selElemIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(selElemIds)
                uidoc.RefreshActiveView()
                ExtApp.thisApp.ShowEditTransOptDialog(commandData.Application, objTransColl(0))
            Else
                ExtApp.thisApp.ShowSelTransOptDialog(commandData.Application, objTransColl, selElems.Count)
            End If

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds or edits exterior opening auto-dimensions, which apply only to doors and windows.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditExtOpeningAutoDim
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            Dim selElems = ProjectTools.GetSelectionFromActiveView(uidoc, Nothing)

            ' The loop runs over a ToList copy, so removing items from selElems does not change
            ' the collection being enumerated.
            For Each el As Element In selElems.ToList
                ' Elements without a category are dropped first, because the next test reads
                ' Category.Id.
                If el.Category Is Nothing Then
                    selElems.Remove(el)
                    Continue For
                End If

                ' Only doors and windows are kept, by comparing the category's integer id with the
                ' built-in category values. For example, two doors and a wall leave just the two
                ' doors, and the pick prompt is skipped.
                If el.Category.Id.IntegerValue <> CType(BuiltInCategory.OST_Doors, Integer) AndAlso
                        el.Category.Id.IntegerValue <> CType(BuiltInCategory.OST_Windows, Integer) Then
                    selElems.Remove(el)
                    Continue For
                End If
            Next

            If selElems.Count < 1 Then
                ' The user is prompted to pick through SelDoorWindowFilter only when no door or
                ' window remained in the selection.
                selElems = UserInput.SelectElems(uidoc, New SelDoorWindowFilter(), "Select Object(s) to Add/Edit Exterior Opening Auto Dim", False)
            End If

            If selElems Is Nothing OrElse selElems.Count < 1 Then Return Result.Cancelled
            Dim openingColl As List(Of Models.ExtOpeningAutoDim) = ProjectTools.GetDistinctExtOpeningAutoDims(doc, selElems)
            If openingColl.Count = 1 Then
                Dim selElemIds As New List(Of Autodesk.Revit.DB.ElementId)
                For Each el As Element In selElems
                    selElemIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(selElemIds)
                uidoc.RefreshActiveView()
                ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(commandData.Application, openingColl(0))
            Else
                ExtApp.thisApp.ShowSelExtOpeningAutoDimDialog(commandData.Application, openingColl, selElems.Count)
            End If

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds or edits property options for the selected elements.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditPropertyOption
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            Dim selElems = ProjectTools.GetSelectionFromActiveView(uidoc, Nothing)
            If selElems.Count < 1 Then
                selElems = UserInput.SelectElems(uidoc, New SelObjectOptionFilter(), "Select Object(s) to Add/Edit Property Option", False)
            End If
            If selElems Is Nothing OrElse selElems.Count < 1 Then Return Result.Cancelled

            Dim propOptColl As List(Of Models.PropertyOpt) = ProjectTools.GetDistinctPropertyOptions(doc, selElems)
            If propOptColl.Count = 1 Then
                Dim selElemIds As New List(Of Autodesk.Revit.DB.ElementId)
                For Each el As Element In selElems
                    selElemIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(selElemIds)
                uidoc.RefreshActiveView()
                ExtApp.thisApp.ShowEditPropertyOptDialog(commandData.Application, propOptColl(0))
            Else
                ' Several options are ordered by the category name of each option's element, then
                ' by how many elements share the option. For example, a Doors option with 3
                ' elements comes before a Doors option with 5, and both come before Walls.
                propOptColl = propOptColl _
                    .OrderBy(Function(opt) opt.Elem.Category.Name) _
                    .ThenBy(Function(opt) opt.Elems.Count).ToList
                ExtApp.thisApp.ShowSelPropertyOptDialog(commandData.Application, propOptColl, selElems.Count)
            End If

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Edits the property option of the active view directly, with no selection step.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditActiveViewPropertyOption
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' The option is fetched for the active view, and the view is added to its Elems so the
            ' edit dialog has the element it applies to.
            Dim propOpt = SolveTools.GetPropertyOption(doc, doc.ActiveView, True)
            propOpt.Elems.Add(doc.ActiveView)
            ExtApp.thisApp.ShowEditPropertyOptDialog(commandData.Application, propOpt)

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Edits the property option of the project information element, which has no selection step.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditProjectInfoPropertyOption
        Implements IExternalCommand


        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' As with the active view, the ProjectInformation element is added to the option's
            ' Elems before the edit dialog opens.
            Dim propOpt = SolveTools.GetPropertyOption(doc, doc.ProjectInformation, True)
            propOpt.Elems.Add(doc.ProjectInformation)
            ExtApp.thisApp.ShowEditPropertyOptDialog(commandData.Application, propOpt)

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds or edits text options, and applies only to text notes.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditTextOption
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            ' Passing OST_TextNotes limits the preselection to text notes; picking afterwards uses
            ' SelTextOptionFilter.
            Dim selElems = ProjectTools.GetSelectionFromActiveView(uidoc, BuiltInCategory.OST_TextNotes)
            If selElems.Count < 1 Then
                selElems = UserInput.SelectElems(uidoc, New SelTextOptionFilter(), "Select Text Note(s) to Add/Edit Text Option", False)
            End If
            If selElems Is Nothing OrElse selElems.Count < 1 Then Return Result.Cancelled

            ' The text notes are grouped by distinct text option, with the same
            ' single-versus-several dialog split as the other option commands.
            Dim txtOptColl As List(Of Models.TextOpt) = ProjectTools.GetDistinctTextOptions(doc, selElems)
            If txtOptColl.Count = 1 Then
                Dim selElemIds As New List(Of Autodesk.Revit.DB.ElementId)
                For Each el As Element In selElems
                    selElemIds.Add(el.Id)
                Next
                uidoc.Selection.SetElementIds(selElemIds)
                uidoc.RefreshActiveView()
                ExtApp.thisApp.ShowEditTextOptDialog(commandData.Application, txtOptColl(0))
            Else
                ExtApp.thisApp.ShowSelTextOptDialog(commandData.Application, txtOptColl, selElems.Count)
            End If

            Return Result.Succeeded
        End Function
    End Class


    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class MatchInPlaceOptions
        Implements IExternalCommand


        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute


            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uidoc As New UIDocument(doc)

            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Adds labels for all object options inside one transaction, so the whole change forms a
    ''' single undo step.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddObjectOptionLabels
        Implements IExternalCommand


        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            ' The transaction is committed after the labels are added, inside the Using block so
            ' it is disposed on every exit.
            Using tran As New Transaction(doc, "Add Object Option Labels")
                tran.Start()
                ProjectTools.AddAllObjectOptionLabels(doc, False)
                tran.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Deletes the object option labels in the active view inside one transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteObjectOptionLabels
        Implements IExternalCommand


        Public Function Execute(ByVal commandData As ExternalCommandData,
                                     ByRef message As String,
                                     ByVal elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using tran As New Transaction(doc, "Delete Object Option Labels")
                tran.Start()
                ' Only labels under ObjectOptionLabelSchema in the active view are passed for
                ' deletion.
                ProjectTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, doc.ActiveView)
                tran.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

End Namespace
