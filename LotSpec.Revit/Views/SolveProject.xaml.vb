Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models

Namespace Views
''' <summary>
''' Modal solve options: the option groups' picks (an option set preselects its options), mirror,
''' solve routines and exports. The command fills the members after construction, so the window
''' binds to itself once loaded.
''' </summary>
Public Class SolveProject
    Public Property lspecFile As String
    Public Property OptSets As List(Of OptSet)
    Public Property OptGroups As List(Of OptGroup)
    Public Property ExportFBX As Boolean
    Public Property ExportIFC As Boolean
    Public Property ExportXray As Boolean
    Public Property Mirror As Boolean
    Public Property ExecuteRoutines As Boolean

    ''' <summary>
    ''' The routines choice is offered only when lotspec.xml lists solve routines.
    ''' </summary>
    Public Sub New(doc As Document, ruleErrorCount As Integer)
        InitializeComponent()
        cbSolveRoutines.IsEnabled = SettingTools.GetSolveRoutines(LotSpecDefaults.GetLotSpecXML(doc)).Count > 0
        If ruleErrorCount > 0 Then
            tbRuleErrors.Text = ruleErrorCount & " option rule(s) have errors; those options may not solve as expected. Check them in the Option Browser."
            tbRuleErrors.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        DataContext = Me
    End Sub

    ''' <summary>Selects exactly the chosen option set's options.</summary>
    Private Sub OptSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim ost = TryCast(CType(sender, ComboBox).SelectedItem, OptSet)
        If ost Is Nothing Then Return
        For Each o In OptGroups.SelectMany(Function(g) g.OptSels)
            o.IsSelected = ost.OptSels.Any(Function(s) String.Equals(s.Code, o.Code, StringComparison.OrdinalIgnoreCase))
        Next
    End Sub

    Private Sub Solve_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
End Namespace
