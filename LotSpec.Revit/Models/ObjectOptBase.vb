Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models

Namespace Models
''' <summary>
''' Base of the options stored on single elements. Elem is the element the option was read from;
''' Elems holds every element that shares the option (filled by the grouping loops and saved
''' together by ProjectTools.Save*Options).
''' </summary>
Public MustInherit Class ObjectOptBase
    Public Property Elem As Element
    Public Property Elems As New ObservableCollection(Of Element)

    ''' <summary>
    ''' True when o stores the same option (rule and every condition, in order).
    ''' </summary>
    Protected MustOverride Function SameAs(o As ObjectOptBase) As Boolean

    ''' <summary>
    ''' The first option in l that stores the same option. Given doc and ps (label grouping), it
    ''' must also hold an element close enough to Elem to share one label.
    ''' </summary>
    Public Function FindDuplicate(Of T As ObjectOptBase)(l As List(Of T), doc As Document, ps As ProjectSettings) As T
        For Each o In l
            If Not SameAs(o) Then Continue For
            If doc Is Nothing OrElse ps Is Nothing Then Return o
            Dim others As IEnumerable(Of Element) = o.Elems
            If o.Elems.Count = 0 Then others = {o.Elem}
            If others.Any(Function(e) IsNear(doc, ps, e)) Then Return o
        Next
        Return Nothing
    End Function

    Private Function IsNear(doc As Document, ps As ProjectSettings, e As Element) As Boolean
        ' GroupInPlaceOptionLabels measures bounding boxes in the active view, so both need one.
        If Elem.get_BoundingBox(doc.ActiveView) Is Nothing OrElse e.get_BoundingBox(doc.ActiveView) Is Nothing Then Return False
        Return ProjectTools.GroupInPlaceOptionLabels(doc, ps, Elem, e)
    End Function

    Protected Shared Function IdOf(id As ElementId) As Integer
        Return If(id Is Nothing, -1, id.IntegerValue)
    End Function

    Protected Shared Function IdOf(e As Element) As Integer
        Return If(e Is Nothing, -1, e.Id.IntegerValue)
    End Function

    Protected Shared Function CategoryIdOf(e As Element) As Integer
        Return If(e Is Nothing OrElse e.Category Is Nothing, -1, e.Category.Id.IntegerValue)
    End Function

    Protected Shared Function SameItems(Of C)(a As IList(Of C), b As IList(Of C), same As Func(Of C, C, Boolean)) As Boolean
        If a.Count <> b.Count Then Return False
        For i = 0 To a.Count - 1
            If Not same(a(i), b(i)) Then Return False
        Next
        Return True
    End Function
End Class
End Namespace
