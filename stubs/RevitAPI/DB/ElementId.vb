' Stand-in for the Revit API (Autodesk.Revit.DB.ElementId, WorksetId, Category, CategoryNameMap,
' Categories, Settings): ids compare by value; categories live per document and are created on
' first use, with Id = ElementId(BuiltInCategory).
Namespace Autodesk.Revit.DB
    Public Class ElementId
        Public Shared ReadOnly Property InvalidElementId As New ElementId(-1)
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub

        Public Sub New(bip As BuiltInParameter)
            IntegerValue = bip
        End Sub

        Public Sub New(bic As BuiltInCategory)
            IntegerValue = bic
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ElementId AndAlso CType(obj, ElementId).IntegerValue = IntegerValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function

        Public Overrides Function ToString() As String
            Return IntegerValue.ToString()
        End Function

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.IntegerValue = b.IntegerValue
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator
    End Class

    Public Class WorksetId
        Public Shared ReadOnly Property InvalidWorksetId As New WorksetId(-1)
        Public ReadOnly Property IntegerValue As Integer

        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is WorksetId AndAlso CType(obj, WorksetId).IntegerValue = IntegerValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function
    End Class

    Public Class Category
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Category
        Public ReadOnly Property SubCategories As New CategoryNameMap

        Friend Sub New(id As ElementId, name As String, parent As Category)
            Me.Id = id
            Me.Name = name
            Me.Parent = parent
        End Sub

        Public Shared Function GetCategory(doc As Document, bic As BuiltInCategory) As Category
            Return GetCategory(doc, New ElementId(bic))
        End Function

        ''' <summary>Built-in categories are made on first use, named after the enum member without "OST_".</summary>
        Public Shared Function GetCategory(doc As Document, id As ElementId) As Category
            Dim cat As Category = Nothing
            If doc.Categories.TryGetValue(id.IntegerValue, cat) Then Return cat
            If Not [Enum].IsDefined(GetType(BuiltInCategory), id.IntegerValue) OrElse id.IntegerValue = -1 Then Return Nothing
            ' Names come from the enum member with "OST_" removed, so they can differ from Revit's
            ' display names: OST_CLines is named "CLines" here, while Revit calls that category
            ' Reference Planes.
            cat = New Category(id, CType(id.IntegerValue, BuiltInCategory).ToString().Replace("OST_", ""), Nothing)
            doc.Categories(id.IntegerValue) = cat
            Return cat
        End Function
    End Class

    ''' <summary>Categories by name; enumerating yields Category objects.</summary>
    Public Class CategoryNameMap
        Implements IEnumerable

        Friend ReadOnly Items As New SortedDictionary(Of String, Category)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.Values.GetEnumerator()
        End Function
    End Class

    ''' <summary>The document's top-level categories (those used so far).</summary>
    Public Class Categories
        Inherits CategoryNameMap

        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Friend Sub Refresh()
            Items.Clear()
            For Each c In doc.Categories.Values.Where(Function(x) x.Parent Is Nothing)
                Items(c.Name) = c
            Next
        End Sub
    End Class

    ''' <summary>The selected elements' categories handed to command availability checks.</summary>
    Public Class CategorySet
        Implements IEnumerable

        Private ReadOnly items As New List(Of Category)

        Public Function Insert(category As Category) As Boolean
            If items.Contains(category) Then Return False
            items.Add(category)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class Settings
        Private ReadOnly cats As Categories

        Friend Sub New(doc As Document)
            cats = New Categories(doc)
        End Sub

        Public ReadOnly Property Categories As Categories
            Get
                ' The list is rebuilt on every read from the categories made so far, so a category
                ' appears only after GetCategory has created it; in Revit the list holds the
                ' document's categories from the start.
                cats.Refresh()
                Return cats
            End Get
        End Property
    End Class
End Namespace
