' Stand-in for the Revit API (Autodesk.Revit.DB: Curve, Line, Arc, curve intersection): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    Public MustInherit Class Curve
        Inherits GeometryObject

        ''' <summary>Revit's Application.ShortCurveTolerance in feet (about 0.78 mm).</summary>
        Friend Const ShortCurveTolerance As Double = 0.00256026455729167

        ''' <summary>The element or geometry reference of this curve, Nothing for a free curve
        ''' (settable in the stand-in, so tests can give instance geometry its references).</summary>
        Public Property Reference As Reference

        Public MustOverride ReadOnly Property IsBound As Boolean
        Public MustOverride Function GetEndPoint(index As Integer) As XYZ
        ''' <summary>A new curve without a reference.</summary>
        Public MustOverride Function CreateTransformed(transform As Transform) As Curve

        Friend Overrides Function TransformedBy(t As Transform) As GeometryObject
            Dim c As Curve = CreateTransformed(t)
            c.Reference = Reference
            Return c
        End Function

        ''' <summary>Lines only. Overlap with the meeting point when the curves cross; Disjoint (and
        ''' Nothing in resultArray) when they do not meet; for collinear lines Equal, Subset (this
        ''' lies within curve, or they only touch: then with that point), Superset, or Overlap with
        ''' the ends of the shared part.</summary>
        Public Function Intersect(curve As Curve, ByRef resultArray As IntersectionResultArray) As SetComparisonResult
            Dim a As Line = TryCast(Me, Line), b As Line = TryCast(curve, Line)
            If curve Is Nothing Then Throw New ArgumentNullException(NameOf(curve))
            If a Is Nothing OrElse b Is Nothing Then Throw New NotSupportedException("The Revit stand-in intersects lines only.")
            Dim points As New List(Of XYZ)
            Dim result As SetComparisonResult = Line.IntersectLines(a, b, points)
            resultArray = Nothing
            If points.Count > 0 Then
                resultArray = New IntersectionResultArray()
                For Each p In points
                    resultArray.Append(New IntersectionResult(p))
                Next
            End If
            Return result
        End Function
    End Class

    Public Class Line
        Inherits Curve

        Private Const Tol As Double = 0.000001
        Private ReadOnly _length As Double
        Private ReadOnly _bound As Boolean

        Private Sub New(origin As XYZ, direction As XYZ, length As Double, bound As Boolean)
            Me.Origin = origin
            Me.Direction = direction
            _length = length
            _bound = bound
        End Sub

        Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
            Dim len As Double = endpoint1.DistanceTo(endpoint2)
            If len < ShortCurveTolerance Then Throw New ArgumentException("Curve length is too small for Revit's tolerance.")
            Return New Line(endpoint1, (endpoint2 - endpoint1) / len, len, True)
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            If direction.GetLength() < 0.000000001 Then Throw New ArgumentException("The direction has zero length.", NameOf(direction))
            Return New Line(origin, direction.Normalize(), Double.PositiveInfinity, False)
        End Function

        ''' <summary>The start point of a bound line, or the given origin of an unbound one.</summary>
        Public ReadOnly Property Origin As XYZ
        ''' <summary>Unit vector from the start point towards the end point.</summary>
        Public ReadOnly Property Direction As XYZ

        Public Overrides ReadOnly Property IsBound As Boolean
            Get
                Return _bound
            End Get
        End Property

        Public Overrides Function GetEndPoint(index As Integer) As XYZ
            If Not _bound Then Throw New InvalidOperationException("The line is unbound.")
            If index = 0 Then Return Origin
            If index = 1 Then Return Origin + Direction * _length
            Throw New ArgumentOutOfRangeException(NameOf(index))
        End Function

        Public Overrides Function CreateTransformed(transform As Transform) As Curve
            If Not _bound Then Return CreateUnbound(transform.OfPoint(Origin), transform.OfVector(Direction))
            Dim p0 As XYZ = transform.OfPoint(GetEndPoint(0)), p1 As XYZ = transform.OfPoint(GetEndPoint(1))
            Return New Line(p0, (p1 - p0).Normalize(), p0.DistanceTo(p1), True)
        End Function

        Friend Shared Function IntersectLines(a As Line, b As Line, points As List(Of XYZ)) As SetComparisonResult
            Dim d As XYZ = a.Direction, e As XYZ = b.Direction
            Dim aLo As Double = If(a._bound, 0, Double.NegativeInfinity), aHi As Double = a._length
            If d.CrossProduct(e).GetLength() < 0.000000001 Then
                ' Parallel: disjoint unless collinear; then compare the parameter intervals along a.
                Dim qp As XYZ = b.Origin - a.Origin
                If (qp - d * qp.DotProduct(d)).GetLength() > Tol Then Return SetComparisonResult.Disjoint
                Dim bLo As Double = Double.NegativeInfinity, bHi As Double = Double.PositiveInfinity
                If b._bound Then
                    Dim s0 As Double = (b.GetEndPoint(0) - a.Origin).DotProduct(d), s1 As Double = (b.GetEndPoint(1) - a.Origin).DotProduct(d)
                    bLo = Math.Min(s0, s1)
                    bHi = Math.Max(s0, s1)
                End If
                Dim lo As Double = Math.Max(aLo, bLo), hi As Double = Math.Min(aHi, bHi)
                If hi < lo - Tol Then Return SetComparisonResult.Disjoint
                Dim aInB As Boolean = aLo >= bLo - Tol AndAlso aHi <= bHi + Tol
                Dim bInA As Boolean = bLo >= aLo - Tol AndAlso bHi <= aHi + Tol
                If aInB AndAlso bInA Then Return SetComparisonResult.Equal
                If hi - lo <= Tol Then
                    points.Add(a.Origin + d * lo)
                    Return SetComparisonResult.Subset
                End If
                If aInB Then Return SetComparisonResult.Subset
                If bInA Then Return SetComparisonResult.Superset
                points.Add(a.Origin + d * lo)
                points.Add(a.Origin + d * hi)
                Return SetComparisonResult.Overlap
            End If
            ' Closest points of the two carrier lines a.Origin + s d and b.Origin + t e.
            Dim w As XYZ = a.Origin - b.Origin
            Dim de As Double = d.DotProduct(e), dw As Double = d.DotProduct(w), ew As Double = e.DotProduct(w)
            Dim denom As Double = 1 - de * de
            Dim s As Double = (de * ew - dw) / denom, t As Double = (ew - de * dw) / denom
            Dim pa As XYZ = a.Origin + d * s
            If pa.DistanceTo(b.Origin + e * t) > Tol Then Return SetComparisonResult.Disjoint
            If a._bound AndAlso (s < -Tol OrElse s > a._length + Tol) Then Return SetComparisonResult.Disjoint
            If b._bound AndAlso (t < -Tol OrElse t > b._length + Tol) Then Return SetComparisonResult.Disjoint
            points.Add(pa)
            Return SetComparisonResult.Overlap
        End Function
    End Class

    ''' <summary>A circular arc through its two ends and a third point on it.</summary>
    Public Class Arc
        Inherits Curve

        Private ReadOnly _end0 As XYZ, _end1 As XYZ, _mid As XYZ

        Private Sub New(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ)
            _end0 = end0
            _end1 = end1
            _mid = pointOnArc
        End Sub

        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            If end0.DistanceTo(end1) < ShortCurveTolerance Then Throw New ArgumentException("Curve length is too small for Revit's tolerance.")
            If (end1 - end0).CrossProduct(pointOnArc - end0).GetLength() < 0.000000001 Then Throw New ArgumentException("The three points are collinear or coincide.")
            Return New Arc(end0, end1, pointOnArc)
        End Function

        Public Overrides ReadOnly Property IsBound As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function GetEndPoint(index As Integer) As XYZ
            If index = 0 Then Return _end0
            If index = 1 Then Return _end1
            Throw New ArgumentOutOfRangeException(NameOf(index))
        End Function

        Public Overrides Function CreateTransformed(transform As Transform) As Curve
            Return New Arc(transform.OfPoint(_end0), transform.OfPoint(_end1), transform.OfPoint(_mid))
        End Function
    End Class

    Public Enum SetComparisonResult
        Disjoint = 4
        Overlap = 8
        Subset = 16
        Superset = 32
        Equal = 64
    End Enum

    Public Class IntersectionResult
        Friend Sub New(point As XYZ)
            XYZPoint = point
        End Sub

        Public ReadOnly Property XYZPoint As XYZ
    End Class

    Public Class IntersectionResultArray
        Inherits ItemArray(Of IntersectionResult)
    End Class

End Namespace
