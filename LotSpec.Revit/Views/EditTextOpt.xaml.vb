Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Edits the conditions of a text option (rule, prefix, text, suffix, replace). Modeless, its
''' buttons go to the EditTextOptHandler on EditOpt; modal (Option Browser), OK returns True and
''' the caller saves.
''' </summary>
Public Class EditTextOpt
    Public Property EditOpt As TextOpt
    ''' <summary>
    ''' The option as stored, to tell whether EditOpt holds unsaved changes.
    ''' </summary>
    Public Property OriginalOpt As TextOpt

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditTextOptRequest.RefreshLabels)
    End Sub

    Protected Overrides Function NewCond() As Object
        Return New TextOptCond(EditOpt, "")
    End Function

    Private Function Ready() As Boolean
        CommitEdits()
        Return RulesOk(EditOpt.Conditions.Select(Function(c) c.Rule))
    End Function

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditTextOptRequest.Save)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Finish(True, EditOpt.m_Handler, EditOpt.m_ExEvent, EditTextOptRequest.SaveAndClose)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        Dim changed = EditOpt.FindDuplicate(New List(Of TextOpt) From {OriginalOpt}, Nothing, Nothing) Is Nothing
        If Not changed OrElse Ask("Discard the unsaved changes?") Then Finish(False, EditOpt.m_Handler, EditOpt.m_ExEvent, EditTextOptRequest.Close)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditTextOpt Is Me Then
            ExtApp.thisApp.EditTextOpt = Nothing
        End If
    End Sub
End Class
End Namespace
