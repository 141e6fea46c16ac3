Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' What the three solve progress windows share: once shown they hand the SolveHandler its
''' request and raise it, list its progress lines, and when it is done let the user close the
''' window and see the Revit failure messages.
''' </summary>
Friend Class SolveProgress
    Private ReadOnly w As Window
    Private ReadOnly lbLog As ListBox
    Private ReadOnly btnFailures As Button
    Private ReadOnly btnClose As Button
    Private ReadOnly failures As New List(Of FailureMessageModel)
    ''' <summary>True from the raise until the handler is done; the window cannot close meanwhile.</summary>
    Public Running As Boolean

    Public Sub New(w As Window, lbLog As ListBox, btnFailures As Button, btnClose As Button)
        Me.w = w
        Me.lbLog = lbLog
        Me.btnFailures = btnFailures
        Me.btnClose = btnClose
    End Sub

    Public Sub Start(h As SolveHandler, ev As ExternalEvent, request As SolveRequest)
        Running = True
        h.request = request
        h.Progress = AddressOf Report
        h.Finished = AddressOf Done
        If ev.Raise() <> ExternalEventRequest.Accepted Then
            Report("Revit did not accept the solve request.")
            Done(New List(Of SolveRecord))
        End If
    End Sub

    ''' <summary>Adds a line and lets the window repaint while Revit is busy solving.</summary>
    Private Sub Report(msg As String)
        lbLog.Items.Add(msg)
        lbLog.ScrollIntoView(msg)
        ' A call at Background priority runs only after the pending rendering has been processed.
        w.Dispatcher.Invoke(New Action(AddressOf lbLog.UpdateLayout), DispatcherPriority.Background)
    End Sub

    Private Sub Done(records As List(Of SolveRecord))
        failures.AddRange(records.SelectMany(Function(r) r.Log.RevitFailureMessages))
        Report("Finished: " & records.Count & " solve(s), " & records.Where(Function(r) r.Status <> "Solved").Count & " with errors.")
        Running = False
        btnClose.IsEnabled = True
        btnFailures.IsEnabled = failures.Count > 0
    End Sub

    Public Sub ShowFailures()
        Dim log As New FailureMessageLog(failures) With {.Owner = w}
        log.ShowDialog()
    End Sub
End Class
End Namespace
