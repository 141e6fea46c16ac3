Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct object options of the chosen elements. Choosing one selects and labels its
''' elements; Remove Option and Edit go to SelObjectOptHandler.
''' </summary>
Public Class SelObjectOpt
    Public m_Handler As SelObjectOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Public Property Opts As ObservableCollection(Of ObjectOpt)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of ObjectOpt))
        End Get
        Set(value As ObservableCollection(Of ObjectOpt))
            dgOpts.ItemsSource = value
        End Set
    End Property

    Public Property SelOpt As ObjectOpt
        Get
            Return TryCast(dgOpts.SelectedItem, ObjectOpt)
        End Get
        Set(value As ObjectOpt)
            dgOpts.SelectedItem = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If SelOpt Is Nothing AndAlso Opts.Count > 0 Then SelOpt = Opts(0)
    End Sub

    ' A change made by the handler itself arrives while it is still waiting and is not sent back.
    Private Sub Opts_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelObjectOptRequest.SelChanged)
    End Sub

    Private Sub RemoveOpt_Click(sender As Object, e As RoutedEventArgs)
        ' An option without a rule stands for elements that carry none: nothing to remove.
        If SelOpt Is Nothing OrElse String.IsNullOrEmpty(SelOpt.Rule) Then Return
        If Ask(String.Format("Remove the option from {0} element(s)?", SelOpt.Elems.Count)) Then
            Raise(m_Handler, m_ExEvent, SelObjectOptRequest.RemoveOpt)
        End If
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelObjectOptRequest.ShowEditDialog)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelObjectOpt Is Me Then
            ExtApp.thisApp.SelObjectOpt = Nothing
        End If
    End Sub
End Class
End Namespace
