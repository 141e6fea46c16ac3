Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Progress of solving project files for each of several option sets. Raises its SolveHandler
''' once shown.
''' </summary>
Public Class SolveOptionSetsProgress
    Public m_Handler As SolveHandler
    Public m_ExEvent As ExternalEvent
    Private ReadOnly choices As Action(Of SolveHandler)
    Private progress As SolveProgress

    Public Sub New(lspecFile As String, optSets As List(Of OptSet), projectFiles As List(Of ProjectFile), exportViews As List(Of ViewModel),
                   exportFBX As Boolean, exportIFC As Boolean, exportXray As Boolean, mirror As Boolean, execRoutines As Boolean)
        InitializeComponent()
        progress = New SolveProgress(Me, lbLog, btnFailures, btnClose)
        choices = Sub(h)
                      h.lspecFile = lspecFile
                      h.OptSets = optSets
                      h.ProjectFiles = projectFiles
                      h.ExportViews = exportViews
                      h.ExportFBX = exportFBX
                      h.ExportIFC = exportIFC
                      h.ExportXray = exportXray
                      h.Mirror = mirror
                      h.ExecRoutines = execRoutines
                  End Sub
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        choices(m_Handler)
        progress.Start(m_Handler, m_ExEvent, SolveRequest.SolveOptionSets)
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = progress.Running
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ExtApp.thisApp.SolveOptionSetsProgress = Nothing
    End Sub

    Private Sub Failures_Click(sender As Object, e As RoutedEventArgs)
        progress.ShowFailures()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
