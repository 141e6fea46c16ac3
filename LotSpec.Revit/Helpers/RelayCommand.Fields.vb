Namespace Helpers
Partial Public Class RelayCommand
    ''' <summary>
    ''' Both delegates are read-only, so only this class's constructors can assign them.
    ''' </summary>
    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Predicate(Of Object)
End Class
End Namespace
