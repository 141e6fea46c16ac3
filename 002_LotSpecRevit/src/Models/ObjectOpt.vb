Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models

Namespace Models
''' <summary>
''' Object option: the solver keeps the element only when Rule holds ("Keep If Rule").
''' </summary>
Public Class ObjectOpt
    Inherits ObjectOptBase

    Public Property Rule As String = ""

    Public Function FindDuplicate(l As List(Of ObjectOpt), doc As Document, ps As ProjectSettings) As ObjectOpt
        Return FindDuplicateIn(l, doc, ps)
    End Function

    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        ' VB string equality treats Nothing as "", so an element without an option matches an
        ' empty rule.
        Return Rule = DirectCast(o, ObjectOpt).Rule
    End Function
End Class
End Namespace
