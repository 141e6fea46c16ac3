Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modeless option browser: the options of the project (or the active view) grouped into option
''' tools, filtered by kind, category and condition text. The buttons fill OptionBrowserHandler and
''' raise its event; the handler rebuilds OptionTools and clears WaitingForRevit.
''' </summary>
Public Class OptionBrowser
    Private tools As ObservableCollection(Of OptionTool)
    Private scope As String = ""

    Public m_Handler As OptionBrowserHandler
    Public m_ExEvent As ExternalEvent
    Public Property Categories As ObservableCollection(Of CategoryModel)
    Public Property SelOptionTool As OptionTool
    Public Property SelOptionTools As New ObservableCollection(Of OptionTool)
    Public Property SelOptionToolElements As New ObservableCollection(Of Element)
    Public Property ActiveViewOnly As Boolean
    Public Property ShowObjectOptions As Boolean = True
    Public Property ShowPropertyOptions As Boolean = True
    Public Property ShowTextOptions As Boolean = True
    Public Property ShowTransformOptions As Boolean = True
    Public Property ShowScopeBoxOptions As Boolean = True
    Public Property ShowGlobalParameterOptions As Boolean = True
    Public Property ShowExtOpeningAutoDims As Boolean = True
    Public Property ShowWorksetOptions As Boolean = True
    ''' <summary>
    ''' Off: only elements of the checked Categories are listed.
    ''' </summary>
    Public Property ShowAllCategories As Boolean = True
    Public Property ConditionContains As String = ""

    Public Property OptionTools As ObservableCollection(Of OptionTool)
        Get
            Return tools
        End Get
        Set(value As ObservableCollection(Of OptionTool))
            tools = value
            Notify(NameOf(OptionTools))
        End Set
    End Property

    Public Property SearchScope As String
        Get
            Return scope
        End Get
        Set(value As String)
            scope = value
            Notify(NameOf(SearchScope))
        End Set
    End Property

    Public Sub RefreshAll()
        MakeRequest(OptionBrowserRequest.Refresh)
    End Sub

    ''' <summary>
    ''' selElemsOnly: edit or remove the option of the chosen objects only, not of every object of
    ''' the chosen tools.
    ''' </summary>
    Private Sub MakeRequest(r As OptionBrowserRequest, Optional selElemsOnly As Boolean = False)
        If WaitingForRevit Then Return
        m_Handler.vOptionBrowser = Me
        m_Handler.EditSelElemsOnly = selElemsOnly
        Raise(m_Handler, m_ExEvent, r)
    End Sub

    Private Sub OptionTools_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        SelOptionTool = TryCast(dgOptionTools.SelectedItem, OptionTool)
        SelOptionTools = New ObservableCollection(Of OptionTool)(dgOptionTools.SelectedItems.Cast(Of OptionTool))
    End Sub

    Private Sub OptionToolElements_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        SelOptionToolElements = New ObservableCollection(Of Element)(dgOptionToolElements.SelectedItems.Cast(Of Element))
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(OptionBrowserRequest.Refresh)
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        If SelOptionTool IsNot Nothing Then MakeRequest(OptionBrowserRequest.EditOptionTool)
    End Sub

    Private Sub RemoveTools_Click(sender As Object, e As RoutedEventArgs)
        If SelOptionTools.Count > 0 Then MakeRequest(OptionBrowserRequest.RemoveOptionTool)
    End Sub

    Private Sub EditSel_Click(sender As Object, e As RoutedEventArgs)
        If SelOptionToolElements.Count > 0 Then MakeRequest(OptionBrowserRequest.EditOptionTool, True)
    End Sub

    Private Sub RemoveSel_Click(sender As Object, e As RoutedEventArgs)
        If SelOptionToolElements.Count > 0 Then MakeRequest(OptionBrowserRequest.RemoveOptionTool, True)
    End Sub

    ''' <summary>
    ''' With no object rows chosen, Select and Show take all objects of the chosen tool.
    ''' </summary>
    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        If dgOptionToolElements.SelectedItems.Count = 0 Then dgOptionToolElements.SelectAll()
        MakeRequest(OptionBrowserRequest.SelectElements)
    End Sub

    Private Sub Show_Click(sender As Object, e As RoutedEventArgs)
        If dgOptionToolElements.SelectedItems.Count = 0 Then dgOptionToolElements.SelectAll()
        MakeRequest(OptionBrowserRequest.ShowElements)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
