Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Progress of a project solve, or of a preview (no solve file) that may be limited to scope
''' boxes. Raises its SolveHandler once shown.
''' </summary>
Public Class SolveProjectProgress
    Public m_Handler As SolveHandler
    Public m_ExEvent As ExternalEvent
    Private ReadOnly choices As Action(Of SolveHandler)
    Private ReadOnly isPreview As Boolean
    Private progress As SolveProgress

    Public Sub New(lspecFile As String, solveFilePath As String, optSels As List(Of OptSel), exportIFC As Boolean, exportXray As Boolean,
                   mirror As Boolean, execRoutines As Boolean, scopeBoxOpts As List(Of ScopeBoxOpt))
        InitializeComponent()
        progress = New SolveProgress(Me, lbLog, btnFailures, btnClose)
        isPreview = String.IsNullOrEmpty(solveFilePath)
        If isPreview Then Title = If(scopeBoxOpts Is Nothing, "LotSpec - Preview Solve", "LotSpec - Partial Solve")
        choices = Sub(h)
                      h.lspecFile = lspecFile
                      h.SolveFilePath = solveFilePath
                      h.OptSels = optSels
                      h.ExportIFC = exportIFC
                      h.ExportXray = exportXray
                      h.Mirror = mirror
                      h.ExecRoutines = execRoutines
                      h.ScopeBoxOpts = scopeBoxOpts
                  End Sub
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        choices(m_Handler)
        progress.Start(m_Handler, m_ExEvent, If(isPreview, SolveRequest.PreviewSolve, SolveRequest.SolveProject))
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = progress.Running
    End Sub

    ''' <summary>A preview replaces the field, so only the window it still names clears it.</summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        If ExtApp.thisApp.SolveProjectProgress Is Me Then ExtApp.thisApp.SolveProjectProgress = Nothing
    End Sub

    Private Sub Failures_Click(sender As Object, e As RoutedEventArgs)
        progress.ShowFailures()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
