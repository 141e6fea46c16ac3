Imports System.Windows
Imports Autodesk.Revit.UI

Namespace Views
''' <summary>
''' Runs a chosen Dynamo graph on the active model through its DynomiteHandler.
''' </summary>
Public Class Dynomite
    Public m_Handler As DynomiteHandler
    Public m_ExEvent As ExternalEvent

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "Dynamo graphs (*.dyn)|*.dyn", .FileName = tbPath.Text}
        If dlg.ShowDialog(Me) = True Then tbPath.Text = dlg.FileName
    End Sub

    Private Sub Run_Click(sender As Object, e As RoutedEventArgs)
        ' The path is read at click time; the graph runs later, when Revit calls the handler
        ' through the external event.
        m_Handler.DynamoPath = tbPath.Text
        ' Replaced on every run; any Result other than Succeeded is shown as a failure.
        m_Handler.Finished = Sub(r) tbStatus.Text = If(r = Result.Succeeded, "Graph run.", "The graph could not be run.")
        ' Stays until the handler calls Finished.
        tbStatus.Text = "Running..."
        m_ExEvent.Raise()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
