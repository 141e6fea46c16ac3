Imports System.Windows

Namespace Views
Public Class AutoCloseWindow
    ''' <summary>
    ''' Closes three seconds after loading, through the same handler as the OK button, unless
    ''' that button has closed it already. The wait does not hold up the window's thread.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Await System.Threading.Tasks.Task.Delay(3000)
        If IsVisible Then Button_Click(Nothing, Nothing)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True 'this automatically calls this.Close();
        Me.Close()
    End Sub
End Class
End Namespace
