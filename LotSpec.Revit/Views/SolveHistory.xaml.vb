Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' The solves of this session (SolveHandler.History), newest first, with the selected solve's
''' LotSpec messages; opens a solved file or its Revit failure messages.
''' </summary>
Public Class SolveHistory
    Public m_Handler As SolveHistoryHandler
    Public m_ExEvent As ExternalEvent

    Public Sub RefreshAll()
        dgHistory.ItemsSource = SolveHandler.History.AsEnumerable.Reverse.ToList
    End Sub

    Private Function Selected() As SolveRecord
        Return TryCast(dgHistory.SelectedItem, SolveRecord)
    End Function

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        RefreshAll()
    End Sub

    Private Sub Open_Click(sender As Object, e As RoutedEventArgs)
        If Selected() Is Nothing Then Return
        m_Handler.FilePath = Selected().FilePath
        m_ExEvent.Raise()
    End Sub

    Private Sub Failures_Click(sender As Object, e As RoutedEventArgs)
        If Selected() Is Nothing Then Return
        Dim log As New FailureMessageLog(Selected().Log.RevitFailureMessages) With {.Owner = Me}
        log.ShowDialog()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
