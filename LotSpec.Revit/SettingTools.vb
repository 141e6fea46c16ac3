Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

''' <summary>
''' LotSpec's settings. Project settings are extensible-storage entities (MySchemas) on the
''' project information, on views and on view sheet sets; each Save* runs its own transaction, so
''' callers may group them but must not have a transaction open. App settings are kept per user in
''' %APPDATA%\LotSpec\settings.xml. Project file records and solve routines live in lotspec.xml
''' beside the option groups (&lt;ProjectFiles&gt;, &lt;SolveRoutines&gt;).
''' </summary>
Public Module SettingTools

#Region "App settings"

    ''' <summary>
    ''' The value saved under key in LotSpecDefaults.AppSettingsFile, "" when there is none.
    ''' </summary>
    Public Function GetAppSetting(key As String) As String
        Return LotSpecDefaults.GetAppSetting(key)
    End Function

    Public Sub SaveAppSetting(key As String, value As String)
        LotSpecDefaults.SaveAppSetting(key, value)
    End Sub

#End Region

#Region "Project settings"

    ''' <summary>
    ''' Stores an entity of schema on elem in its own transaction, or removes it when ent is Nothing.
    ''' </summary>
    Private Sub SaveEntity(doc As Document, elem As Element, schema As Schema, ent As Entity, name As String)
        Using t As New Transaction(doc, name)
            t.Start()
            SetOrDelete(elem, schema, ent)
            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Stores ent on elem, or removes elem's entity of schema (if it has one) when ent is Nothing.
    ''' </summary>
    Private Sub SetOrDelete(elem As Element, schema As Schema, ent As Entity)
        If ent IsNot Nothing Then
            elem.SetEntity(ent)
        ElseIf elem.GetEntity(schema).IsValid Then
            elem.DeleteEntity(schema)
        End If
    End Sub

    Private Function ValueEntity(Of T)(schema As Schema, value As T) As Entity
        Dim ent As New Entity(schema)
        ent.Set(Of T)("Value", value)
        Return ent
    End Function

    ''' <summary>
    ''' The text "Value" of schema (LotSpecProjectFolderSchema), "" when unset.
    ''' </summary>
    Public Function GetGeneralProjectSetting(doc As Document, schema As Schema) As String
        Dim ent = doc.ProjectInformation.GetEntity(schema)
        Return If(ent.IsValid, If(ent.Get(Of String)("Value"), ""), "")
    End Function

    ''' <summary>
    ''' An empty value removes the setting.
    ''' </summary>
    Public Sub SaveGeneralProjectSetting(doc As Document, schema As Schema, value As String)
        SaveEntity(doc, doc.ProjectInformation, schema, If(String.IsNullOrEmpty(value), Nothing, ValueEntity(schema, value)), "Save LotSpec Setting")
    End Sub

    ''' <summary>
    ''' The element id "Value" of schema, Nothing when unset or invalid.
    ''' </summary>
    Public Function GetElemIdProjectSetting(doc As Document, schema As Schema) As ElementId
        Dim ent = doc.ProjectInformation.GetEntity(schema)
        If Not ent.IsValid Then Return Nothing
        Dim id = ent.Get(Of ElementId)("Value")
        If id Is Nothing OrElse id = ElementId.InvalidElementId Then Return Nothing
        Return id
    End Function

    ''' <summary>
    ''' Nothing (or InvalidElementId) removes the setting.
    ''' </summary>
    Public Sub SaveElemIdProjectSetting(doc As Document, schema As Schema, value As ElementId)
        Dim unset = value Is Nothing OrElse value = ElementId.InvalidElementId
        SaveEntity(doc, doc.ProjectInformation, schema, If(unset, Nothing, ValueEntity(schema, value)), "Save LotSpec Setting")
    End Sub

    ''' <summary>
    ''' The Boolean "Value" of schema (PurgeAfterSolveSchema), False when unset.
    ''' </summary>
    Public Function GetBoolProjectSetting(doc As Document, schema As Schema) As Boolean
        Dim ent = doc.ProjectInformation.GetEntity(schema)
        Return ent.IsValid AndAlso ent.Get(Of Boolean)("Value")
    End Function

    Public Sub SaveBoolProjectSetting(doc As Document, schema As Schema, value As Boolean)
        SaveEntity(doc, doc.ProjectInformation, schema, ValueEntity(schema, value), "Save LotSpec Setting")
    End Sub

#End Region

#Region "Solved project"

    ''' <summary>
    ''' The option codes this model was solved with, Nothing for a model that is not a solved copy.
    ''' </summary>
    Public Function GetSolvedProjectOptions(doc As Document) As List(Of String)
        Dim ent = doc.ProjectInformation.GetEntity(MySchemas.SolvedProjectOptionsSchema)
        If Not ent.IsValid Then Return Nothing
        Return ent.Get(Of IList(Of String))("Options").ToList
    End Function

    ''' <summary>
    ''' Marks the model as solved with os: their codes and their groups' codes, so rules naming a
    ''' group still hold (SolvedRuleHolds). Nothing removes the mark.
    ''' </summary>
    Public Sub SaveSolvedProjectOptions(doc As Document, os As List(Of OptSel))
        Dim ent As Entity = Nothing
        If os IsNot Nothing Then
            Dim codes = os.Select(Function(o) o.Code).Concat(os.Where(Function(o) o.OptGroup IsNot Nothing).Select(Function(o) o.OptGroup.Code))
            ent = New Entity(MySchemas.SolvedProjectOptionsSchema)
            ent.Set(Of IList(Of String))("Options", codes.Distinct(StringComparer.OrdinalIgnoreCase).ToList)
        End If
        SaveEntity(doc, doc.ProjectInformation, MySchemas.SolvedProjectOptionsSchema, ent, "Save Solved Project Options")
    End Sub

    ''' <summary>
    ''' True when rule holds for the options doc was solved with; False for a model not solved.
    ''' </summary>
    Friend Function SolvedRuleHolds(doc As Document, rule As String) As Boolean
        Dim codes = GetSolvedProjectOptions(doc)
        Return codes IsNot Nothing AndAlso OptionRule.SolveRule(codes.Select(Function(c) New OptSel(c, "")).ToList, rule)
    End Function

#End Region

#Region "Availability"

    ''' <summary>
    ''' {True, ""} when LotSpec can work on doc, else {False, the reason to show}.
    ''' </summary>
    Public Function IsLotSpecAvailable(doc As Document) As Object()
        If doc.OwnerFamily IsNot Nothing Then Return New Object() {False, "LotSpec works on projects, not on families."}
        If doc.IsModelInCloud Then
            If String.IsNullOrEmpty(GetAppSetting("WorkspaceLocation")) OrElse String.IsNullOrEmpty(GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema)) Then
                Return New Object() {False, "Set the workspace location and project folder in 'Cloud Model Settings' first."}
            End If
        ElseIf String.IsNullOrEmpty(doc.PathName) Then
            Return New Object() {False, "Save the project first; LotSpec keeps its files in the project's folder."}
        End If
        Return New Object() {True, ""}
    End Function

    ''' <summary>
    ''' {True, ""} when doc can be solved with lspecFile, else {False, the reason to show}.
    ''' </summary>
    Public Function IsSolveAvailable(doc As Document, lspecFile As String) As Object()
        Dim available = IsLotSpecAvailable(doc)
        If available(0) = False Then Return available
        If Not File.Exists(lspecFile) Then Return New Object() {False, "No 'lotspec.xml' found for this project. Create one in LotSpec Settings first."}
        Dim solved = GetSolvedProjectOptions(doc)
        If solved IsNot Nothing Then Return New Object() {False, "This project is already solved (" & String.Join(", ", solved) & "). Solve the master project instead."}
        If LotSpecXml.GetOptSels(lspecFile, False).Count = 0 Then Return New Object() {False, "'lotspec.xml' defines no options to solve for."}
        Return New Object() {True, ""}
    End Function

    ''' <summary>
    ''' True when the X-RAY API can be loaded.
    ''' </summary>
    Public Function IsXrayInstalled() As Boolean
        Try
            Return Not String.IsNullOrEmpty(XrayAssemblyName())
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kept apart so that a missing X-RAY assembly fails here, inside IsXrayInstalled's Try.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function XrayAssemblyName() As String
        Return GetType(CGVisions.Revit.XRAY.API.Utils).Assembly.GetName().Name
    End Function

