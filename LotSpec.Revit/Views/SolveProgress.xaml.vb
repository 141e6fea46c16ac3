Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' The window of the three solve progress windows: once shown it hands the SolveHandler its
''' choices and request and raises it, lists its progress lines, and when it is done lets the user
''' close the window and see the Revit failure messages.
''' </summary>
Public Class SolveProgress
    Public m_Handler As SolveHandler
    Public m_ExEvent As ExternalEvent
    Private ReadOnly request As SolveRequest
    Private ReadOnly choices As Action(Of SolveHandler)
    Private ReadOnly failures As New List(Of FailureMessageModel)
    ''' <summary>True from the raise until the handler is done; the window cannot close meanwhile.</summary>
    Public Running As Boolean

    Protected Sub New(title As String, request As SolveRequest, choices As Action(Of SolveHandler))
        InitializeComponent()
        Me.Title = title
        Me.request = request
        Me.choices = choices
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        Running = True
        choices(m_Handler)
        m_Handler.request = request
        m_Handler.Progress = AddressOf Report
        m_Handler.Finished = AddressOf Done
        If m_ExEvent.Raise() <> ExternalEventRequest.Accepted Then
            Report("Revit did not accept the solve request.")
            Done(New List(Of SolveRecord))
        End If
    End Sub

    ''' <summary>Adds a line and lets the window repaint while Revit is busy solving.</summary>
    Private Sub Report(msg As String)
        lbLog.Items.Add(msg)
        lbLog.ScrollIntoView(msg)
        ' A call at Background priority runs only after the pending rendering has been processed.
        Dispatcher.Invoke(New Action(AddressOf lbLog.UpdateLayout), DispatcherPriority.Background)
    End Sub

    Private Sub Done(records As List(Of SolveRecord))
        failures.AddRange(records.SelectMany(Function(r) r.Log.RevitFailureMessages))
        Report("Finished: " & records.Count & " solve(s), " & records.Where(Function(r) r.Status <> "Solved").Count & " with errors.")
        Running = False
        btnClose.IsEnabled = True
        btnFailures.IsEnabled = failures.Count > 0
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        e.Cancel = Running
    End Sub

    Private Sub Failures_Click(sender As Object, e As RoutedEventArgs)
        Dim log As New FailureMessageLog(failures) With {.Owner = Me}
        log.ShowDialog()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class

''' <summary>
''' Progress of a project solve, or of a preview (no solve file) that may be limited to scope boxes.
''' </summary>
Public Class SolveProjectProgress
    Inherits SolveProgress

    Public Sub New(lspecFile As String, solveFilePath As String, optSels As List(Of OptSel), exportIFC As Boolean, exportXray As Boolean,
                   mirror As Boolean, execRoutines As Boolean, scopeBoxOpts As List(Of ScopeBoxOpt))
        MyBase.New(If(Not String.IsNullOrEmpty(solveFilePath), "LotSpec - Solve Project", If(scopeBoxOpts Is Nothing, "LotSpec - Preview Solve", "LotSpec - Partial Solve")),
                   If(String.IsNullOrEmpty(solveFilePath), SolveRequest.PreviewSolve, SolveRequest.SolveProject),
                   Sub(h)
                       h.lspecFile = lspecFile
                       h.SolveFilePath = solveFilePath
                       h.OptSels = optSels
                       h.ExportIFC = exportIFC
                       h.ExportXray = exportXray
                       h.Mirror = mirror
                       h.ExecRoutines = execRoutines
                       h.ScopeBoxOpts = scopeBoxOpts
                   End Sub)
    End Sub

    ''' <summary>A preview replaces the field, so only the window it still names clears it.</summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp.SolveProjectProgress Is Me Then ExtApp.thisApp.SolveProjectProgress = Nothing
    End Sub
End Class

''' <summary>Progress of solving several project files for one selection of options.</summary>
Public Class SolveMultipleProjectsProgress
    Inherits SolveProgress

    Public Sub New(lspecFile As String, optSels As List(Of OptSel), projectFiles As List(Of ProjectFile), exportFBX As Boolean,
                   exportIFC As Boolean, exportXray As Boolean, mirror As Boolean, execRoutines As Boolean)
        MyBase.New("LotSpec - Solve Multiple Projects", SolveRequest.SolveMultipleProjects,
                   Sub(h)
                       h.lspecFile = lspecFile
                       h.OptSels = optSels
                       h.ProjectFiles = projectFiles
                       h.ExportFBX = exportFBX
                       h.ExportIFC = exportIFC
                       h.ExportXray = exportXray
                       h.Mirror = mirror
                       h.ExecRoutines = execRoutines
                   End Sub)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp.SolveMultipleProjectsProgress Is Me Then ExtApp.thisApp.SolveMultipleProjectsProgress = Nothing
    End Sub
End Class

''' <summary>Progress of solving project files for each of several option sets.</summary>
Public Class SolveOptionSetsProgress
    Inherits SolveProgress

    Public Sub New(lspecFile As String, optSets As List(Of OptSet), projectFiles As List(Of ProjectFile), exportViews As List(Of ViewModel),
                   exportFBX As Boolean, exportIFC As Boolean, exportXray As Boolean, mirror As Boolean, execRoutines As Boolean)
        MyBase.New("LotSpec - Solve Option Sets", SolveRequest.SolveOptionSets,
                   Sub(h)
                       h.lspecFile = lspecFile
                       h.OptSets = optSets
                       h.ProjectFiles = projectFiles
                       h.ExportViews = exportViews
                       h.ExportFBX = exportFBX
                       h.ExportIFC = exportIFC
                       h.ExportXray = exportXray
                       h.Mirror = mirror
                       h.ExecRoutines = execRoutines
                   End Sub)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp.SolveOptionSetsProgress Is Me Then ExtApp.thisApp.SolveOptionSetsProgress = Nothing
    End Sub
End Class
End Namespace
