' Lists the document's CAD links and Revit links in two data grids and lets the user reload,
' unload, remove or insert them. The constructor sets the document, fills both lists through
' MasterSetTools, then makes the window its own DataContext, so XAML binds to the collection
' properties and command properties here. Each command property wraps a pair of private handlers
' in a RelayCommand. Most CanExecute checks read the selection of dgCADLinks or dgRevitLinks.
' After an action, the affected list is rebuilt from the document, so the grid shows its current
' state rather than being edited in place.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Views

Public Class ManageLinks

    ''' <summary>
    ''' Set once in the constructor, this field is read by every refresh, transaction and dialog in
    ''' this window.
    ''' </summary>
    Private doc As Document

#Region "Public Properties"

    ''' <summary>
    ''' The list is a dependency property because the refresh methods replace the whole collection.
    ''' Assigning a new instance is what notifies the grid binding.
    ''' </summary>
    Public Shared ReadOnly RevitLinksProperty As DependencyProperty = _
        DependencyProperty.Register("RevitLinks", _
                                    GetType(ObservableCollection(Of RevitLinkModel)), _
                                    GetType(ManageLinks))

    Public Property RevitLinks As ObservableCollection(Of RevitLinkModel)
        Get
            Return GetValue(ManageLinks.RevitLinksProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of RevitLinkModel))
            SetValue(ManageLinks.RevitLinksProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Like RevitLinks, this list is replaced as a whole on each refresh rather than edited.
    ''' </summary>
    Public Shared ReadOnly CADLinksProperty As DependencyProperty = _
        DependencyProperty.Register("CADLinks", _
                                    GetType(ObservableCollection(Of CADLinkModel)), _
                                    GetType(ManageLinks))

    Public Property CADLinks As ObservableCollection(Of CADLinkModel)
        Get
            Return GetValue(ManageLinks.CADLinksProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of CADLinkModel))
            SetValue(ManageLinks.CADLinksProperty, value)
        End Set
    End Property

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Rebuilds both lists from the document; it is called from the constructor.
    ''' </summary>
    Private Sub RefreshAll()
        Me.RefreshCADLinks()
        Me.RefreshRevitLinks()
    End Sub

    Private Sub RefreshRevitLinks()
        ' A fresh collection is built from the solved-set query each time. Its assignment, not
        ' item changes, updates the bound grid.
        RevitLinks = New ObservableCollection(Of RevitLinkModel)(MasterSetTools.GetSolvedSetRevitLinks(doc))
    End Sub

    Private Sub RefreshCADLinks()
        ' Like RefreshRevitLinks, this rebuilds the CAD list from the document and assigns a new
        ' collection.
        CADLinks = New ObservableCollection(Of CADLinkModel)(MasterSetTools.GetSolvedSetCADLinks(doc))
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Closing the window ends ShowDialog in the ManageLinks command, which then returns.
    ''' </summary>
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


#End Region

#Region "CAD Links"

    ''' <summary>
    ''' Each read of this property builds a new RelayCommand. The handlers keep no state, so
    ''' separate instances behave alike.
    ''' </summary>
    Public ReadOnly Property SelectAllCADLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectAllCADLinksCommand_Execute, AddressOf SelectAllCADLinksCommand_CanExecute)
        End Get
    End Property

    Private Function SelectAllCADLinksCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SelectAllCADLinksCommand_Execute(obj As Object)
        Me.dgCADLinks.SelectAll()
        ' Moving focus to the grid is one of the input events after which WPF re-queries
        ' CanExecute. That lets the Reload and Remove commands turn on for the new selection.
        Me.dgCADLinks.Focus()
    End Sub

    Public ReadOnly Property ReloadCADLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ReloadCADLinksCommand_Execute, AddressOf ReloadCADLinksCommand_CanExecute)
        End Get
    End Property

    Private Function ReloadCADLinksCommand_CanExecute(obj As Object) As Boolean
        ' Enabled only when at least one row is selected; with zero rows selected, the command is
        ' disabled.
        If dgCADLinks.SelectedItems.Count > 0 Then Return True Else Return False
    End Function

    Private Sub ReloadCADLinksCommand_Execute(obj As Object)
        ' All reloads share one named transaction and so form one undo step. If a Reload throws,
        ' Commit is skipped and disposing the started transaction rolls it back.
        Using doc_trans = New Transaction(doc, "Reload CAD Links")
            doc_trans.Start()
            ' Selected rows are cast to CADLinkModel, which relies on the grid being bound to
            ' CADLinks.
            For Each link As CADLinkModel In dgCADLinks.SelectedItems
                link.CADLinkType.Reload()
            Next
            doc_trans.Commit()
        End Using
        ' The list is refreshed after the Using block, so it reads the committed state.
        RefreshCADLinks()
    End Sub

    Public ReadOnly Property RemoveCADLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveCADLinksCommand_Execute, AddressOf RemoveCADLinksCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveCADLinksCommand_CanExecute(obj As Object) As Boolean
        If dgCADLinks.SelectedItems.Count > 0 Then Return True Else Return False
    End Function

    Private Sub RemoveCADLinksCommand_Execute(obj As Object)
        Using doc_trans = New Transaction(doc, "Remove CAD Links")
            doc_trans.Start()
            ' Type ids are gathered first so that a single Delete call removes every selected link
            ' type. For example, three selected rows give one call with three ids.
            Dim ids As New List(Of ElementId)
            For Each link As CADLinkModel In dgCADLinks.SelectedItems
                ids.Add(link.CADLinkType.Id)
            Next
            ' Deleting a link type also removes its placed instances.
            doc.Delete(ids)
            doc_trans.Commit()
        End Using
        RefreshCADLinks()
    End Sub

#End Region

#Region "Revit Links"

    Public ReadOnly Property SelectAllRevitLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectAllRevitLinksCommand_Execute, AddressOf SelectAllRevitLinksCommand_CanExecute)
        End Get
    End Property

    Private Function SelectAllRevitLinksCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub SelectAllRevitLinksCommand_Execute(obj As Object)
        ' Mirrors the CAD select-all for the Revit grid.
        Me.dgRevitLinks.SelectAll()
        Me.dgRevitLinks.Focus()
    End Sub

    Public ReadOnly Property ReloadRevitLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ReloadRevitLinksCommand_Execute, AddressOf ReloadRevitLinksCommand_CanExecute)
        End Get
    End Property

    Private Function ReloadRevitLinksCommand_CanExecute(obj As Object) As Boolean
        If dgRevitLinks.SelectedItems.Count > 0 Then Return True Else Return False
    End Function

    Private Sub ReloadRevitLinksCommand_Execute(obj As Object)
        ' No transaction is opened here. The first Reload that throws ends the loop, so later
        ' selected links stay as they were and the error text is shown.
        Try
            For Each link As RevitLinkModel In dgRevitLinks.SelectedItems
                link.RevitLinkType.Reload()
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Reload Revit Links")
        End Try
        ' The refresh runs whether or not a reload failed.
        RefreshRevitLinks()
    End Sub

    Public ReadOnly Property UnloadRevitLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf UnloadRevitLinksCommand_Execute, AddressOf UnloadRevitLinksCommand_CanExecute)
        End Get
    End Property

    Private Function UnloadRevitLinksCommand_CanExecute(obj As Object) As Boolean
        If dgRevitLinks.SelectedItems.Count > 0 Then Return True Else Return False
    End Function

    Private Sub UnloadRevitLinksCommand_Execute(obj As Object)
        For Each link As RevitLinkModel In dgRevitLinks.SelectedItems
            ' Nothing is passed for Unload's callback argument. An exception here is not caught,
            ' so it leaves the handler before the refresh.
            link.RevitLinkType.Unload(Nothing)
        Next
        RefreshRevitLinks()
    End Sub

    Public ReadOnly Property RemoveRevitLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveRevitLinksCommand_Execute, AddressOf RemoveRevitLinksCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveRevitLinksCommand_CanExecute(obj As Object) As Boolean
        If dgRevitLinks.SelectedItems.Count > 0 Then Return True Else Return False
    End Function

    Private Sub RemoveRevitLinksCommand_Execute(obj As Object)
        ' The title carries the selection count; for example, two selected rows give "Remove (2)
        ' Links?".
        Dim dialog = New TaskDialog("Remove (" & dgRevitLinks.SelectedItems.Count & ") Links?") With {
                            .MainInstruction = "You will not be able to use the Undo/Redo buttons to restore links after they have been removed.",
                            .MainContent = "View visibilty settings will be lost.",
                            .MainIcon = TaskDialogIcon.TaskDialogIconWarning,
                            .CommonButtons = TaskDialogCommonButtons.Ok Or TaskDialogCommonButtons.Cancel
                            }
        ' Only OK proceeds. Cancel leaves the document untouched and skips the refresh.
        If dialog.Show = TaskDialogResult.Ok Then
            ' All removals share one named transaction and a single Delete call, as in the CAD
            ' removal.
            Using doc_trans = New Transaction(doc, "Remove Revit Links")
                doc_trans.Start()
                Dim ids As New List(Of ElementId)
                For Each link As RevitLinkModel In dgRevitLinks.SelectedItems
                    ids.Add(link.RevitLinkType.Id)
                Next
                doc.Delete(ids)
                doc_trans.Commit()
            End Using
            RefreshRevitLinks()
        End If
    End Sub

    Public ReadOnly Property InsertRevitLinksCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf InsertRevitLinksCommand_Execute, AddressOf InsertRevitLinksCommand_CanExecute)
        End Get
    End Property

    Private Function InsertRevitLinksCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub InsertRevitLinksCommand_Execute(obj As Object)
        ' Index 0 of the result is tested as the availability flag, and index 1 is shown as the
        ' message when that flag is False.
        Dim LsStatus = SettingTools.IsLotSpecAvailable(doc)
        If LsStatus(0) = False Then
            MessageBox.Show(LsStatus(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim _uidoc As New UIDocument(doc)
        Dim _app As UIApplication = _uidoc.Application
        ' The insert dialog chooses the solved option sets. Only a True dialog result inserts
        ' them; False or Nothing skips the insert.
        Dim dlg = New Revit.Views.InsertSolvedRevitLinks(doc)
        If dlg.ShowDialog = True Then
            MasterSetTools.InsertSolvedRevitLinks(doc, dlg.SolvedOptionSets.ToList())
        End If
        ' The Revit list is rebuilt even when the insert dialog was cancelled.
        RefreshRevitLinks()
    End Sub

#End Region

    ''' <summary>
    ''' InitializeComponent must run first so the data grids exist. The document must be set before
    ''' RefreshAll reads it. The DataContext is set last, so bindings resolve to this window's lists
    ''' and commands.
    ''' </summary>
    Public Sub New(ByVal _doc As Document)

        InitializeComponent()

        doc = _doc

        RefreshAll()

        Me.DataContext = Me

    End Sub

End Class
End Namespace
