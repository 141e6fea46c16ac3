Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Progress of solving several project files for one selection of options. Raises its
''' SolveHandler once shown.
''' </summary>
Public Class SolveMultipleProjectsProgress
    Public m_Handler As SolveHandler
    Public m_ExEvent As ExternalEvent
    Private ReadOnly choices As Action(Of SolveHandler)
    Private progress As SolveProgress

    Public Sub New(lspecFile As String, optSels As List(Of OptSel), projectFiles As List(Of ProjectFile), exportFBX As Boolean,
                   exportIFC As Boolean, exportXray As Boolean, mirror As Boolean, execRoutines As Boolean)
        InitializeComponent()
        progress = New SolveProgress(Me, lbLog, btnFailures, btnClose)
        choices = Sub(h)
                      h.lspecFile = lspecFile
                      h.OptSels = optSels
                      h.ProjectFiles = projectFiles
                      h.ExportFBX = exportFBX
                      h.ExportIFC = exportIFC
                      h.ExportXray = exportXray
                      h.Mirror = mirror
                      h.ExecRoutines = execRoutines
                  End Sub
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        choices(m_Handler)
        progress.Start(m_Handler, m_ExEvent, SolveRequest.SolveMultipleProjects)
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = progress.Running
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ExtApp.thisApp.SolveMultipleProjectsProgress = Nothing
    End Sub

    Private Sub Failures_Click(sender As Object, e As RoutedEventArgs)
        progress.ShowFailures()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
