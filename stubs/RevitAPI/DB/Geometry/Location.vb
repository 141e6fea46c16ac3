' Stand-in for the Revit API (Autodesk.Revit.DB: Location, LocationPoint, LocationCurve): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    ''' <summary>Where an element is placed; ElementTransformUtils moves it through Element.TransformBy.</summary>
    Public MustInherit Class Location
        Friend MustOverride Function Copy() As Location
        Friend MustOverride Sub TransformBy(t As Transform)
    End Class

    Public Class LocationPoint
        Inherits Location

        ''' <summary>Stand-in constructor; rotation in radians about the Z axis.</summary>
        Public Sub New(point As XYZ, Optional rotation As Double = 0)
            Me.Point = point
            Me.Rotation = rotation
        End Sub

        Public Property Point As XYZ
        Public ReadOnly Property Rotation As Double

        Friend Overrides Function Copy() As Location
            Return New LocationPoint(Point, Rotation)
        End Function

        Friend Overrides Sub TransformBy(t As Transform)
            Point = t.OfPoint(Point)
            Dim facing As XYZ = t.OfVector(New XYZ(Math.Cos(Rotation), Math.Sin(Rotation), 0))
            _Rotation = Math.Atan2(facing.Y, facing.X)
        End Sub
    End Class

    Public Class LocationCurve
        Inherits Location

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(curve As Curve)
            Me.Curve = curve
        End Sub

        Public Property Curve As Curve

        ''' <summary>Curves do not change once made, so the copy shares the curve.</summary>
        Friend Overrides Function Copy() As Location
            Return New LocationCurve(Curve)
        End Function

        ''' <summary>Gives a copied element its own curve, referring to it instead of the original.</summary>
        Friend Sub ReferTo(owner As Element)
            If Curve?.Reference Is Nothing Then Return
            Curve = Curve.CreateTransformed(Transform.Identity)
            Curve.Reference = New Reference(owner)
        End Sub

        ''' <summary>Moves the curve; it keeps its reference (it is still the same element's curve).</summary>
        Friend Overrides Sub TransformBy(t As Transform)
            Curve = DirectCast(Curve.TransformedBy(t), Curve)
        End Sub
    End Class

End Namespace
