Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Lists the distinct property options of the chosen elements. Choosing one selects and labels its
''' elements; Remove Option and Edit go to SelPropertyOptHandler.
''' </summary>
Public Class SelPropertyOpt
    Public m_Handler As SelPropertyOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Public Property Opts As ObservableCollection(Of PropertyOpt)
        Get
            Return TryCast(dgOpts.ItemsSource, ObservableCollection(Of PropertyOpt))
        End Get
        Set(value As ObservableCollection(Of PropertyOpt))
            dgOpts.ItemsSource = value
        End Set
    End Property

    Public Property SelOpt As PropertyOpt
        Get
            Return TryCast(dgOpts.SelectedItem, PropertyOpt)
        End Get
        Set(value As PropertyOpt)
            dgOpts.SelectedItem = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If SelOpt Is Nothing AndAlso Opts.Count > 0 Then SelOpt = Opts(0)
    End Sub

    ' A change made by the handler itself arrives while it is still waiting and is not sent back.
    Private Sub Opts_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelPropertyOptRequest.SelChanged)
    End Sub

    Private Sub RemoveOpt_Click(sender As Object, e As RoutedEventArgs)
        ' An option without a rule stands for elements that carry none: nothing to remove.
        If SelOpt Is Nothing OrElse SelOpt.Conditions.Count = 0 OrElse String.IsNullOrEmpty(SelOpt.Conditions(0).Rule) Then Return
        If Ask(String.Format("Remove the option from {0} element(s)?", SelOpt.Elems.Count)) Then
            Raise(m_Handler, m_ExEvent, SelPropertyOptRequest.RemoveOpt)
        End If
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        If SelOpt IsNot Nothing Then Raise(m_Handler, m_ExEvent, SelPropertyOptRequest.ShowEditDialog)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.SelPropertyOpt Is Me Then
            ExtApp.thisApp.SelPropertyOpt = Nothing
        End If
    End Sub
End Class
End Namespace
