Imports System.Windows
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modal editor of a global parameter's option: each condition's rule and the value it sets. OK
''' returns True and the caller saves EditOpt; an option left without conditions is no option.
''' </summary>
Public Class EditGlobalParameterOpt
    Public Property lspecFile As String
    Public Property EditOpt As GlobalParameterOpt

    Public Sub New(opt As GlobalParameterOpt)
        InitializeComponent()
        EditOpt = opt
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        DataContext = Me
    End Sub

    Private Sub AddCond_Click(sender As Object, e As RoutedEventArgs)
        EditOpt.Conditions.Add(New GlobalParameterOptCond(EditOpt, ""))
    End Sub

    Private Sub RemoveCond_Click(sender As Object, e As RoutedEventArgs)
        EditOpt.Conditions.Remove(DirectCast(DirectCast(sender, FrameworkElement).DataContext, GlobalParameterOptCond))
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Not RulesValid(lspecFile, EditOpt.Conditions.Select(Function(c) c.Rule), False) Then Return
        DialogResult = True
    End Sub
End Class
End Namespace
