' Stand-in for the Revit API (Autodesk.Revit.DB: geometry objects, Options, Reference, ReferenceArray): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    Public MustInherit Class GeometryObject
        ''' <summary>A copy moved by t (curves keep their reference).</summary>
        Friend MustOverride Function TransformedBy(t As Transform) As GeometryObject

        ''' <summary>The face, edge or curve among objects (also inside solids and instances) that
        ''' reference r points at; for Element.GetGeometryObjectFromReference.</summary>
        Friend Shared Function FindByReference(objects As IEnumerable(Of GeometryObject), r As Reference) As GeometryObject
            If r.Target IsNot Nothing Then Return r.Target
            For Each o In objects
                Dim found As GeometryObject = Nothing
                If TypeOf o Is Curve AndAlso r.SameAs(DirectCast(o, Curve).Reference) Then found = o
                If TypeOf o Is Face AndAlso r.SameAs(DirectCast(o, Face).Reference) Then found = o
                If TypeOf o Is Solid Then found = FindByReference(DirectCast(o, Solid).Faces, r)
                If TypeOf o Is GeometryInstance Then found = FindByReference(DirectCast(o, GeometryInstance).GetInstanceGeometry(), r)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>The geometry of an element, as Element.Geometry returns it.</summary>
    Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)

        Private ReadOnly _objects As List(Of GeometryObject)

        Public Sub New(objects As IEnumerable(Of GeometryObject))
            _objects = objects.ToList()
        End Sub

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Return New GeometryElement(_objects.Select(Function(o) o.TransformedBy(t)))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A family symbol's geometry placed by a transform.</summary>
    Public Class GeometryInstance
        Inherits GeometryObject

        Private ReadOnly _symbolGeometry As List(Of GeometryObject)

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(symbolGeometry As IEnumerable(Of GeometryObject), transform As Transform)
            _symbolGeometry = symbolGeometry.ToList()
            Me.Transform = transform
        End Sub

        Public ReadOnly Property Transform As Transform

        ''' <summary>The symbol geometry moved to the instance's place.</summary>
        Public Function GetInstanceGeometry() As GeometryElement
            Return New GeometryElement(_symbolGeometry.Select(Function(o) o.TransformedBy(Transform)))
        End Function

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Return New GeometryInstance(_symbolGeometry, t.Multiply(Transform))
        End Function
    End Class

    Public Class Solid
        Inherits GeometryObject

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(ParamArray faces As Face())
            Me.Faces = faces.ToList()
        End Sub

        Public ReadOnly Property Faces As List(Of Face)

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Return New Solid(Faces.Select(Function(f) DirectCast(f.TransformedBy(t), Face)).ToArray())
        End Function
    End Class

    Public Class Face
        Inherits GeometryObject

        ''' <summary>Stand-in constructor: a face bounded by one loop of curves.</summary>
        Public Sub New(ParamArray edgeLoop As Curve())
            If edgeLoop.Length > 0 Then
                Dim loop1 As New EdgeArray()
                For Each c In edgeLoop
                    loop1.Append(New Edge(c))
                Next
                EdgeLoops.Append(loop1)
            End If
        End Sub

        Public ReadOnly Property EdgeLoops As New EdgeArrayArray()
        ''' <summary>Settable in the stand-in; HostObjectUtils.GetSideFaces assigns one when empty.</summary>
        Public Property Reference As Reference
        ''' <summary>Stand-in: which side of its host (wall) this face is, for HostObjectUtils.GetSideFaces.</summary>
        Public Property Side As ShellLayerType?

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Dim f As New Face() With {.Reference = Reference, .Side = Side}
            For Each lp As EdgeArray In EdgeLoops
                Dim copy As New EdgeArray()
                For Each e As Edge In lp
                    copy.Append(DirectCast(e.TransformedBy(t), Edge))
                Next
                f.EdgeLoops.Append(copy)
            Next
            Return f
        End Function
    End Class

    Public Class Edge
        Inherits GeometryObject

        Private ReadOnly _curve As Curve

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(curve As Curve)
            _curve = curve
        End Sub

        Public Function AsCurve() As Curve
            Return _curve
        End Function

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Return New Edge(DirectCast(_curve.TransformedBy(t), Curve))
        End Function
    End Class

    Public Class EdgeArray
        Inherits ItemArray(Of Edge)
    End Class

    Public Class EdgeArrayArray
        Inherits ItemArray(Of EdgeArray)
    End Class

    ''' <summary>What Element.Geometry should return.</summary>
    Public Class Options
        Public Property ComputeReferences As Boolean
        Public Property IncludeNonVisibleObjects As Boolean
        Public Property View As View
    End Class

    ''' <summary>A reference to an element or to a piece of its geometry. Its stable
    ''' representation is the element's UniqueId, followed for geometry by ":" and a suffix.</summary>
    Public Class Reference
        Private ReadOnly _suffix As String
        ''' <summary>The geometry object this reference was made for, if known.</summary>
        Friend ReadOnly Target As GeometryObject

        Public Sub New(element As Element)
            Me.New(element.Id, "", Nothing)
        End Sub

        Friend Sub New(elementId As ElementId, suffix As String, target As GeometryObject)
            Me.ElementId = elementId
            _suffix = suffix
            Me.Target = target
        End Sub

        Public ReadOnly Property ElementId As ElementId

        Public Function ConvertToStableRepresentation(document As Document) As String
            Dim e As Element = document.GetElement(ElementId)
            If e Is Nothing Then Throw New ArgumentException("The reference does not belong to this document.", NameOf(document))
            Return If(_suffix = "", e.UniqueId, e.UniqueId & ":" & _suffix)
        End Function

        ''' <summary>Parses "uniqueId" or "uniqueId:..." of an element in the document.</summary>
        Public Shared Function ParseFromStableRepresentation(document As Document, representation As String) As Reference
            If String.IsNullOrEmpty(representation) Then Throw New ArgumentException("The representation is empty.", NameOf(representation))
            Dim i As Integer = representation.IndexOf(":"c)
            Dim uid As String = If(i < 0, representation, representation.Substring(0, i))
            Dim e As Element = document.GetElement(uid)
            If e Is Nothing Then Throw New ArgumentException("No element has the unique id " & uid & ".", NameOf(representation))
            Return New Reference(e.Id, If(i < 0, "", representation.Substring(i + 1)), Nothing)
        End Function

        ''' <summary>Same element and same geometry suffix.</summary>
        Friend Function SameAs(other As Reference) As Boolean
            Return other IsNot Nothing AndAlso other.ElementId = ElementId AndAlso other._suffix = _suffix
        End Function
    End Class

    Public Class ReferenceArray
        Inherits ItemArray(Of Reference)
    End Class

    ''' <summary>Stand-in base of Revit's ...Array classes: an indexed, enumerable list.</summary>
    Public MustInherit Class ItemArray(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _items As New List(Of T)

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Sub Append(item As T)
            _items.Add(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
