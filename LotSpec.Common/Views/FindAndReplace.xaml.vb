Imports System.Windows

Namespace Views
    ''' <summary>
    ''' Asks for the text to find in every option rule and its replacement; OK needs a non-empty
    ''' FindWhat.
    ''' </summary>
    Partial Public Class FindAndReplace
        Public Property FindWhat As String = ""
        Public Property ReplaceWith As String = ""

        ''' <summary>Bound once the caller has set the initial texts.</summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            DataContext = Me
        End Sub

        Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
            If String.IsNullOrEmpty(FindWhat) Then
                MessageBox.Show("Enter the text to find.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            If ReplaceWith Is Nothing Then ReplaceWith = ""
            DialogResult = True
        End Sub
    End Class
End Namespace
