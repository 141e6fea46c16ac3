Namespace Models
''' <summary>
''' One solved copy (or preview) of a SolveHandler run: the file, the option codes, and the log
''' of what went wrong while it was solved. Views.SolveHistory lists them.
''' </summary>
Public Class SolveRecord
    Public Property Solved As Date = Date.Now
    Public Property FilePath As String
    Public Property Options As String
    Public Property Log As SolveLog

    Public ReadOnly Property Status As String
        Get
            Return If(Log.Failed OrElse Log.LotSpecFailureMessages.Count > 0, "Errors", "Solved")
        End Get
    End Property
End Class
End Namespace
