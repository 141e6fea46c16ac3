' WPF control code-behind that loads its XAML content and selects all of a text box's text on
' focus.
Imports System.Windows
Imports System.Windows.Controls

Namespace Views
''' <summary>
''' Interaction logic for AutoDimCtrl.xaml
''' </summary>
Partial Public Class AutoDimCtrl

    Public Sub New()
        Me.InitializeComponent()

    End Sub
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        ' DirectCast throws InvalidCastException unless the sender is a TextBox.
        Dim txtBox = DirectCast(sender, TextBox)
        txtBox.SelectAll()
    End Sub
End Class

End Namespace
