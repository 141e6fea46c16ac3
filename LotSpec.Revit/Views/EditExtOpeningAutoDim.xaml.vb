Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Edits the conditions of an exterior opening auto dim: per rule, the plan view, the wall sides
''' and the opening points to dimension. Modeless, its buttons go to the
''' EditExtOpeningAutoDimHandler on EditOpt; modal (Option Browser), OK returns True and the
''' caller saves.
''' </summary>
Public Class EditExtOpeningAutoDim
    Private _EditOpt As ExtOpeningAutoDim
    ''' <summary>
    ''' The option as stored, to tell whether EditOpt holds unsaved changes.
    ''' </summary>
    Public Property OriginalOpt As ExtOpeningAutoDim
    Public Property SelCond As ExtOpeningAutoDimCond
    ''' <summary>
    ''' The plan views (no templates) of the openings' document, by name.
    ''' </summary>
    Public Property PlanViews As List(Of View)

    Public Property EditOpt As ExtOpeningAutoDim
        Get
            Return _EditOpt
        End Get
        Set(value As ExtOpeningAutoDim)
            _EditOpt = value
            PlanViews = New FilteredElementCollector(value.Elem.Document).OfClass(GetType(ViewPlan)).Cast(Of View).
                Where(Function(v) Not v.IsTemplate).OrderBy(Function(v) v.Name).ToList
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditExtOpeningAutoDimRequest.RefreshLabels)
    End Sub

    Protected Overrides Function NewCond() As Object
        Return New ExtOpeningAutoDimCond(EditOpt, "")
    End Function

    ''' <summary>
    ''' SaveExtOpeningAutoDims stores SelView of every condition, so each needs a view; SelView
    ''' and ViewName follow the chosen ViewId. Without conditions the save removes the option.
    ''' </summary>
    Private Function Ready() As Boolean
        CommitEdits()
        For Each c In EditOpt.Conditions
            If c.ViewId IsNot Nothing AndAlso (c.SelView Is Nothing OrElse c.SelView.Id <> c.ViewId) Then
                c.SelView = PlanViews.FirstOrDefault(Function(v) v.Id = c.ViewId)
            End If
            If c.ViewId Is Nothing OrElse c.SelView Is Nothing Then Return Refuse(String.Format("Choose a view for the rule ""{0}"".", c.Rule))
            c.ViewName = c.SelView.Name
        Next
        Return RulesOk(EditOpt.Conditions.Select(Function(c) c.Rule))
    End Function

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditExtOpeningAutoDimRequest.Save)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Finish(True, EditOpt.m_Handler, EditOpt.m_ExEvent, EditExtOpeningAutoDimRequest.SaveAndClose)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        Dim changed = EditOpt.FindDuplicate(New List(Of ExtOpeningAutoDim) From {OriginalOpt}, Nothing, Nothing) Is Nothing
        If Not changed OrElse Ask("Discard the unsaved changes?") Then
            Finish(False, EditOpt.m_Handler, EditOpt.m_ExEvent, EditExtOpeningAutoDimRequest.Close)
        End If
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditExtOpeningAutoDim Is Me Then
            ExtApp.thisApp.EditExtOpeningAutoDim = Nothing
        End If
    End Sub
End Class
End Namespace
