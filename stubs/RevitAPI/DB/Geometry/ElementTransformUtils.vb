' Stand-in for the Revit API (Autodesk.Revit.DB: ElementTransformUtils, HostObjectUtils): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    ''' <summary>Copies, moves, rotates and mirrors elements; each element moves through Element.TransformBy.</summary>
    Public Class ElementTransformUtils

        Public Shared Function CopyElements(document As Document, elementsToCopy As ICollection(Of ElementId), translation As XYZ) As ICollection(Of ElementId)
            Return CopyInto(document, elementsToCopy, document, Transform.CreateTranslation(translation))
        End Function

        ''' <summary>Copies between documents (or within one), placing the copies by transform.</summary>
        Public Shared Function CopyElements(sourceDocument As Document, elementsToCopy As ICollection(Of ElementId), destinationDocument As Document, transform As Transform, options As CopyPasteOptions) As ICollection(Of ElementId)
            Return CopyInto(sourceDocument, elementsToCopy, destinationDocument, If(transform, Transform.Identity))
        End Function

        Public Shared Sub MoveElements(document As Document, elementsToMove As ICollection(Of ElementId), translation As XYZ)
            TransformAll(document, elementsToMove, Transform.CreateTranslation(translation))
        End Sub

        ''' <summary>Rotates by angle radians (counter-clockwise looking down the axis) about the axis line.</summary>
        Public Shared Sub RotateElements(document As Document, elementsToRotate As ICollection(Of ElementId), axis As Line, angle As Double)
            TransformAll(document, elementsToRotate, Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin))
        End Sub

        ''' <summary>Mirrors the elements, or mirrored copies of them; returns the copies' ids (empty when not copying).</summary>
        Public Shared Function MirrorElements(document As Document, elementsToMirror As ICollection(Of ElementId), plane As Plane, mirrorCopies As Boolean) As IList(Of ElementId)
            Dim reflection As Transform = Transform.CreateReflection(plane)
            If mirrorCopies Then Return CopyInto(document, elementsToMirror, document, reflection)
            TransformAll(document, elementsToMirror, reflection)
            Return New List(Of ElementId)
        End Function

        ''' <summary>Types, views and missing elements cannot be mirrored.</summary>
        Public Shared Function CanMirrorElement(document As Document, elementId As ElementId) As Boolean
            Dim e As Element = document.GetElement(elementId)
            Return e IsNot Nothing AndAlso Not TypeOf e Is ElementType AndAlso Not TypeOf e Is View
        End Function

        Private Shared Function Resolve(document As Document, ids As ICollection(Of ElementId)) As List(Of Element)
            If ids Is Nothing OrElse ids.Count = 0 Then Throw New ArgumentException("No elements are given.", NameOf(ids))
            Return ids.Select(Function(id)
                                  Dim e As Element = document.GetElement(id)
                                  If e Is Nothing Then Throw New ArgumentException("Element " & id.IntegerValue & " is not in the document.")
                                  Return e
                              End Function).ToList()
        End Function

        Private Shared Sub TransformAll(document As Document, ids As ICollection(Of ElementId), t As Transform)
            document.EnsureModifiable()
            For Each e In Resolve(document, ids)
                e.TransformBy(t)
            Next
        End Sub

        Private Shared Function CopyInto(source As Document, ids As ICollection(Of ElementId), target As Document, t As Transform) As List(Of ElementId)
            target.EnsureModifiable()
            Dim copies As New List(Of ElementId)
            For Each e In Resolve(source, ids)
                Dim copy As Element = e.CopyTo(target)
                copies.Add(target.AddElement(copy))
                TryCast(copy.Location, LocationCurve)?.ReferTo(copy)
                copy.TransformBy(t)
            Next
            Return copies
        End Function
    End Class

    ''' <summary>Options for copying between documents (the add-in passes Nothing).</summary>
    Public Class CopyPasteOptions
    End Class

    Public Enum ShellLayerType
        Interior = 0
        Exterior = 1
    End Enum

    Public Class HostObjectUtils
        ''' <summary>References to the host's faces on the given side: the faces of its solids whose
        ''' (stand-in) Face.Side is that side. A face without a reference gets one here.</summary>
        Public Shared Function GetSideFaces(hostObject As HostObject, side As ShellLayerType) As IList(Of Reference)
            Dim refs As New List(Of Reference)
            Dim geometry As GeometryElement = hostObject.Geometry(New Options() With {.ComputeReferences = True})
            If geometry Is Nothing Then Return refs
            Dim faces As List(Of Face) = geometry.OfType(Of Solid)().SelectMany(Function(s) s.Faces).ToList()
            For i As Integer = 0 To faces.Count - 1
                Dim f As Face = faces(i)
                If f.Side Is Nothing OrElse f.Side.Value <> side Then Continue For
                If f.Reference Is Nothing Then f.Reference = New Reference(hostObject.Id, i & ":SURFACE", f)
                refs.Add(f.Reference)
            Next
            Return refs
        End Function
    End Class

End Namespace