#End Region

#Region "Views"

    ''' <summary>
    ''' Every 3D view (no templates) with its FBX and IFC export marks.
    ''' </summary>
    Public Function GetExport3DViews(doc As Document) As List(Of ViewModel)
        Dim fbx = MySchemas.ExportFBXViewSchema, ifc = MySchemas.ExportIFCViewSchema
        Return New FilteredElementCollector(doc).OfClass(GetType(View3D)).Cast(Of View3D).Where(Function(v) Not v.IsTemplate).
            OrderBy(Function(v) v.Name).
            Select(Function(v) New ViewModel(v) With {.ExportFBX = v.GetEntity(fbx).IsValid, .ExportIFC = v.GetEntity(ifc).IsValid}).ToList
    End Function

    Public Sub SaveExport3DViews(doc As Document, views As List(Of ViewModel))
        Dim fbx = MySchemas.ExportFBXViewSchema, ifc = MySchemas.ExportIFCViewSchema
        Using t As New Transaction(doc, "Save Export Views")
            t.Start()
            For Each vm In views
                Mark(vm.View, fbx, vm.ExportFBX)
                Mark(vm.View, ifc, vm.ExportIFC)
            Next
            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' The 3D views marked for IFC export; all 3D views when includeUnmarked.
    ''' </summary>
    Public Function GetExportIFCViews(doc As Document, includeUnmarked As Boolean) As List(Of ViewModel)
        Return GetExport3DViews(doc).Where(Function(vm) includeUnmarked OrElse vm.ExportIFC).ToList
    End Function

    ''' <summary>
    ''' Sets or removes a fieldless marker entity.
    ''' </summary>
    Friend Sub Mark(elem As Element, schema As Schema, marked As Boolean)
        If marked <> elem.GetEntity(schema).IsValid Then SetOrDelete(elem, schema, If(marked, New Entity(schema), Nothing))
    End Sub

    ''' <summary>
    ''' Marks v as the LotSpec view sheet set and unmarks every other set; the "none" model
    ''' unmarks all.
    ''' </summary>
    Public Sub SaveLotViewSheetSet(doc As Document, v As ViewSheetSetModel)
        Dim schema = MySchemas.LotViewSheetSetSchema
        Using t As New Transaction(doc, "Save LotSpec View Sheet Set")
            t.Start()
            For Each vss As Element In New FilteredElementCollector(doc).OfClass(GetType(ViewSheetSet))
                Mark(vss, schema, v IsNot Nothing AndAlso v.ViewSheetSet IsNot Nothing AndAlso vss.Id = v.ViewSheetSet.Id)
            Next
            t.Commit()
        End Using
    End Sub

#End Region

#Region "Auto dimensions"

    ''' <summary>
    ''' The project's dimension string spacing (inches); 36 in offset and 12 in spacing per side
    ''' when unset.
    ''' </summary>
    Public Function GetProjectAutoDimSpacing(doc As Document) As AutoDimSpacing
        Dim ads = ReadAutoDimSpacing(doc.ProjectInformation)
        If ads IsNot Nothing Then Return ads
        Return New AutoDimSpacing With {.FrontOffset = 36, .BackOffset = 36, .LeftOffset = 36, .RightOffset = 36,
                                        .FrontSpacing = 12, .BackSpacing = 12, .LeftSpacing = 12, .RightSpacing = 12}
    End Function

    Public Sub SaveProjectAutoDimSpacing(doc As Document, ads As AutoDimSpacing)
        SaveEntity(doc, doc.ProjectInformation, MySchemas.AutoDimSpacingSchema, SpacingEntity(ads), "Save Auto Dimension Spacing")
    End Sub

    ''' <summary>
    ''' The spacing stored on elem (project information or a view), Nothing when it has none.
    ''' </summary>
    Friend Function ReadAutoDimSpacing(elem As Element) As AutoDimSpacing
        Dim ent = elem.GetEntity(MySchemas.AutoDimSpacingSchema)
        If Not ent.IsValid Then Return Nothing
        Dim inches = DisplayUnitType.DUT_DECIMAL_INCHES
        Return New AutoDimSpacing With {
            .FrontOffset = ent.Get(Of Double)("FrontOffset", inches), .BackOffset = ent.Get(Of Double)("BackOffset", inches),
            .LeftOffset = ent.Get(Of Double)("LeftOffset", inches), .RightOffset = ent.Get(Of Double)("RightOffset", inches),
            .FrontSpacing = ent.Get(Of Double)("FrontSpacing", inches), .BackSpacing = ent.Get(Of Double)("BackSpacing", inches),
            .LeftSpacing = ent.Get(Of Double)("LeftSpacing", inches), .RightSpacing = ent.Get(Of Double)("RightSpacing", inches)}
    End Function

    ''' <summary>
    ''' The entity for ads (inches, stored as feet); Nothing for Nothing.
    ''' </summary>
    Private Function SpacingEntity(ads As AutoDimSpacing) As Entity
        If ads Is Nothing Then Return Nothing
        Dim ent As New Entity(MySchemas.AutoDimSpacingSchema)
        Dim inches = DisplayUnitType.DUT_DECIMAL_INCHES
        ent.Set(Of Double)("FrontOffset", ads.FrontOffset, inches)
        ent.Set(Of Double)("BackOffset", ads.BackOffset, inches)
        ent.Set(Of Double)("LeftOffset", ads.LeftOffset, inches)
        ent.Set(Of Double)("RightOffset", ads.RightOffset, inches)
        ent.Set(Of Double)("FrontSpacing", ads.FrontSpacing, inches)
        ent.Set(Of Double)("BackSpacing", ads.BackSpacing, inches)
        ent.Set(Of Double)("LeftSpacing", ads.LeftSpacing, inches)
        ent.Set(Of Double)("RightSpacing", ads.RightSpacing, inches)
        Return ent
    End Function

    ''' <summary>
    ''' The plan views (no templates) grouped by view type, each with its own auto-dimension
    ''' settings read (ViewModel.GetAutoDimSettings); IsChecked marks views that have any.
    ''' </summary>
    Public Function GetAutoDimViewGroups(lspecFile As String, doc As Document) As List(Of ViewGroup)
        Dim groups As New List(Of ViewGroup)
        Dim plans = New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).Cast(Of ViewPlan).Where(Function(v) Not v.IsTemplate)
        For Each g In plans.GroupBy(Function(v) v.ViewType.ToString).OrderBy(Function(gr) gr.Key)
            Dim vg As New ViewGroup With {.Name = g.Key}
            For Each v In g.OrderBy(Function(vp) vp.Name)
                Dim vm As New ViewModel(v)
                vm.GetAutoDimSettings(doc)
                vm.IsChecked = vm.AutoDimInteriorType IsNot Nothing OrElse vm.AutoDimOpeningType IsNot Nothing OrElse
                               vm.AutoDimWallType IsNot Nothing OrElse vm.AutoDimSpacing IsNot Nothing
                vg.Views.Add(vm)
            Next
            groups.Add(vg)
        Next
        Return groups
    End Function

    ''' <summary>
    ''' Stores each checked view's dimension types and spacing on the view; unchecked views lose
    ''' theirs and follow the project settings again.
    ''' </summary>
    Public Sub SaveViewAutoDimSettings(doc As Document, groups As List(Of ViewGroup))
        Using t As New Transaction(doc, "Save View Auto Dimension Settings")
            t.Start()
            For Each vm In groups.SelectMany(Function(g) g.Views)
                Dim c = vm.IsChecked
                SetTypeId(vm.View, MySchemas.AutoDimInteriorTypeSchema, If(c, vm.AutoDimInteriorType, Nothing))
                SetTypeId(vm.View, MySchemas.AutoDimOpeningTypeSchema, If(c, vm.AutoDimOpeningType, Nothing))
                SetTypeId(vm.View, MySchemas.AutoDimWallTypeSchema, If(c, vm.AutoDimWallType, Nothing))
                SetOrDelete(vm.View, MySchemas.AutoDimSpacingSchema, SpacingEntity(If(c, vm.AutoDimSpacing, Nothing)))
            Next
            t.Commit()
        End Using
    End Sub

    Private Sub SetTypeId(v As View, schema As Schema, dimType As DimensionType)
        SetOrDelete(v, schema, If(dimType Is Nothing, Nothing, ValueEntity(schema, dimType.Id)))
    End Sub

#End Region

#Region "Master set"

    ''' <summary>
    ''' The saved view mappings (template, which callers pass, is not needed).
    ''' </summary>
    Public Function GetMasterSetViewMapping(doc As Document, template As Object) As List(Of MasterSetViewMap)
        Dim maps As New List(Of MasterSetViewMap)
        Dim ent = doc.ProjectInformation.GetEntity(MySchemas.MasterSetViewMappingSchema)
        If Not ent.IsValid Then Return maps
        For Each m In ent.Get(Of IList(Of Entity))("ViewMaps")
            Dim map As New MasterSetViewMap With {.SourceValueType = m.Get(Of Integer)("SourceValueType"), .SourceViewType = m.Get(Of Integer)("SourceViewType"),
                                                  .SourceValue = If(m.Get(Of String)("SourceValue"), ""), .TargetParameterId = m.Get(Of Integer)("TargetParameterId")}
            maps.Add(map)
        Next
        Return maps
    End Function

    ''' <summary>
    ''' Replaces the saved view mappings; an empty list removes them.
    ''' </summary>
    Public Sub SaveMasterSetViewMapping(doc As Document, maps As List(Of MasterSetViewMap))
        Dim ent As Entity = Nothing
        If maps IsNot Nothing AndAlso maps.Count > 0 Then
            Dim mapEnts As New List(Of Entity)
            For Each map In maps
                Dim m As New Entity(MySchemas.MasterSetViewMapSchema)
                m.Set(Of Integer)("SourceValueType", map.SourceValueType)
                m.Set(Of Integer)("SourceViewType", map.SourceViewType)
                m.Set(Of String)("SourceValue", If(map.SourceValue, ""))
                m.Set(Of Integer)("TargetParameterId", map.TargetParameterId)
                mapEnts.Add(m)
            Next
            ent = New Entity(MySchemas.MasterSetViewMappingSchema)
            ent.Set(Of IList(Of Entity))("ViewMaps", mapEnts)
        End If
        SaveEntity(doc, doc.ProjectInformation, MySchemas.MasterSetViewMappingSchema, ent, "Save Master Set View Mapping")
    End Sub

#End Region

#Region "lotspec.xml"

    ''' <summary>
    ''' The project file records: &lt;ProjectFiles&gt;&lt;ProjectFile Id FilePath FileName
    ''' SolvedFileName Rule /&gt;&lt;/ProjectFiles&gt;.
    ''' </summary>
    Public Function GetProjectFiles(lspecFile As String) As List(Of ProjectFile)
        Return LotSpecXml.GetXdoc(lspecFile).Root.Elements("ProjectFiles").Elements("ProjectFile").
            Select(Function(e) New ProjectFile(Attr(e, "FilePath"), Attr(e, "FileName"), Attr(e, "SolvedFileName"), Attr(e, "Rule"), Attr(e, "Id"))).ToList
    End Function

    Public Sub AddProjectFile(lspecFile As String, pf As ProjectFile)
        Dim x = LotSpecXml.GetXdoc(lspecFile)
        Dim files = x.Root.Element("ProjectFiles")
        If files Is Nothing Then
            files = New XElement("ProjectFiles")
            x.Root.Add(files)
        End If
        files.Add(New XElement("ProjectFile", New XAttribute("Id", If(pf.Id, "")), New XAttribute("FilePath", If(pf.FilePath, "")),
                               New XAttribute("FileName", If(pf.FileName, "")), New XAttribute("SolvedFileName", If(pf.SolvedFileName, "")),
                               New XAttribute("Rule", If(pf.Rule, ""))))
        x.Save(lspecFile)
    End Sub

    ''' <summary>
    ''' The solve routines: &lt;SolveRoutines&gt;&lt;SolveRoutine Phase="PreSolve" SortOrder="1"
    ''' Type="DynamoScript" Path="scripts\a.dyn" IsRelativePath="true" Rule="" /&gt;. Entries with
    ''' an unknown phase or type are skipped.
    ''' </summary>
    Public Function GetSolveRoutines(lspecFile As String) As List(Of RevitSolveRoutine)
        Dim routines As New List(Of RevitSolveRoutine)
        For Each e In LotSpecXml.GetXdoc(lspecFile).Root.Elements("SolveRoutines").Elements("SolveRoutine")
            Dim phase As RevitSolveRoutine.SolveRoutinePhase, type As RevitSolveRoutine.SolveRoutineType
            If Not [Enum].TryParse(Attr(e, "Phase"), True, phase) OrElse Not [Enum].TryParse(Attr(e, "Type"), True, type) Then Continue For
            routines.Add(New RevitSolveRoutine With {.Phase = phase, .RoutineType = type, .SortOrder = If(CType(e.Attribute("SortOrder"), Integer?), 0),
                                                     .RoutinePath = Attr(e, "Path"), .IsRelativePath = If(CType(e.Attribute("IsRelativePath"), Boolean?), False),
                                                     .Rule = Attr(e, "Rule")})
        Next
        Return routines
    End Function

    Private Function Attr(e As XElement, name As String) As String
        Return If(CStr(e.Attribute(name)), "")
    End Function

#End Region

End Module
