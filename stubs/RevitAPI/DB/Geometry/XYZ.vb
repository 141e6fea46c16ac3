' Stand-in for the Revit API (Autodesk.Revit.DB.XYZ): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB

    ''' <summary>An immutable point or vector in feet.</summary>
    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As XYZ = New XYZ(0, 0, 0)
        Public Shared ReadOnly Property BasisX As XYZ = New XYZ(1, 0, 0)
        Public Shared ReadOnly Property BasisY As XYZ = New XYZ(0, 1, 0)
        Public Shared ReadOnly Property BasisZ As XYZ = New XYZ(0, 0, 1)

        ''' <summary>
        ''' These arithmetic methods use null arguments unchecked and fail with
        ''' NullReferenceException. Revit checks them and throws ArgumentNullException, as
        ''' IsAlmostEqualTo below does.
        ''' </summary>
        Public Function Add(source As XYZ) As XYZ
            Return New XYZ(X + source.X, Y + source.Y, Z + source.Z)
        End Function

        Public Function Subtract(source As XYZ) As XYZ
            Return New XYZ(X - source.X, Y - source.Y, Z - source.Z)
        End Function

        Public Function Multiply(value As Double) As XYZ
            Return New XYZ(X * value, Y * value, Z * value)
        End Function

        Public Function Divide(value As Double) As XYZ
            Return New XYZ(X / value, Y / value, Z / value)
        End Function

        Public Function Negate() As XYZ
            Return New XYZ(-X, -Y, -Z)
        End Function

        Public Function DotProduct(source As XYZ) As Double
            Return X * source.X + Y * source.Y + Z * source.Z
        End Function

        Public Function CrossProduct(source As XYZ) As XYZ
            Return New XYZ(Y * source.Z - Z * source.Y, Z * source.X - X * source.Z, X * source.Y - Y * source.X)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        Public Function DistanceTo(source As XYZ) As Double
            Return Subtract(source).GetLength()
        End Function

        ''' <summary>The unit vector in this direction; a zero vector stays zero.</summary>
        Public Function Normalize() As XYZ
            Dim len As Double = GetLength()
            Return If(len = 0, Zero, Divide(len))
        End Function

        ''' <summary>Equal within Revit's default tolerance of 1.0e-09.</summary>
        Public Function IsAlmostEqualTo(source As XYZ) As Boolean
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            Return DistanceTo(source) <= 0.000000001
        End Function

        ''' <summary>"(x, y, z)" with nine decimals, as Revit formats a point.</summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:F9}, {1:F9}, {2:F9})", X, Y, Z)
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As XYZ) As XYZ
            Return a.Negate()
        End Operator

        Public Shared Operator *(a As XYZ, value As Double) As XYZ
            Return a.Multiply(value)
        End Operator

        Public Shared Operator *(value As Double, a As XYZ) As XYZ
            Return a.Multiply(value)
        End Operator

        Public Shared Operator /(a As XYZ, value As Double) As XYZ
            Return a.Divide(value)
        End Operator
    End Class

End Namespace
