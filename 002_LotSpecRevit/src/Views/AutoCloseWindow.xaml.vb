Imports System.Windows

Namespace Views
Public Class AutoCloseWindow
    ''' <summary>
    ''' Closes three seconds after loading, through the same handler as the OK button.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        System.Threading.Thread.Sleep(3000)
        Button_Click(Nothing, Nothing)
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True 'this automatically calls this.Close();
        Me.Close()
    End Sub
End Class
End Namespace
