Namespace Models
''' <summary>
''' Object option: the solver keeps the element only when Rule holds ("Keep If Rule").
''' </summary>
Public Class ObjectOpt
    Inherits ObjectOptBase

    Public Property Rule As String = ""

    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        ' VB string equality treats Nothing as "", so an element without an option matches an
        ' empty rule.
        Return Rule = DirectCast(o, ObjectOpt).Rule
    End Function
End Class
End Namespace
