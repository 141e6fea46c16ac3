Imports System.Windows

Namespace Views
    ''' <summary>
    ''' Where a cloud model's LotSpec files live: the workspace (an app setting) and the project
    ''' folder in it (a project setting). EditCloudModelSettings loads and saves them.
    ''' </summary>
    Partial Public Class CloudModelSettings
        Public Property WorkspaceLocation As String = ""
        Public Property ProjectFolder As String = ""

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            DataContext = Me
        End Sub

        Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class
End Namespace
