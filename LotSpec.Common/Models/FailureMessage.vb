Namespace Models
    ''' <summary>
    ''' One LotSpec entry of a solve log: where it happened (a stack trace, may be "") and what failed.
    ''' </summary>
    Public Class FailureMessage
        Public Property StackTrace As String
        Public Property Message As String

        Public Sub New(stackTrace As String, message As String)
            Me.StackTrace = stackTrace
            Me.Message = message
        End Sub
    End Class
End Namespace
