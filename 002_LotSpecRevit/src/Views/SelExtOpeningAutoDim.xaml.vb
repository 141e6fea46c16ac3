Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct exterior opening auto dims of the chosen doors and windows. Choosing one
''' selects and labels its elements; Remove Option and Edit go to SelExtOpeningAutoDimHandler.
''' </summary>
Public Class SelExtOpeningAutoDim
    Public m_Handler As SelExtOpeningAutoDimHandler
    Public m_ExEvent As ExternalEvent

    Public Property Opts As ObservableCollection(Of ExtOpeningAutoDim)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of ExtOpeningAutoDim))
        End Get
        Set(value As ObservableCollection(Of ExtOpeningAutoDim))
            dgOpts.ItemsSource = value
        End Set
    End Property

    Public Property SelOpt As ExtOpeningAutoDim
        Get
            Return TryCast(dgOpts.SelectedItem, ExtOpeningAutoDim)
        End Get
        Set(value As ExtOpeningAutoDim)
            dgOpts.SelectedItem = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If SelOpt Is Nothing AndAlso Opts.Count > 0 Then SelOpt = Opts(0)
    End Sub

    ' A change made by the handler itself arrives while it is still waiting and is not sent back.
    Private Sub Opts_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelExtOpeningAutoDimRequest.SelChanged)
    End Sub

    Private Sub RemoveOpt_Click(sender As Object, e As RoutedEventArgs)
        ' An option without a view stands for elements that carry none: nothing to remove.
        If SelOpt Is Nothing OrElse SelOpt.Conditions.Count = 0 OrElse SelOpt.Conditions(0).ViewId Is Nothing Then Return
        If Ask(String.Format("Remove the option from {0} element(s)?", SelOpt.Elems.Count)) Then
            Raise(m_Handler, m_ExEvent, SelExtOpeningAutoDimRequest.RemoveOpt)
        End If
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelExtOpeningAutoDimRequest.ShowEditDialog)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelExtOpeningAutoDim Is Me Then
            ExtApp.thisApp.SelExtOpeningAutoDim = Nothing
        End If
    End Sub
End Class
End Namespace
