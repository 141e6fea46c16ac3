Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Edits the rule of an object option shared by EditOpt.Elems. Modeless, its buttons go to
''' EditObjectOptHandler; modal (Option Browser), OK returns True and the caller saves.
''' </summary>
Public Class EditObjectOpt
    Public m_Handler As EditObjectOptHandler
    Public m_ExEvent As ExternalEvent
    Public Property EditOpt As ObjectOpt
    ''' <summary>
    ''' The option as stored, to tell whether EditOpt holds unsaved changes.
    ''' </summary>
    Public Property OriginalOpt As ObjectOpt

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Raise(m_Handler, m_ExEvent, EditObjectOptRequest.RefreshLabels)
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If RulesOk({EditOpt.Rule}) Then Raise(m_Handler, m_ExEvent, EditObjectOptRequest.Save)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If RulesOk({EditOpt.Rule}) Then Finish(True, m_Handler, m_ExEvent, EditObjectOptRequest.SaveAndClose)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Dim changed = EditOpt.FindDuplicate(New List(Of ObjectOpt) From {OriginalOpt}, Nothing, Nothing) Is Nothing
        If Not changed OrElse Ask("Discard the unsaved changes?") Then Finish(False, m_Handler, m_ExEvent, EditObjectOptRequest.Close)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditObjectOpt Is Me Then
            ExtApp.thisApp.EditObjectOpt = Nothing
        End If
    End Sub
End Class
End Namespace
