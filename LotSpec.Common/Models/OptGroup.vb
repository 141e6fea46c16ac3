Namespace Models
    ''' <summary>
    ''' A group of options in lotspec.xml; the solve window picks among its OptSels.
    ''' </summary>
    Public Class OptGroup
        Public Property Code As String
        Public Property Name As String
        Public Property OptSels As New List(Of OptSel)

        Public Sub New(code As String, name As String)
            Me.Code = code
            Me.Name = name
        End Sub

        ''' <summary>The group's options that are currently selected.</summary>
        Public Function GetSelOpts() As List(Of OptSel)
            Return OptSels.Where(Function(o) o.IsSelected).ToList()
        End Function
    End Class
End Namespace
