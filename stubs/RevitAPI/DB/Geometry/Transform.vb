' Stand-in for the Revit API (Autodesk.Revit.DB: Transform, Plane, BoundingBoxXYZ): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    ''' <summary>An affine transform: p' = Origin + p.X * BasisX + p.Y * BasisY + p.Z * BasisZ.</summary>
    Public Class Transform
        Public Property Origin As XYZ = XYZ.Zero
        Public Property BasisX As XYZ = XYZ.BasisX
        Public Property BasisY As XYZ = XYZ.BasisY
        Public Property BasisZ As XYZ = XYZ.BasisZ

        ''' <summary>
        ''' No constructor is public here, so a Transform cannot be made or copied with New. Revit's
        ''' Transform has a public constructor that copies another transform.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform()
            End Get
        End Property

        Public Shared Function CreateTranslation(vector As XYZ) As Transform
            ' A null vector is stored without a check and fails only when the transform is
            ' applied. Revit throws ArgumentNullException here.
            Return New Transform() With {.Origin = vector}
        End Function

        ''' <summary>Rotation by angle radians (right hand) about the axis through origin.</summary>
        Public Shared Function CreateRotationAtPoint(axis As XYZ, angle As Double, origin As XYZ) As Transform
            Dim u As XYZ = axis.Normalize()
            If u.GetLength() = 0 Then Throw New ArgumentException("The axis has zero length.", NameOf(axis))
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim rot = Function(v As XYZ) v * c + u.CrossProduct(v) * s + u * (u.DotProduct(v) * (1 - c))
            Return New Transform() With {.BasisX = rot(XYZ.BasisX), .BasisY = rot(XYZ.BasisY), .BasisZ = rot(XYZ.BasisZ),
                                         .Origin = origin - rot(origin)}
        End Function

        ''' <summary>Reflection in the plane: p' = p - 2((p - o)·n)n.</summary>
        Public Shared Function CreateReflection(plane As Plane) As Transform
            Dim n As XYZ = plane.Normal
            Dim refl = Function(v As XYZ) v - n * (2 * v.DotProduct(n))
            Return New Transform() With {.BasisX = refl(XYZ.BasisX), .BasisY = refl(XYZ.BasisY), .BasisZ = refl(XYZ.BasisZ),
                                         .Origin = n * (2 * plane.Origin.DotProduct(n))}
        End Function

        Public Function OfVector(vec As XYZ) As XYZ
            Return BasisX * vec.X + BasisY * vec.Y + BasisZ * vec.Z
        End Function

        Public Function OfPoint(point As XYZ) As XYZ
            Return Origin + OfVector(point)
        End Function

        ''' <summary>This transform applied after the right one.</summary>
        Public Function Multiply(right As Transform) As Transform
            Return New Transform() With {.BasisX = OfVector(right.BasisX), .BasisY = OfVector(right.BasisY), .BasisZ = OfVector(right.BasisZ),
                                         .Origin = OfPoint(right.Origin)}
        End Function
    End Class

    ''' <summary>A plane with an orthonormal frame (XVec, YVec, Normal).</summary>
    Public Class Plane
        Public ReadOnly Property Origin As XYZ
        Public ReadOnly Property XVec As XYZ
        Public ReadOnly Property YVec As XYZ
        Public ReadOnly Property Normal As XYZ

        Private Sub New(origin As XYZ, xVec As XYZ, yVec As XYZ)
            Me.Origin = origin
            Me.XVec = xVec.Normalize()
            Me.YVec = yVec.Normalize()
            Normal = Me.XVec.CrossProduct(Me.YVec).Normalize()
            If Normal.GetLength() = 0 Then Throw New ArgumentException("The plane's basis vectors are parallel or zero.")
        End Sub

        Public Shared Function CreateByNormalAndOrigin(normal As XYZ, origin As XYZ) As Plane
            Dim n As XYZ = normal.Normalize()
            If n.GetLength() = 0 Then Throw New ArgumentException("The normal has zero length.", NameOf(normal))
            ' Any perpendicular X works; take world X unless the normal is (almost) along it.
            Dim x As XYZ = If(Math.Abs(n.X) < 0.9, XYZ.BasisX, XYZ.BasisY)
            x = (x - n * x.DotProduct(n)).Normalize()
            Return New Plane(origin, x, n.CrossProduct(x))
        End Function

        Public Shared Function CreateByThreePoints(point1 As XYZ, point2 As XYZ, point3 As XYZ) As Plane
            Dim x As XYZ = (point2 - point1).Normalize()
            Dim n As XYZ = (point2 - point1).CrossProduct(point3 - point1).Normalize()
            If n.GetLength() = 0 Then Throw New ArgumentException("The points are collinear.")
            Return New Plane(point1, x, n.CrossProduct(x))
        End Function
    End Class

    Public Class BoundingBoxXYZ
        Public Property Min As XYZ = XYZ.Zero
        Public Property Max As XYZ = XYZ.Zero
        Public Property Transform As Transform = Transform.Identity
    End Class

End Namespace
