Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' Distances of the exterior dimension strings from the walls, in inches: the first string's
''' offset and the spacing between strings, per side.
''' </summary>
Public Class AutoDimSpacing
    Public Property FrontOffset As Double
    Public Property BackOffset As Double
    Public Property LeftOffset As Double
    Public Property RightOffset As Double
    Public Property FrontSpacing As Double
    Public Property BackSpacing As Double
    Public Property LeftSpacing As Double
    Public Property RightSpacing As Double
End Class

''' <summary>
''' One "AutoDim(LotSpec)" marker read from a plan view: what it marks (opening and/or wall), on
''' which sides, and where.
''' </summary>
Public Class AutoDimModel
    Public Property IsOpening As Boolean
    Public Property IsWall As Boolean
    Public Property IsFront As Boolean
    Public Property IsBack As Boolean
    Public Property IsLeft As Boolean
    Public Property IsRight As Boolean
    Public Property xyz As XYZ

    Public Sub New(isOpening As Boolean, isWall As Boolean, isFront As Boolean, isBack As Boolean, isLeft As Boolean, isRight As Boolean, p As XYZ)
        Me.IsOpening = isOpening
        Me.IsWall = isWall
        Me.IsFront = isFront
        Me.IsBack = isBack
        Me.IsLeft = isLeft
        Me.IsRight = isRight
        xyz = p
    End Sub
End Class

''' <summary>
''' A wall with its location curve. IsVert: the wall runs along Y (both ends at the same X);
''' IsHorz: it runs along X.
''' </summary>
Public Class WallModel
    Public Property wall As Wall
    Public Property curve As Curve
    Public Property IsVert As Boolean
    Public Property IsHorz As Boolean

    Public Sub New(w As Wall)
        wall = w
        curve = DirectCast(w.Location, LocationCurve).Curve
        Dim p1 = curve.GetEndPoint(0), p2 = curve.GetEndPoint(1)
        IsVert = New XYZ(p1.X, 0, 0).IsAlmostEqualTo(New XYZ(p2.X, 0, 0))
        IsHorz = New XYZ(0, p1.Y, 0).IsAlmostEqualTo(New XYZ(0, p2.Y, 0))
    End Sub
End Class

''' <summary>
''' A wall side face (read from its reference) and the reference of the wall's core face on that
''' side, which the interior dimensions measure to.
''' </summary>
Public Class WallFaceModel
    Public Property face As Face
    Public Property refCore As Reference

    Public Sub New(doc As Document, r As Reference, refCore As Reference)
        face = TryCast(doc.GetElement(r).GetGeometryObjectFromReference(r), Face)
        Me.refCore = refCore
    End Sub
End Class
End Namespace
