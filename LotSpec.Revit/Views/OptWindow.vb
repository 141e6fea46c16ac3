Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Views
''' <summary>
''' Base of the option selection and edit windows: the state ExtApp, the Option Browser and the
''' handlers set, the raising of requests, and the checks before saving. The window is its own
''' DataContext. Callers fill the window between the constructor and Show, so every binding is
''' read again when it loads.
''' </summary>
Public Class OptWindow
    Inherits Window
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _SelElemCount As Integer
    Private _WaitingForRevit As Boolean

    ''' <summary>
    ''' The view that was active when the window opened; ExtApp.ViewActivated compares it.
    ''' </summary>
    Public Property ActiveView As View
    ''' <summary>
    ''' True when the Option Browser shows the window with ShowDialog: OK then only sets
    ''' DialogResult and the caller saves; there is no external event.
    ''' </summary>
    Public Property IsModalDialog As Boolean
    Public Property lspecFile As String

    Public Sub New()
        DataContext = Me
    End Sub

    Public Property SelElemCount As Integer
        Get
            Return _SelElemCount
        End Get
        Set(value As Integer)
            _SelElemCount = value
            Notify("SelElemCount")
        End Set
    End Property

    ''' <summary>
    ''' True from raising a request until its handler has run. The content is disabled meanwhile;
    ''' the window's own IsEnabled belongs to ExtApp.ViewActivated.
    ''' </summary>
    Public Property WaitingForRevit As Boolean
        Get
            Return _WaitingForRevit
        End Get
        Set(value As Boolean)
            _WaitingForRevit = value
            Dim c = TryCast(Content, UIElement)
            If c IsNot Nothing Then c.IsEnabled = Not value
        End Set
    End Property

    Protected Sub Notify(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Sub OptWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Notify(String.Empty)
        ' A modal editor saves through its caller only, on OK.
        Dim save = TryCast(FindName("btnSave"), UIElement)
        If IsModalDialog AndAlso save IsNot Nothing Then save.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Sets the handler's request and raises the event, unless a request is still waiting or the
    ''' window has no event (modal).
    ''' </summary>
    Protected Sub Raise(handler As Object, ev As ExternalEvent, request As Object)
        If WaitingForRevit OrElse ev Is Nothing Then Return
        handler.request = request
        WaitingForRevit = True
        If ev.Raise() = ExternalEventRequest.Denied Then WaitingForRevit = False
    End Sub

    ''' <summary>
    ''' Ends an edit window: a modal one returns ok as its DialogResult, a modeless one raises
    ''' request (SaveAndClose or Close), whose handler closes it.
    ''' </summary>
    Protected Sub Finish(ok As Boolean, handler As Object, ev As ExternalEvent, request As Object)
        If IsModalDialog Then
            DialogResult = ok
        Else
            Raise(handler, ev, request)
        End If
    End Sub

    ''' <summary>
    ''' Commits the cell being edited in the conditions grid, so its value reaches the option.
    ''' </summary>
    Protected Sub CommitEdits()
        Dim dg = TryCast(FindName("dgConds"), DataGrid)
        If dg IsNot Nothing Then dg.CommitEdit(DataGridEditingUnit.Row, True)
    End Sub

    ''' <summary>
    ''' Checks every non-empty rule against the codes of lotspec.xml. For the first invalid rule
    ''' the user decides whether to save anyway; True means go on.
    ''' </summary>
    Protected Function RulesOk(rules As IEnumerable(Of String)) As Boolean
        Dim bad = FirstInvalidRule(lspecFile, rules, True)
        Return bad Is Nothing OrElse Ask(String.Format("The rule ""{0}"" is not valid at ""{1}"". Save it anyway?", bad.Item1, bad.Item2))
    End Function

    Protected Function Ask(question As String) As Boolean
        Return MessageBox.Show(question, Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

    ''' <summary>
    ''' Tells the user why the option cannot be saved; always False.
    ''' </summary>
    Protected Function Refuse(reason As String) As Boolean
        MessageBox.Show(reason, Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' The condition Add appends to the conditions grid dgConds; each window with one gives its own.
    ''' </summary>
    Protected Overridable Function NewCond() As Object
        Return Nothing
    End Function

    Private ReadOnly Property Conds As DataGrid
        Get
            Return DirectCast(FindName("dgConds"), DataGrid)
        End Get
    End Property

    Protected Sub Add_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        DirectCast(Conds.ItemsSource, IList).Add(NewCond())
    End Sub

    Protected Sub Remove_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        If Conds.SelectedItem IsNot Nothing Then DirectCast(Conds.ItemsSource, IList).Remove(Conds.SelectedItem)
    End Sub

    ''' <summary>
    ''' Moves the chosen condition one place up (Tag -1) or down (Tag 1) and keeps it selected; the
    ''' solver applies the conditions in this order.
    ''' </summary>
    Protected Sub Move_Click(sender As Object, e As RoutedEventArgs)
        Dim items = DirectCast(Conds.ItemsSource, IList), item = Conds.SelectedItem
        Dim i = items.IndexOf(item), j = i + CInt(DirectCast(sender, Button).Tag)
        If i < 0 OrElse j < 0 OrElse j >= items.Count Then Return
        CommitEdits()
        items.RemoveAt(i)
        items.Insert(j, item)
        Conds.SelectedItem = item
    End Sub
End Class

''' <summary>
''' Base of the option selection windows: a grid dgOpts of the distinct options of the chosen
''' elements. Choosing a row raises the handler's SelChanged; Remove Option and Edit raise
''' RemoveOpt and ShowEditDialog (every selection handler's request has these three values).
''' </summary>
Public MustInherit Class SelOptWindow
    Inherits OptWindow

    Public m_ExEvent As ExternalEvent

    ''' <summary>The window's handler (its m_Handler).</summary>
    Protected MustOverride ReadOnly Property Handler As Object
    ''' <summary>False for the option that stands for elements carrying none: nothing to remove.</summary>
    Protected MustOverride Function HasOption() As Boolean

    Private ReadOnly Property Grid As DataGrid
        Get
            Return DirectCast(FindName("dgOpts"), DataGrid)
        End Get
    End Property

    Private ReadOnly Property ChosenOpt As Models.ObjectOptBase
        Get
            Return TryCast(Grid.SelectedItem, Models.ObjectOptBase)
        End Get
    End Property

    Private Sub RaiseRequest(name As String)
        If m_ExEvent IsNot Nothing Then Raise(Handler, m_ExEvent, [Enum].Parse(Handler.request.GetType(), name))
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If ChosenOpt Is Nothing AndAlso Grid.Items.Count > 0 Then Grid.SelectedIndex = 0
    End Sub

    ' A change made by the handler itself arrives while it is still waiting and is not sent back.
    Protected Sub Opts_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If ChosenOpt IsNot Nothing Then RaiseRequest("SelChanged")
    End Sub

    Protected Sub RemoveOpt_Click(sender As Object, e As RoutedEventArgs)
        If ChosenOpt Is Nothing OrElse Not HasOption() Then Return
        If Ask(String.Format("Remove the option from {0} element(s)?", ChosenOpt.Elems.Count)) Then RaiseRequest("RemoveOpt")
    End Sub

    Protected Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        If ChosenOpt IsNot Nothing Then RaiseRequest("ShowEditDialog")
    End Sub

    Protected Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
