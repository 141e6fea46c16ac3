Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Scope box option editor. Modeless (ExtApp.ShowScopeBoxOptDialog): the buttons fill
''' ScopeBoxOpt.m_Handler and raise its event. Modal from the option browser (IsModalDialog): the
''' rules can be edited but no planes picked, and OK returns True for the caller to save.
''' </summary>
Public Class EditScopeBoxOpt
    ''' <summary>
    ''' A new option with one empty condition until the caller sets the scope box's own.
    ''' </summary>
    Public Property ScopeBoxOpt As New ScopeBoxOpt
    Public Property OriginalScopeBoxOpt As ScopeBoxOpt

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Public ReadOnly Property CanPick As Boolean
        Get
            Return Not IsModalDialog
        End Get
    End Property

    Public ReadOnly Property ModelessVisibility As Visibility
        Get
            Return If(IsModalDialog, Visibility.Collapsed, Visibility.Visible)
        End Get
    End Property

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditScopeBoxOpt Is Me Then ExtApp.thisApp.EditScopeBoxOpt = Nothing
    End Sub

    Private Sub MakeRequest(r As EditScopeBoxOptRequest, Optional cond As ScopeBoxOptCond = Nothing)
        If WaitingForRevit Then Return
        Dim h As EditScopeBoxOptHandler = ScopeBoxOpt.m_Handler
        h.sbo = ScopeBoxOpt
        h.sboc = cond
        h.v = ActiveView
        Raise(h, ScopeBoxOpt.m_ExEvent, r)
    End Sub

    Private Function RulesValidOrEmpty() As Boolean
        Return RulesValid(lspecFile, ScopeBoxOpt.Conditions.Select(Function(c) c.Rule), True)
    End Function

    Private Function CondOf(sender As Object) As ScopeBoxOptCond
        Return DirectCast(DirectCast(sender, FrameworkElement).DataContext, ScopeBoxOptCond)
    End Function

    Private Sub AddCond_Click(sender As Object, e As RoutedEventArgs)
        ScopeBoxOpt.Conditions.Add(New ScopeBoxOptCond(ScopeBoxOpt, ""))
    End Sub

    ''' <summary>
    ''' Removing the last condition leaves an empty one; saved so, the option is removed.
    ''' </summary>
    Private Sub RemoveCond_Click(sender As Object, e As RoutedEventArgs)
        ScopeBoxOpt.Conditions.Remove(CondOf(sender))
        If ScopeBoxOpt.Conditions.Count = 0 Then ScopeBoxOpt.Conditions.Add(New ScopeBoxOptCond(ScopeBoxOpt, ""))
    End Sub

    Private Sub SelFrom_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(EditScopeBoxOptRequest.SelFromPlanes, CondOf(sender))
    End Sub

    Private Sub SelTo_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(EditScopeBoxOptRequest.SelToPlanes, CondOf(sender))
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        MakeRequest(EditScopeBoxOptRequest.RefreshLabels)
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If RulesValidOrEmpty() Then MakeRequest(EditScopeBoxOptRequest.Save)
    End Sub

    Private Sub SaveAndClose_Click(sender As Object, e As RoutedEventArgs)
        If Not RulesValidOrEmpty() Then Return
        If IsModalDialog Then DialogResult = True Else MakeRequest(EditScopeBoxOptRequest.SaveAndClose)
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        If IsModalDialog Then DialogResult = False Else MakeRequest(EditScopeBoxOptRequest.Close)
    End Sub
End Class
End Namespace
