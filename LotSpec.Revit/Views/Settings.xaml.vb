Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
    ''' <summary>
    ''' The LotSpec settings dialog. EditSettings fills and saves every value except the view
    ''' settings, which RefreshViewSettings and SaveViewSettings read and write here: the primary
    ''' solve view, the DWG export setup and, per view or sheet, the solve and export marks and the
    ''' export option sets.
    ''' </summary>
    Partial Public Class Settings
        ''' <summary>The view settings of one view or sheet.</summary>
        Public Class ViewSetting
            Public Property View As View
            Public Property IsSolveView As Boolean
            Public Property IsExportView As Boolean
            ''' <summary>
            ''' The view's option set codes as one comma-separated text, "" when it has none;
            ''' RefreshViewSettings builds it and SaveViewSettings splits it again.
            ''' </summary>
            Public Property OptionSets As String = ""

            ''' <summary>
            ''' Used for display and for sorting the list, giving for example "Sheet: A101 - Plans"
            ''' or "FloorPlan: Level 1".
            ''' </summary>
            Public ReadOnly Property Title As String
                Get
                    Return If(TypeOf View Is ViewSheet, "Sheet: " & CType(View, ViewSheet).SheetNumber & " - " & View.Name, View.ViewType.ToString & ": " & View.Name)
                End Get
            End Property
        End Class

        Private ReadOnly doc As Document

        Public Property IsSolvedProject As Boolean
        Public Property SolvedProjectOptions As ObservableCollection(Of String)
        Public Property DispatchQueue As String = ""
        Public Property ProjectSettings As ProjectSettings
        Public Property Export3DViews As ObservableCollection(Of ViewModel)
        Public Property PurgeAfterSolve As Boolean
        ''' <summary>Not shown: EditSettings does not save it yet.</summary>
        Public Property PreserveWorksets As Boolean
        Public Property TextNoteTypes As ObservableCollection(Of TextNoteType)
        Public Property OptionLabelTextType As TextNoteType
        Public Property LineStyles As ObservableCollection(Of Element)
        Public Property OptionLabelLineStyle As Element
        Public Property RefPlaneSubCats As New ObservableCollection(Of CategoryModel)
        Public Property SelRefPlaneSubCat As CategoryModel
        Public Property AutoDimTickMarkLineStyle As Element
        Public Property IntAutoDimReferenceLineStyle As Element
        Public Property IntAutoDimPlacementLineStyle As Element
        Public Property DimensionTypes As ObservableCollection(Of DimensionType)
        Public Property AutoDimInteriorType As DimensionType
        Public Property AutoDimWallType As DimensionType
        Public Property AutoDimOpeningType As DimensionType
        Public Property AutoDimSpacing As AutoDimSpacing
        Public Property AutoDimViewGroups As ObservableCollection(Of ViewGroup)
        Public Property SelViewSheetSet As ViewSheetSetModel
        Public Property ViewSheetSets As ObservableCollection(Of ViewSheetSetModel)
        Public Property ProjectFiles As ObservableCollection(Of ProjectFile)
        Public Property SolveRoutines As ObservableCollection(Of RevitSolveRoutine)

        ' View settings (RefreshViewSettings)
        Public Property ViewSettings As ObservableCollection(Of ViewSetting)
        Public Property PlanViews As List(Of ViewModel)
        Public Property SelPrimarySolveView As ViewModel
        Public Property DWGExportSetups As List(Of ElementModel)
        Public Property SelDWGExportSetup As ElementModel

        ''' <summary>
        ''' Nothing is loaded here: RefreshViewSettings and the other properties must be filled
        ''' before the window loads, because Window_Loaded binds whatever is set at that point.
        ''' </summary>
        Public Sub New(doc As Document)
            InitializeComponent()
            Me.doc = doc
        End Sub

        ''' <summary>Loads the view settings from the document.</summary>
        Public Sub RefreshViewSettings()
            ' The three schemas mark a solve view, an export view and a view's export option sets.
            Dim solve = MySchemas.SolveViewSchema, export = MySchemas.ExportViewSchema, sets = MySchemas.ExportViewOptionSetsSchema
            ' Templates and browser views are left out; the same list feeds the view settings and
            ' the plan views below.
            Dim views = New FilteredElementCollector(doc).OfClass(GetType(View)).Cast(Of View).
                Where(Function(v) Not v.IsTemplate AndAlso v.ViewType <> ViewType.ProjectBrowser AndAlso v.ViewType <> ViewType.SystemBrowser).ToList
            ' A mark is the presence of a valid entity of its schema on the view; stored option
            ' sets are joined with ", ", so ["A1","B2"] shows as "A1, B2".
            ViewSettings = New ObservableCollection(Of ViewSetting)(views.Select(Function(v) New ViewSetting With {
                .View = v, .IsSolveView = v.GetEntity(solve).IsValid, .IsExportView = v.GetEntity(export).IsValid,
                .OptionSets = If(v.GetEntity(sets).IsValid, String.Join(", ", v.GetEntity(sets).Get(Of IList(Of String))("OptionSets")), "")}).
                OrderBy(Function(vs) vs.Title))

            Dim primaryId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema)
            ' The empty ViewModel first in the list stands for no primary solve view.
            PlanViews = New List(Of ViewModel) From {New ViewModel()}
            PlanViews.AddRange(views.OfType(Of ViewPlan).OrderBy(Function(v) v.Name).Select(Function(v) New ViewModel(v)))
            ' Matches by integer id; with nothing stored, or a stored view no longer in the list,
            ' the empty entry is chosen.
            SelPrimarySolveView = If(PlanViews.FirstOrDefault(Function(vm) primaryId IsNot Nothing AndAlso vm.ViewId = primaryId.IntegerValue), PlanViews(0))

            Dim dwgId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema)
            ' As with the plan views, the empty ElementModel first means no DWG export setup; the
            ' match checks Element for Nothing before reading its Id.
            DWGExportSetups = New List(Of ElementModel) From {New ElementModel()}
            DWGExportSetups.AddRange(New FilteredElementCollector(doc).OfClass(GetType(ExportDWGSettings)).Cast(Of Element).OrderBy(Function(e) e.Name).Select(Function(e) New ElementModel(e)))
            SelDWGExportSetup = If(DWGExportSetups.FirstOrDefault(Function(em) dwgId IsNot Nothing AndAlso em.Element IsNot Nothing AndAlso em.Element.Id = dwgId), DWGExportSetups(0))
        End Sub

        ''' <summary>
        ''' Writes the view settings (own transactions, so callers may group them); reload: read
        ''' them back afterwards. Nothing is written before RefreshViewSettings has run.
        ''' </summary>
        Public Sub SaveViewSettings(reload As Boolean)
            ' Without a prior RefreshViewSettings there is no list, and nothing is written, not
            ' even the two project settings.
            If ViewSettings Is Nothing Then Return
            Dim solve = MySchemas.SolveViewSchema, export = MySchemas.ExportViewSchema, sets = MySchemas.ExportViewOptionSetsSchema
            ' One transaction covers the marks and option sets of every listed view.
            Using t As New Transaction(doc, "Save View Settings")
                t.Start()
                For Each vs In ViewSettings
                    SettingTools.Mark(vs.View, solve, vs.IsSolveView)
                    SettingTools.Mark(vs.View, export, vs.IsExportView)
                    ' Empty or Nothing text gives no codes, and "A1, ,B2 " becomes ["A1","B2"].
                    Dim codes As IList(Of String) = If(vs.OptionSets, "").Split(","c).Select(Function(c) c.Trim).Where(Function(c) c <> "").ToList
                    Dim ent = vs.View.GetEntity(sets)
                    If codes.Count > 0 Then
                        ' Writes only when the stored list is missing or differs; SequenceEqual
                        ' compares in order and with case, so "B2, A1" against a stored
                        ' ["A1","B2"] is rewritten.
                        If Not ent.IsValid OrElse Not ent.Get(Of IList(Of String))("OptionSets").SequenceEqual(codes) Then
                            ent = New Entity(sets)
                            ent.Set(Of IList(Of String))("OptionSets", codes)
                            vs.View.SetEntity(ent)
                        End If
                    ElseIf ent.IsValid Then
                        ' Clearing the text removes the entity, so the view keeps no option sets.
                        vs.View.DeleteEntity(sets)
                    End If
                Next
                t.Commit()
            End Using
            ' The two project settings are saved after the commit, outside that transaction; the
            ' empty first entries yield a Nothing id.
            SettingTools.SaveElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema, SelPrimarySolveView?.View?.Id)
            SettingTools.SaveElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema, SelDWGExportSetup?.Element?.Id)
            ' Reloading replaces ViewSettings and both lists with fresh objects read from the
            ' document.
            If reload Then RefreshViewSettings()
        End Sub

        ''' <summary>Bound once EditSettings has filled the values.</summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            DataContext = Me
            ' The detail pane has its own DataContext, so it is set here as well.
            ShowViewDetail()
        End Sub

        Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
            ' A cell still being edited is committed first.
            dgViewSettings.CommitEdit(Controls.DataGridEditingUnit.Row, True)
            ' Setting DialogResult closes the dialog with True; this method saves nothing.
            DialogResult = True
        End Sub

        ''' <summary>Unmarks the solved project: EditSettings then saves no solved options.</summary>
        Private Sub ClearSolved_Click(sender As Object, e As RoutedEventArgs)
            SolvedProjectOptions = Nothing
            ' Rebinding shows the cleared options at once.
            DataContext = Nothing
            DataContext = Me
        End Sub

        ''' <summary>Shows the selected view's own auto-dimension settings.</summary>
        Private Sub ShowViewDetail()
            ' Clearing first makes the pane rebind even when the same item is set again.
            svViewDetail.DataContext = Nothing
            ' No selection, or a selected node that is not a ViewModel, leaves the pane empty.
            svViewDetail.DataContext = TryCast(tvAutoDimViews.SelectedItem, ViewModel)
        End Sub

        Private Sub AutoDimViews_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
            ShowViewDetail()
        End Sub

        ''' <summary>A view checked for its own settings starts from the project's settings.</summary>
        Private Sub AutoDimView_Click(sender As Object, e As RoutedEventArgs)
            Dim vm = TryCast(CType(sender, FrameworkElement).DataContext, ViewModel)
            ' Only checking fills values; unchecking keeps what the view already had.
            If vm IsNot Nothing AndAlso vm.IsChecked Then FillFromProject(vm)
            ShowViewDetail()
        End Sub

        ''' <summary>
        ''' Fills only values the view lacks, so choices already made for it are kept.
        ''' </summary>
        Private Sub FillFromProject(vm As ViewModel)
            If vm.AutoDimInteriorType Is Nothing Then vm.AutoDimInteriorType = AutoDimInteriorType
            If vm.AutoDimWallType Is Nothing Then vm.AutoDimWallType = AutoDimWallType
            If vm.AutoDimOpeningType Is Nothing Then vm.AutoDimOpeningType = AutoDimOpeningType
            ' The spacing is copied into a new object so that editing the view's spacing leaves
            ' the project's unchanged; with no project spacing the view's stays Nothing.
            If vm.AutoDimSpacing Is Nothing AndAlso AutoDimSpacing IsNot Nothing Then
                Dim s = AutoDimSpacing
                vm.AutoDimSpacing = New AutoDimSpacing With {.FrontOffset = s.FrontOffset, .BackOffset = s.BackOffset, .LeftOffset = s.LeftOffset, .RightOffset = s.RightOffset,
                                                            .FrontSpacing = s.FrontSpacing, .BackSpacing = s.BackSpacing, .LeftSpacing = s.LeftSpacing, .RightSpacing = s.RightSpacing}
            End If
        End Sub
    End Class
End Namespace
