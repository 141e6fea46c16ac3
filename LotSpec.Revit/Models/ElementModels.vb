Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' A workset with its workset option rule ("" when it has none); ProjectTools.GetWorksets fills
''' the rules from the project information.
''' </summary>
Public Class WorksetModel
    Public Property Workset As Workset
    Public Property Rule As String = ""

    Public Sub New(doc As Document, ws As Workset)
        Workset = ws
    End Sub
End Class

''' <summary>
''' A category in a checked list; New(Nothing, ...) is the "none" entry.
''' </summary>
Public Class CategoryModel
    Public Property Category As Category
    Public Property IsChecked As Boolean

    Public Sub New(c As Category, isChecked As Boolean)
        Category = c
        Me.IsChecked = isChecked
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return If(Category Is Nothing, "<None>", Category.Name)
        End Get
    End Property
End Class

''' <summary>
''' An element in a pick list; New() is the blank entry.
''' </summary>
Public Class ElementModel
    Public Property Element As Element

    Public Sub New()
    End Sub

    Public Sub New(elem As Element)
        Element = elem
    End Sub

    Public ReadOnly Property ElementName As String
        Get
            Return If(Element Is Nothing, "<None>", Element.Name)
        End Get
    End Property
End Class

Public Class FileModel
    Public Property FilePath As String
End Class
End Namespace
