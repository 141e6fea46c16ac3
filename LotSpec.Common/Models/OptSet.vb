Namespace Models
    ''' <summary>
    ''' A named set of options from lotspec.xml (for example one lot type). Code is "" by default
    ''' because callers sort and compare by it.
    ''' </summary>
    Public Class OptSet
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property OptSels As New ObservableCollection(Of OptSel)

        Public Sub New()
        End Sub

        Public Sub New(code As String, name As String)
            Me.Code = code
            Me.Name = name
        End Sub
    End Class
End Namespace
