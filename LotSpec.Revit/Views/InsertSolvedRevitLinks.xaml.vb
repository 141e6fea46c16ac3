Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models

Namespace Views
    ''' <summary>
    ''' Lists the option sets of lotspec.xml that have solved models in their option set folder
    ''' (&lt;project folder&gt;\OPTION SETS\&lt;code&gt;), all chosen at first. After Insert,
    ''' SolvedOptionSets holds the chosen ones for MasterSetTools.InsertSolvedRevitLinks.
    ''' </summary>
    Partial Public Class InsertSolvedRevitLinks
        Public Property SolvedOptionSets As ObservableCollection(Of OptSet)

        Public Sub New(doc As Document)
            InitializeComponent()
            Dim setsDir = Path.Combine(LotSpecDefaults.GetProjectDir(doc).FullName, LotSpecDefaults.OptionSetsCategory)
            SolvedOptionSets = New ObservableCollection(Of OptSet)(LotSpecXml.GetOptSets(LotSpecDefaults.GetLotSpecXML(doc)).
                Where(Function(os) os.Code <> "" AndAlso Directory.Exists(Path.Combine(setsDir, os.Code)) AndAlso Directory.GetFiles(Path.Combine(setsDir, os.Code), "*.rvt").Length > 0))
            lbOptionSets.ItemsSource = SolvedOptionSets
            lbOptionSets.SelectAll()
        End Sub

        Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
            SolvedOptionSets = New ObservableCollection(Of OptSet)(lbOptionSets.SelectedItems.Cast(Of OptSet))
            DialogResult = True
        End Sub
    End Class
End Namespace
