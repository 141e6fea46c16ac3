' Opens the LotSpec settings dialog for the active Revit document and, when the user accepts,
' writes the edited values back. Values are gathered from three places and loaded into one
' Views.Settings object: lotspec.xml, entities stored on the project, and elements of the document
' such as text note types, line styles, dimension types and view sheet sets. The dialog is shown
' modally with the Revit main window as its owner. On OK, the document changes run inside one
' TransactionGroup while ExtApp.thisApp.RollBackFailures is True and a fresh SolveLog sits in
' ExtApp.thisApp.sl; failures collected there are shown afterwards. lotspec.xml is rewritten only
' if certain project settings changed, and the edit-options pane is refreshed whether the dialog
' was accepted or cancelled.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports CG = CGVisions.Revit.XRAY
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Linq
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Animation
Imports System.Data
Imports System.Text.RegularExpressions
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports System.Reflection.Emit

Namespace Commands
''' <summary>
''' Manual mode means Revit opens no transaction for this command; every change below runs in the
''' TransactionGroup and Transaction that the command opens itself.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)> _
Public Class EditSettings
    Implements IExternalCommand

    ''' <summary>
    ''' Every exit path returns Result.Succeeded, so declining to create lotspec.xml, an unavailable
    ''' project or a cancelled dialog is never reported to Revit as a failure.
    ''' </summary>
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim app As UIApplication = commandData.Application
        Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document

        'get lotspec.xml
        Dim sLotspecXML As String = LotSpecDefaults.GetLotSpecXML(doc)
        ' A missing lotspec.xml is handled before anything else, because every later read and save
        ' uses this path.
        If Not File.Exists(sLotspecXML) Then
            ' The result is indexed as a pair: element 0 is tested as a Boolean and element 1 is
            ' shown as the message text.
            Dim availability = SettingTools.IsLotSpecAvailable(doc)
            ' When LotSpec is not available for this project, the reason is shown and the command
            ' ends without offering to create a file.
            If availability(0) = False Then
                MessageBox.Show(availability(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Result.Succeeded
            End If
            ' The file is created only on Yes; answering No ends the command before the dialog is
            ' built.
            If MessageBox.Show("Create New 'lotspec.xml' file for active project?", "Create new 'lotspec.xml' file?", MessageBoxButton.YesNo, MessageBoxImage.Warning) _
                = MessageBoxResult.Yes Then
                'create new file
                LotSpecXml.CreateNewFileIfDontExist(sLotspecXML)
                ' Existence is checked again after the create call, and the command stops quietly
                ' if the file still is not there, so nothing below reads a missing file.
                If Not File.Exists(sLotspecXML) Then
                    Return Result.Succeeded
                End If
            Else
                Return Result.Succeeded
            End If
        End If


        '##############################################################################################################

        'LAUNCH settings dialog

        Dim settings = New Views.Settings(doc)

        'get solvedprojects.xml
        Dim solvedProjectOptions As List(Of String) = SettingTools.GetSolvedProjectOptions(doc)
        ' A Nothing result means the project is not a solved project. In that case IsSolvedProject
        ' and SolvedProjectOptions are left as the Settings object set them.
        If solvedProjectOptions IsNot Nothing Then
            settings.IsSolvedProject = True
            settings.SolvedProjectOptions = New ObservableCollection(Of String)(solvedProjectOptions)
        End If

        '##############################################################################################################

        'get DispatchQueueFolder

        settings.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder")

        '##############################################################################################################
        'get project settings

        Dim proj = LotSpecXml.GetProjectSettings(sLotspecXML)

        ' proj is the baseline read before the dialog opens. After OK its values are compared with
        ' settings.ProjectSettings to decide whether lotspec.xml needs rewriting.
        settings.ProjectSettings = LotSpecXml.GetProjectSettings(sLotspecXML)

        settings.RefreshViewSettings()

        settings.Export3DViews = New ObservableCollection(Of ViewModel)(SettingTools.GetExport3DViews(doc))
        'purge undo data
        settings.PurgeAfterSolve = SettingTools.GetBoolProjectSetting(doc, MySchemas.PurgeAfterSolveSchema)


        '##############################################################################################################
        'get unchanging defaults for initial query of FilteredElementCollectors 

        Dim textTypeDefaultId As ElementId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        '##############################################################################################################
        'all text note types

        Dim tntFec As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(TextNoteType))
        ' Sorted by name so the list order in the dialog does not depend on the collector's order.
        Dim tnts As IEnumerable(Of TextNoteType) = tntFec.Cast(Of TextNoteType)().OrderBy(Function(tnt) tnt.Name)
        settings.TextNoteTypes = New ObservableCollection(Of TextNoteType)(tnts)
        '##############################################################################################################
        'get OptionLabelTextType

        Dim optLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        ' A stored id that is missing or invalid falls back to the document's default text note
        ' type, so a new project still opens with a selection.
        If optLabelTextTypeId Is Nothing OrElse optLabelTextTypeId = ElementId.InvalidElementId Then
            optLabelTextTypeId = textTypeDefaultId
        End If
        ' The match is by ElementId. If the stored type was deleted, nothing matches and
        ' OptionLabelTextType stays unset.
        Dim selectedTextNoteType = settings.TextNoteTypes.Where(Function(elem) elem.Id = optLabelTextTypeId)
        If selectedTextNoteType.Count > 0 Then
            settings.OptionLabelTextType = selectedTextNoteType(0)
        End If

        '##############################################################################################################
        'get OptionLabelLineStyle

        settings.LineStyles = New ObservableCollection(Of Element)(ProjectTools.GetLineStyles(doc))

        ' Line styles have no default fallback, unlike the text type. With no stored id, or one
        ' not in LineStyles, OptionLabelLineStyle stays unset.
        Dim optLabelLineStyleId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema)

        If optLabelLineStyleId IsNot Nothing Then
            For Each elem As Element In settings.LineStyles
                ' Ids are compared by IntegerValue, and the first line style with the stored value
                ' is selected.
                If elem.Id.IntegerValue = optLabelLineStyleId.IntegerValue Then
                    settings.OptionLabelLineStyle = elem
                    Exit For
                End If
            Next
        End If

        '##############################################################################################################
        'set available categories and set initial selected type

        Dim noneCategoryModel As New Models.CategoryModel(Nothing, True)
        ' The "none" entry is added first and selected at once, so it stays selected unless a
        ' stored subcategory matches below.
        settings.RefPlaneSubCats.Add(noneCategoryModel)
        settings.SelRefPlaneSubCat = settings.RefPlaneSubCats(0)

        ' Reference planes belong to the OST_CLines category, so its subcategories are the choices
        ' offered for them.
        Dim refPlaneCategory As Category = Category.GetCategory(doc, BuiltInCategory.OST_CLines)
        For Each refPlaneSubCategory As Category In refPlaneCategory.SubCategories
            Dim subCategoryModel As New Models.CategoryModel(refPlaneSubCategory, True)
            settings.RefPlaneSubCats.Add(subCategoryModel)
        Next

        'get RefPlaneSubCategory

        Dim iRefPlaneSubCatId = -1
        ' iRefPlaneSubCatId keeps the stored id, or -1 when none is stored, and is compared after
        ' the dialog to decide whether reference planes must be reassigned.
        Dim rpElemId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.ReferencePlaneSubCategorySchema)
        If rpElemId IsNot Nothing Then
            iRefPlaneSubCatId = rpElemId.IntegerValue
            Dim rpElem = doc.GetElement(rpElemId)
            For Each catModel As Models.CategoryModel In settings.RefPlaneSubCats
                If catModel IsNot Nothing Then
                    ' The stored subcategory is matched to a list entry by name, not by id. A
                    ' deleted subcategory matches none.
                    If rpElem IsNot Nothing AndAlso catModel.Name = rpElem.Name Then
                        settings.SelRefPlaneSubCat = catModel
                        Exit For
                    End If
                End If
            Next
        End If

        '##############################################################################################################

        'AutoDimTickMarkLineStyleSchema

        Dim tickLineStyle As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimTickMarkLineStyleSchema)

        ' Same lookup as the option label line style: a stored id not found among LineStyles
        ' leaves the tick mark style unset.
        If tickLineStyle IsNot Nothing Then
            For Each elem As Element In settings.LineStyles
                If elem.Id.IntegerValue = tickLineStyle.IntegerValue Then
                    settings.AutoDimTickMarkLineStyle = elem
                    Exit For
                End If
            Next
        End If

        '##############################################################################################################
        'IntAutoDimReferenceLineStyleSchema

        Dim intAutoDimReferenceLineStyle As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.IntAutoDimReferenceLineStyleSchema)

        ' A missing or unmatched stored id leaves this style unset; there is no default.
        If intAutoDimReferenceLineStyle IsNot Nothing Then
            For Each elem As Element In settings.LineStyles
                If elem.Id.IntegerValue = intAutoDimReferenceLineStyle.IntegerValue Then
                    settings.IntAutoDimReferenceLineStyle = elem
                    Exit For
                End If
            Next
        End If

        '##############################################################################################################
        'IntAutoDimPlacementLineStyleSchema

        Dim intAutoDimPlacementLineStyle As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.IntAutoDimPlacementLineStyleSchema)

        ' A missing or unmatched stored id leaves this style unset; there is no default.
        If intAutoDimPlacementLineStyle IsNot Nothing Then
            For Each elem As Element In settings.LineStyles
                If elem.Id.IntegerValue = intAutoDimPlacementLineStyle.IntegerValue Then
                    settings.IntAutoDimPlacementLineStyle = elem
                    Exit For
                End If
            Next
        End If

        '##############################################################################################################
        'all dimension types

        Dim dimTypeDefaultId As ElementId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)

        Dim dimTypeFec As FilteredElementCollector = New FilteredElementCollector(doc).OfClass(GetType(DimensionType))
        ' Only linear dimension styles that report at least one similar type are offered. VB's And
        ' evaluates both tests for every type. A linear type with no similar types is left out, so
        ' it can never be selected as a stored or default choice.
        Dim dimTypes As IEnumerable(Of DimensionType) = dimTypeFec.Cast(Of DimensionType)().Where(Function(dt) dt.StyleType = DimensionStyleType.Linear And dt.GetSimilarTypes.Count > 0).OrderBy(Function(dt) dt.Name)
        settings.DimensionTypes = New ObservableCollection(Of DimensionType)(dimTypes)

        'get autoDimInteriorType

        Dim autoDimInteriorType As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimInteriorTypeSchema)
        ' The fallback is the document's default linear dimension type. If that default was
        ' filtered out of DimensionTypes, the selection below finds nothing and
        ' AutoDimInteriorType stays unset.
        If autoDimInteriorType Is Nothing OrElse autoDimInteriorType = ElementId.InvalidElementId Then
            autoDimInteriorType = dimTypeDefaultId
        End If

        Dim selectedDimensionType = settings.DimensionTypes.Where(Function(elem) elem.Id = autoDimInteriorType)
        If selectedDimensionType.Count > 0 Then
            settings.AutoDimInteriorType = selectedDimensionType(0)
        End If

        '##############################################################################################################
        'AutoDimWallTypeSchema

        Dim autoDimWallType As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimWallTypeSchema)
        ' Same fallback as the interior type: the stored id, or else the default linear dimension
        ' type if it survived the filter.
        If autoDimWallType Is Nothing OrElse autoDimWallType = ElementId.InvalidElementId Then
            autoDimWallType = dimTypeDefaultId
        End If

        selectedDimensionType = settings.DimensionTypes.Where(Function(elem) elem.Id = autoDimWallType)
        If selectedDimensionType.Count > 0 Then
            settings.AutoDimWallType = selectedDimensionType(0)
        End If

        '##############################################################################################################
        'AutoDimOpeningTypeSchema

        Dim autoDimOpeningType As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimOpeningTypeSchema)
        ' Same fallback as the interior type: the stored id, or else the default linear dimension
        ' type if it survived the filter.
        If autoDimOpeningType Is Nothing OrElse autoDimOpeningType = ElementId.InvalidElementId Then
            autoDimOpeningType = dimTypeDefaultId
        End If

        selectedDimensionType = settings.DimensionTypes.Where(Function(elem) elem.Id = autoDimOpeningType)
        If selectedDimensionType.Count > 0 Then
            settings.AutoDimOpeningType = selectedDimensionType(0)
        End If

        '##############################################################################################################
        'GetAutoDimSpacing

        Dim projInfoFec As New FilteredElementCollector(doc)
        ' The project information element is taken as the first element this collector returns; it
        ' carries the spacing entity.
        projInfoFec.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim projInfoElem As ProjectInfo = projInfoFec(0)

        ' A valid entity means spacing was saved before. Otherwise the dialog starts from fixed
        ' defaults: 36.0 for every offset and 12.0 for every spacing, in whatever units the
        ' spacing model uses.
        If projInfoElem.GetEntity(MySchemas.AutoDimSpacingSchema).IsValid Then
            settings.AutoDimSpacing = SettingTools.GetProjectAutoDimSpacing(doc)
        Else
            'return some defaults if none are set before
            Dim ads = New AutoDimSpacing
            ads.FrontOffset = 36.0
            ads.BackOffset = 36.0
            ads.LeftOffset = 36.0
            ads.RightOffset = 36.0
            ads.FrontSpacing = 12.0
            ads.BackSpacing = 12.0
            ads.LeftSpacing = 12.0
            ads.RightSpacing = 12.0
            settings.AutoDimSpacing = ads
        End If
        '##############################################################################################################
        'GetAutoDimViewGroups

        settings.AutoDimViewGroups = New ObservableCollection(Of ViewGroup)(SettingTools.GetAutoDimViewGroups(sLotspecXML, doc).ToList)

        ' Selects the first view of the first group. With no groups or an empty first group the
        ' indexing throws, the exception is swallowed, and nothing is selected.
        Try
            settings.AutoDimViewGroups(0).Views(0).IsSelected = True
        Catch ex As Exception

        End Try

        '################################
        'set any new default assignments from current ParameterDefaults if there is something to assign
        For Each autoDimViewGroup In settings.AutoDimViewGroups
            ' Only checked views are adjusted. A view with no type takes the project-level choice
            ' made above, which may itself be Nothing. A view that has a type is switched to the
            ' object in settings.DimensionTypes with the same id, so it refers to the same
            ' instance the list holds; if no id matches, it keeps its own.
            For Each currView In autoDimViewGroup.Views
                If currView.IsChecked Then
                    If currView.AutoDimInteriorType Is Nothing Then
                        currView.AutoDimInteriorType = settings.AutoDimInteriorType
                    Else
                        For Each currElem In settings.DimensionTypes
                            If currElem.Id.IntegerValue = currView.AutoDimInteriorType.Id.IntegerValue Then
                                currView.AutoDimInteriorType = currElem
                                Exit For
                            End If
                        Next
                    End If

                    If currView.AutoDimOpeningType Is Nothing Then
                        currView.AutoDimOpeningType = settings.AutoDimOpeningType
                    Else
                        For Each currElem In settings.DimensionTypes
                            If currElem.Id.IntegerValue = currView.AutoDimOpeningType.Id.IntegerValue Then
                                currView.AutoDimOpeningType = currElem
                                Exit For
                            End If
                        Next
                    End If

                    If currView.AutoDimWallType Is Nothing Then
                        currView.AutoDimWallType = settings.AutoDimWallType
                    Else
                        For Each currElem In settings.DimensionTypes
                            If currElem.Id.IntegerValue = currView.AutoDimWallType.Id.IntegerValue Then
                                currView.AutoDimWallType = currElem
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Next

        '##############################################################################################################
        'ViewSheetSets

        Dim vssModels As List(Of ViewSheetSetModel) = New List(Of ViewSheetSetModel)

        ' The view sheet set carrying a valid LotViewSheetSetSchema entity becomes the selection.
        ' If several carry one, the last enumerated wins.
        Dim vssSchema As Schema = MySchemas.LotViewSheetSetSchema
        Dim vssFec As New FilteredElementCollector(doc)
        vssFec.OfClass(GetType(ViewSheetSet)).WhereElementIsNotElementType()
        For Each currVSS As ViewSheetSet In vssFec
            Dim model As New ViewSheetSetModel(currVSS)
            vssModels.Add(model)
            If currVSS.GetEntity(vssSchema).IsValid = True Then
                settings.SelViewSheetSet = model
            End If
        Next

        ' The "none" model is always in the list and is used as the selection when no set is
        ' marked.
        Dim noneVssm = New ViewSheetSetModel
        vssModels.Add(noneVssm)

        If settings.SelViewSheetSet Is Nothing Then
            settings.SelViewSheetSet = noneVssm
        End If

        ' The list is sorted by Name after the selection is chosen; the selected object is one of
        ' the sorted items, so the selection survives the sort.
        settings.ViewSheetSets = New ObservableCollection(Of ViewSheetSetModel)(vssModels.OrderBy(Function(vssmTmp) vssmTmp.Name))

        '##############################################################################################################
        'Project Files

        settings.ProjectFiles = New ObservableCollection(Of ProjectFile)(SettingTools.GetProjectFiles(sLotspecXML))

        '##############################################################################################################
        'Solve Routines

        settings.SolveRoutines = New ObservableCollection(Of RevitSolveRoutine)(SettingTools.GetSolveRoutines(sLotspecXML).OrderBy(Function(sr) sr.SortOrder))

        '##############################################################################################################
        'set the revit window as the owner of the settings dialog

        Dim helper As New WindowInteropHelper(settings)
        ' Making the Revit main window the owner keeps the dialog above Revit while it is shown.
        helper.Owner = app.MainWindowHandle

        'dispay dialog, if click accept button we will get a True
        If settings.ShowDialog() Then

            '##############################################################################################################
            'save DispatchQueueFolder
            SettingTools.SaveAppSetting("DispatchQueueFolder", settings.DispatchQueue)

            '##############################################################################################################
            'save project settings within transaction group because user may elect to rotate whole project

            ExtApp.thisApp.RollBackFailures = True

            ' A new SolveLog is placed in shared application state. Its RevitFailureMessages are
            ' read after the group closes to decide whether to show the failure log.
            ExtApp.thisApp.sl = New SolveLog(SolveRequest.None)

            ' Every save below, and the reference plane transaction, runs inside this group.
            ' Assimilate then merges them into one undo step named "Edit LotSpec Settings".
            Using tran_group As New TransactionGroup(doc, "Edit LotSpec Settings")
                tran_group.Start()

                ' Stored solved-project options are overwritten with Nothing only when the project
                ' is marked solved and the dialog has set its options to Nothing.
                If settings.IsSolvedProject And settings.SolvedProjectOptions Is Nothing Then
                    SettingTools.SaveSolvedProjectOptions(doc, Nothing)
                End If

                'save the view settings for all loaded view groups
                Call settings.SaveViewSettings(False)

                SettingTools.SaveExport3DViews(doc, settings.Export3DViews.ToList)

                'save purge undo data
                SettingTools.SaveBoolProjectSetting(doc, MySchemas.PurgeAfterSolveSchema, settings.PurgeAfterSolve)

                'save Preserve Worksets
                Dim iPreserveWorksets As Integer
                If settings.PreserveWorksets Then
                    iPreserveWorksets = 1
                Else
                    iPreserveWorksets = 2
                End If

                'save Option Label TextNote type
                If settings.OptionLabelTextType IsNot Nothing Then SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema, settings.OptionLabelTextType.Id)

                'are we changing the category for the ReferencePlaneSubCategory
                Dim iNewRefPlaneSubCatId = -1
                ' No choice, or the "none" entry, which has no Category, maps to -1, the same value
                ' used for "no stored subcategory". Going from none to none is therefore not a change.
                If settings.SelRefPlaneSubCat IsNot Nothing AndAlso settings.SelRefPlaneSubCat.Category IsNot Nothing Then
                    ' The new id is -1 for no selection or the "none" entry, so it can be compared
                    ' directly with iRefPlaneSubCatId.
                    iNewRefPlaneSubCatId = settings.SelRefPlaneSubCat.Category.Id.IntegerValue
                End If

                ' Planes are reassigned only on a change. For example, a stored 1234 against a
                ' "none" selection gives 1234 <> -1: the setting is saved as Nothing and each
                ' collected plane gets InvalidElementId. Because iRefPlaneSubCatId comes from the
                ' stored id even when that element was deleted, choosing "none" in that case also
                ' counts as a change.
                If (iRefPlaneSubCatId <> iNewRefPlaneSubCatId) Then
                    'save ReferencePlaneSubCategory setting
                    rpElemId = Nothing
                    If settings.SelRefPlaneSubCat IsNot Nothing AndAlso settings.SelRefPlaneSubCat.Category IsNot Nothing Then
                        rpElemId = settings.SelRefPlaneSubCat.Category.Id
                    End If
                    SettingTools.SaveElemIdProjectSetting(doc, MySchemas.ReferencePlaneSubCategorySchema, rpElemId)

                    'collect the reference planes used by the scope box option conditions
                    Dim refPlanesToUpdateCatAssignment As New List(Of ReferencePlane)
                    ' Planes come from all four plane slots of every condition of every scope box
                    ' option. They are deduplicated by integer id so each plane is set once.
                    For Each elem As ScopeBoxOpt In SolveTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
                        For Each cond As ScopeBoxOptCond In elem.Conditions
                            If cond.FromPlane1 IsNot Nothing Then
                                Dim exist = refPlanesToUpdateCatAssignment.Where(Function(rp) rp.Id.IntegerValue = cond.FromPlane1.Id.IntegerValue)
                                If exist.Count < 1 Then
                                    refPlanesToUpdateCatAssignment.Add(cond.FromPlane1)
                                End If
                            End If

                            If cond.FromPlane2 IsNot Nothing Then
                                Dim exist = refPlanesToUpdateCatAssignment.Where(Function(rp) rp.Id.IntegerValue = cond.FromPlane2.Id.IntegerValue)
                                If exist.Count < 1 Then
                                    refPlanesToUpdateCatAssignment.Add(cond.FromPlane2)
                                End If
                            End If

                            If cond.ToPlane1 IsNot Nothing Then
                                Dim exist = refPlanesToUpdateCatAssignment.Where(Function(rp) rp.Id.IntegerValue = cond.ToPlane1.Id.IntegerValue)
                                If exist.Count < 1 Then
                                    refPlanesToUpdateCatAssignment.Add(cond.ToPlane1)
                                End If
                            End If

                            If cond.ToPlane2 IsNot Nothing Then
                                Dim exist = refPlanesToUpdateCatAssignment.Where(Function(rp) rp.Id.IntegerValue = cond.ToPlane2.Id.IntegerValue)
                                If exist.Count < 1 Then
                                    refPlanesToUpdateCatAssignment.Add(cond.ToPlane2)
                                End If
                            End If
                        Next
                    Next

                    'now apply new change
                    Using trans As New Transaction(doc, "Update Scope Box Option Reference Planes")
                        trans.Start()

                        ' The parameter Set needs an ElementId, so the "none" choice, held as
                        ' Nothing, is written as InvalidElementId. The saved setting above already
                        ' received Nothing.
                        If rpElemId Is Nothing Then
                            rpElemId = ElementId.InvalidElementId
                        End If

                        For Each rp As ReferencePlane In refPlanesToUpdateCatAssignment
                            ' Each plane's reference plane subcategory parameter is set to the
                            ' chosen subcategory id.
                            rp.Parameter(BuiltInParameter.CLINE_SUBCATEGORY).Set(rpElemId)
                        Next

                        ' This commit happens inside the open group, so the plane changes are
                        ' undone together with the other setting saves.
                        trans.Commit()
                    End Using

                End If

                'save OptionLabelLineStyleId
                Dim optionLabelLineStyleId As ElementId = Nothing
                ' Unlike the text note type, which is saved only when one is selected, this value
                ' and the ones after it are saved even when nothing is selected, with Nothing
                ' passed through.
                If (settings.OptionLabelLineStyle IsNot Nothing) Then
                    optionLabelLineStyleId = settings.OptionLabelLineStyle.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema, optionLabelLineStyleId)

                'save IntAutoDimReferenceLineStyleId
                Dim intAutoDimReferenceLineStyleId As ElementId = Nothing
                If (settings.IntAutoDimReferenceLineStyle IsNot Nothing) Then
                    intAutoDimReferenceLineStyleId = settings.IntAutoDimReferenceLineStyle.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.IntAutoDimReferenceLineStyleSchema, intAutoDimReferenceLineStyleId)

                'save IntAutoDimPlacementLineStyleId
                Dim intAutoDimPlacementLineStyleId As ElementId = Nothing
                If (settings.IntAutoDimPlacementLineStyle IsNot Nothing) Then
                    intAutoDimPlacementLineStyleId = settings.IntAutoDimPlacementLineStyle.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.IntAutoDimPlacementLineStyleSchema, intAutoDimPlacementLineStyleId)

                'save autoDimTickMarkLineStyleId
                Dim autoDimTickMarkLineStyleId As ElementId = Nothing
                If (settings.AutoDimTickMarkLineStyle IsNot Nothing) Then
                    autoDimTickMarkLineStyleId = settings.AutoDimTickMarkLineStyle.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.AutoDimTickMarkLineStyleSchema, autoDimTickMarkLineStyleId)

                'save AutoDimInteriorType
                autoDimInteriorType = Nothing
                ' The variable that held the stored-or-default id is reused, so only the dialog
                ' selection is saved. A fallback default that was shown and left unchanged is
                ' therefore stored explicitly from now on.
                If (settings.AutoDimInteriorType IsNot Nothing) Then
                    autoDimInteriorType = settings.AutoDimInteriorType.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.AutoDimInteriorTypeSchema, autoDimInteriorType)

                'save autoDimWallType
                autoDimWallType = Nothing
                If (settings.AutoDimWallType IsNot Nothing) Then
                    autoDimWallType = settings.AutoDimWallType.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.AutoDimWallTypeSchema, autoDimWallType)

                'save autoDimOpeningType
                autoDimOpeningType = Nothing
                If (settings.AutoDimOpeningType IsNot Nothing) Then
                    autoDimOpeningType = settings.AutoDimOpeningType.Id
                End If
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.AutoDimOpeningTypeSchema, autoDimOpeningType)

                'save autoDimSpacing
                SettingTools.SaveProjectAutoDimSpacing(doc, settings.AutoDimSpacing)

                'save autoDimViewGroups
                SettingTools.SaveViewAutoDimSettings(doc, settings.AutoDimViewGroups.ToList)

                'save ActiveViewSheetSet
                SettingTools.SaveLotViewSheetSet(doc, settings.SelViewSheetSet)

                ' Assimilate commits the inner transactions as one undo entry instead of one entry
                ' each.
                tran_group.Assimilate()
            End Using

            ' The flag is reset once the group is closed, so it is True only while these saves
            ' run.
            ExtApp.thisApp.RollBackFailures = False

            '##############################################################################################################
            'handle FailureMessageLog

            If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                ' Duplicates are removed before the log window is built from
                ' sl.RevitFailureMessages.
                ProjectTools.RemoveDuplicateFailureMessages()
                Dim failureMessageLog As New FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                failureMessageLog.ShowDialog()
            End If

            ' The shared SolveLog is cleared so later commands do not add to this command's log.
            ExtApp.thisApp.sl = Nothing

            '##############################################################################################################
            'save lotspec.xml
            'save project settings but only rewrite lotspec.xml if neccessary
            If proj.IsRotatedPlan <> settings.ProjectSettings.IsRotatedPlan Or
                proj.CenterLabelMaxObjectExtents <> settings.ProjectSettings.CenterLabelMaxObjectExtents Or
                proj.GroupLabelsMaxObjectDistance <> settings.ProjectSettings.GroupLabelsMaxObjectDistance Or
                proj.IgnoreWarningsWithoutResolutions <> settings.ProjectSettings.IgnoreWarningsWithoutResolutions Or
                proj.XrayDatabase.ToLower() <> settings.ProjectSettings.XrayDatabase.ToLower() Then

                ' The file is rewritten only when one of the five compared values differs.
                ' XrayDatabase is compared without regard to letter case, so changing only its
                ' case does not trigger a rewrite. Changes to other ProjectSettings values do not
                ' trigger a rewrite on their own.
                LotSpecXml.SaveProjectSettings(sLotspecXML, settings.ProjectSettings)
            End If

        End If

        ' This runs after both accept and cancel, because it sits outside the ShowDialog branch.
        ExtApp.thisApp.dpEditOptions.RefreshAll()

        Return Result.Succeeded

    End Function

End Class
End Namespace
