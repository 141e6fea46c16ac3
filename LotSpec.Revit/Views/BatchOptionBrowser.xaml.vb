Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modeless browser of the project's batch property options. The buttons fill
''' BatchOptionBrowserHandler and raise its event; the handler reloads BatchPropertyOptions, shows
''' its pick prompts in ErrorMessage and clears WaitingForRevit.
''' </summary>
Public Class BatchOptionBrowser
    ''' <summary>
    ''' Backing list for BatchPropertyOptions; it is replaced as a whole, never edited in place
    ''' here.
    ''' </summary>
    Private opts As ObservableCollection(Of BatchPropertyOpt)
    Private message As String = ""

    Public m_Handler As BatchOptionBrowserHandler
    Public m_ExEvent As ExternalEvent
    Public Property SelBatchPropertyOption As BatchPropertyOpt

    ''' <summary>
    ''' The setter raises Notify, so bindings re-read the list when a new collection is assigned,
    ''' not only when items change.
    ''' </summary>
    Public Property BatchPropertyOptions As ObservableCollection(Of BatchPropertyOpt)
        Get
            Return opts
        End Get
        Set(value As ObservableCollection(Of BatchPropertyOpt))
            opts = value
            Notify(NameOf(BatchPropertyOptions))
        End Set
    End Property

    ''' <summary>
    ''' The setter raises Notify, so the window shows each new message as soon as it is assigned.
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return message
        End Get
        Set(value As String)
            message = value
            Notify(NameOf(ErrorMessage))
        End Set
    End Property

    ''' <summary>
    ''' Callable from outside the window; Refresh needs no chosen option, so it works with nothing
    ''' selected, though it is still dropped while WaitingForRevit is set.
    ''' </summary>
    Public Sub RefreshAll()
        MakeRequest(BatchOptionBrowserRequest.Refresh, False)
    End Sub

    ''' <summary>
    ''' needsOption: the request acts on the chosen batch option (its Id goes to the handler), so
    ''' nothing is raised without one. elems: the objects to select or show.
    ''' </summary>
    Private Sub MakeRequest(r As BatchOptionBrowserRequest, needsOption As Boolean, Optional elems As List(Of Element) = Nothing)
        ' While WaitingForRevit is True any click is dropped rather than queued, so the shared
        ' handler's fields are not overwritten before it has run; option-bound requests also stop
        ' here when no option is chosen.
        If WaitingForRevit OrElse (needsOption AndAlso SelBatchPropertyOption Is Nothing) Then Return
        m_Handler.vBatchOptionBrowser = Me
        ' Assigned even when Nothing, so a list from an earlier request does not carry into this
        ' one.
        m_Handler.SelElems = elems
        ' With no option chosen the handler keeps the Id from the previous request.
        If SelBatchPropertyOption IsNot Nothing Then m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id
        Raise(m_Handler, m_ExEvent, r)
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.Refresh, False)
    End Sub

    Private Sub AddOption_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.AddPropertyOption, False)
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.EditPropertyOption, True)
    End Sub

    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs)
        If SelBatchPropertyOption Is Nothing Then Return
        ' Only a Yes answer raises the delete; No leaves the option untouched.
        If MessageBox.Show("Delete batch option '" & SelBatchPropertyOption.Name & "'?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            MakeRequest(BatchOptionBrowserRequest.DeletePropertyOption, True)
        End If
    End Sub

    Private Sub SelectAffected_Click(sender As Object, e As RoutedEventArgs)
        ' The element lists are read from the chosen option in the window and passed along, so the
        ' check must come before AffectedElems is read; MakeRequest's own check would come too
        ' late.
        If SelBatchPropertyOption IsNot Nothing Then MakeRequest(BatchOptionBrowserRequest.SelectElements, True, SelBatchPropertyOption.AffectedElems)
    End Sub

    Private Sub ShowAffected_Click(sender As Object, e As RoutedEventArgs)
        ' Same list as SelectAffected, but the ShowElements request.
        If SelBatchPropertyOption IsNot Nothing Then MakeRequest(BatchOptionBrowserRequest.ShowElements, True, SelBatchPropertyOption.AffectedElems)
    End Sub

    Private Sub SelectIncluded_Click(sender As Object, e As RoutedEventArgs)
        ' Selects the option's IncludedElems.
        If SelBatchPropertyOption IsNot Nothing Then MakeRequest(BatchOptionBrowserRequest.SelectElements, True, SelBatchPropertyOption.IncludedElems)
    End Sub

    Private Sub SelectExcluded_Click(sender As Object, e As RoutedEventArgs)
        ' Selects the option's ExcludedElems.
        If SelBatchPropertyOption IsNot Nothing Then MakeRequest(BatchOptionBrowserRequest.SelectElements, True, SelBatchPropertyOption.ExcludedElems)
    End Sub

    Private Sub Exclude_Click(sender As Object, e As RoutedEventArgs)
        ' No elements are passed; the handler has the user pick them and reports its prompts
        ' through ErrorMessage.
        MakeRequest(BatchOptionBrowserRequest.ExcludeObjects, True)
    End Sub

    Private Sub RemoveExclude_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.RemoveExcludeObjects, True)
    End Sub

    Private Sub Include_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.IncludeObjects, True)
    End Sub

    Private Sub RemoveInclude_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(BatchOptionBrowserRequest.RemoveIncludeObjects, True)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
