Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
    ''' <summary>
    ''' The master set settings: the view template and scope box given to option set views, and the
    ''' view mapping. EditMasterSetSettings fills the lists; RefreshViewSettings and SaveViewSettings
    ''' read and write the rest here.
    ''' </summary>
    Partial Public Class MasterSetSettings
        Private ReadOnly doc As Document

        Public Property MasterSetViewMaps As ObservableCollection(Of MasterSetViewMap)
        ''' <summary>The view whose parameters the mapping targets (set by RefreshViewSettings).</summary>
        Public Property MasterSetViewMapTemplate As Object
        Public Property ViewTemplates As ObservableCollection(Of ViewModel)
        Public Property SelViewTemplate As ViewModel
        Public Property ScopeBoxTemplates As ObservableCollection(Of ElementModel)
        Public Property SelScopeBoxTemplate As ElementModel

        Public Sub New(doc As Document)
            InitializeComponent()
            Me.doc = doc
        End Sub

        ''' <summary>
        ''' Takes an option set view (one carrying MasterSetView), else the first plan, as the mapping
        ''' template, and offers its writable parameters as mapping targets.
        ''' </summary>
        Public Sub RefreshViewSettings()
            Dim views = New FilteredElementCollector(doc).OfClass(GetType(View)).Cast(Of View).Where(Function(v) Not v.IsTemplate).ToList
            Dim template As View = If(views.FirstOrDefault(Function(v) v.GetEntity(MySchemas.MasterSetViewSchema).IsValid), views.OfType(Of ViewPlan).FirstOrDefault)
            MasterSetViewMapTemplate = template
            colTargetParameter.ItemsSource = If(template Is Nothing, New List(Of KeyValuePair(Of Integer, String)),
                template.Parameters.Cast(Of Parameter).Where(Function(p) Not p.IsReadOnly).
                    Select(Function(p) New KeyValuePair(Of Integer, String)(p.Id.IntegerValue, p.Definition.Name)).OrderBy(Function(kv) kv.Value).ToList)
            colSourceViewType.ItemsSource = [Enum].GetValues(GetType(ViewType)).Cast(Of ViewType).
                Select(Function(vt) New KeyValuePair(Of Integer, String)(CInt(vt), vt.ToString)).ToList
        End Sub

        ''' <summary>
        ''' Saves the chosen view template and scope box (the blank entries clear them); reload:
        ''' read the settings back afterwards.
        ''' </summary>
        Public Sub SaveViewSettings(reload As Boolean)
            If SelViewTemplate IsNot Nothing Then SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema, SelViewTemplate.View?.Id)
            If SelScopeBoxTemplate IsNot Nothing Then SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema, SelScopeBoxTemplate.Element?.Id)
            If reload Then RefreshViewSettings()
        End Sub

        ''' <summary>Bound once EditMasterSetSettings has filled the values.</summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            DataContext = Me
        End Sub

        Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
            ' A cell still being edited is committed first.
            dgViewMaps.CommitEdit(Controls.DataGridEditingUnit.Row, True)
            DialogResult = True
        End Sub
    End Class
End Namespace
