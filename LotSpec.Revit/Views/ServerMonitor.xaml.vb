Imports System.IO
Imports System.Windows
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' The dispatch queue's jobs (the DispatchQueueFolder app setting) as the solve server reads them;
''' Refresh reads the folder again.
''' </summary>
Public Class ServerMonitor
    Public Property QueueFolder As String = SettingTools.GetAppSetting("DispatchQueueFolder")
    Public Property Jobs As New ObservableCollection(Of DispatchNote)

    Public Sub New()
        InitializeComponent()
        DataContext = Me
        RefreshJobs()
    End Sub

    Private Sub RefreshJobs()
        Jobs.Clear()
        If Not Directory.Exists(QueueFolder) Then Return
        For Each note In DispatchTools.GetDispatchNotes(New DirectoryInfo(QueueFolder))
            Jobs.Add(note)
        Next
    End Sub

    Private Sub Refresh_Click(sender As Object, e As RoutedEventArgs)
        RefreshJobs()
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ExtApp.thisApp.ServerMonitor = Nothing
    End Sub
End Class
End Namespace
