Imports System.Windows
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modal: the rule of each workset (an empty rule keeps the workset in every solve); OK accepts when every rule is valid.
''' </summary>
Public Class WorksetOptions
    Public ReadOnly Property Worksets As ObservableCollection(Of WorksetModel)
    Public Property lspecFile As String

    Public Sub New(models As List(Of WorksetModel))
        Worksets = New ObservableCollection(Of WorksetModel)(models)
        InitializeComponent()
        DataContext = Me
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Not RulesValid(lspecFile, Worksets.Select(Function(w) w.Rule), True) Then Return
        DialogResult = True
    End Sub
End Class
End Namespace
