' Stand-in for the Revit API (Autodesk.Revit.DB.Parameter, ParameterSet, Definition, global
' parameters and their values). A parameter's value lives on its element, so undo snapshots of the
' element cover it. Doubles are in Revit's internal units (feet, radians).
Imports System.Text.RegularExpressions

Namespace Autodesk.Revit.DB
    Public Class Definition
        Public ReadOnly Property Name As String
        Public ReadOnly Property ParameterType As ParameterType
        ''' <summary>Length or angle for a Double parameter; Nothing for a plain number.</summary>
        Public ReadOnly Property UnitType As UnitType?

        Friend Sub New(name As String, type As ParameterType, unit As UnitType?)
            Me.Name = name
            ParameterType = type
            UnitType = unit
        End Sub
    End Class

    Public Class Parameter
        Private Shared ReadOnly sharedIds As New Dictionary(Of String, Integer)

        Public ReadOnly Property Element As Element
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property StorageType As StorageType
        Public ReadOnly Property IsReadOnly As Boolean

        Friend Sub New(owner As Element, id As ElementId, def As Definition, storage As StorageType, isReadOnly As Boolean)
            Element = owner
            Me.Id = id
            Definition = def
            StorageType = storage
            Me.IsReadOnly = isReadOnly
        End Sub

        ''' <summary>One positive id per parameter name, as a shared parameter has in a project.</summary>
        Friend Shared Function SharedId(name As String) As ElementId
            ' The id here comes from a process-wide counter that starts at 900000 and is keyed
            ' only by name. In Revit, a shared parameter's id is the id of its
            ' SharedParameterElement in that document.
            SyncLock sharedIds
                If Not sharedIds.ContainsKey(name) Then sharedIds(name) = 900000 + sharedIds.Count
                Return New ElementId(sharedIds(name))
            End SyncLock
        End Function

        Private Function Value() As Object
            Dim v As Object = Nothing
            Element.values.TryGetValue(Id.IntegerValue, v)
            Return v
        End Function

        Public Function AsInteger() As Integer
            Return If(StorageType = StorageType.Integer AndAlso Value() IsNot Nothing, CInt(Value()), 0)
        End Function

        Public Function AsDouble() As Double
            Return If(StorageType = StorageType.Double AndAlso Value() IsNot Nothing, CDbl(Value()), 0.0)
        End Function

        Public Function AsString() As String
            Return If(StorageType = StorageType.String, CStr(Value()), Nothing)
        End Function

        Public Function AsElementId() As ElementId
            If StorageType <> StorageType.ElementId Then Return ElementId.InvalidElementId
            Return If(CType(Value(), ElementId), ElementId.InvalidElementId)
        End Function

        ''' <summary>The value as Revit shows it: feet and inches (2' - 6 1/2"), degrees (90.00°), Yes/No, an element's name.</summary>
        Public Function AsValueString() As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Select Case StorageType
                Case StorageType.Double
                    If Definition.UnitType = DB.UnitType.UT_Angle Then Return (AsDouble() * 180 / Math.PI).ToString("0.00", inv) & "°"
                    If Definition.UnitType <> DB.UnitType.UT_Length Then Return AsDouble().ToString(inv)
                    ' Lengths always show as feet and inches rounded to 1/256 inch here, and
                    ' angles always show two decimals of degrees. Revit's AsValueString formats by
                    ' the document's unit settings.
                    Dim parts = CLng(Math.Round(Math.Abs(AsDouble()) * 12 * 256))
                    Dim whole = parts \ 256, frac = parts Mod 256, den = 256L
                    Do While frac > 0 AndAlso frac Mod 2 = 0
                        frac \= 2
                        den \= 2
                    Loop
                    Return If(AsDouble() < 0, "-", "") & (whole \ 12) & "' - " & (whole Mod 12) & If(frac > 0, " " & frac & "/" & den, "") & """"
                Case StorageType.Integer
                    If Definition.ParameterType = ParameterType.YesNo Then Return If(AsInteger() <> 0, "Yes", "No")
                    Return AsInteger().ToString()
                Case StorageType.ElementId
                    Return If(Element.Document?.GetElement(AsElementId())?.Name, "")
                Case StorageType.String
                    Return AsString()
            End Select
            Return Nothing
        End Function

        Private Function Store(kind As StorageType, v As Object) As Boolean
            If IsReadOnly Then Throw New InvalidOperationException("The parameter is read-only.")
            If StorageType <> kind Then Throw New InvalidOperationException("The parameter's storage type is not " & kind.ToString() & ".")
            Element.Changing()
            Element.values(Id.IntegerValue) = v
            Return True
        End Function

        Public Function [Set](v As Integer) As Boolean
            Return Store(StorageType.Integer, v)
        End Function

        Public Function [Set](v As Double) As Boolean
            Return Store(StorageType.Double, v)
        End Function

        Public Function [Set](v As String) As Boolean
            Return Store(StorageType.String, v)
        End Function

        Public Function [Set](v As ElementId) As Boolean
            Return Store(StorageType.ElementId, v)
        End Function

        ''' <summary>
        ''' Parses a value in display units: lengths as feet and inches (2', 6", 2' 6 1/2", or a bare
        ''' number of feet), angles in degrees; stores internal units. Returns False when it cannot parse.
        ''' </summary>
        Public Function SetValueString(text As String) As Boolean
            Dim s = text.Trim()
            Select Case StorageType
                Case StorageType.Double
                    Dim v As Double
                    ' Parsing here knows only feet-and-inches and degree text, or a bare number.
                    ' Revit's SetValueString reads the text by the document's display units.
                    If Definition.UnitType = DB.UnitType.UT_Length Then
                        If Not ParseFeet(s, v) Then Return False
                    ElseIf Definition.UnitType = DB.UnitType.UT_Angle Then
                        If Not Double.TryParse(s.TrimEnd("°"c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return False
                        v = v * Math.PI / 180
                    ElseIf Not Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
                        Return False
                    End If
                    Return [Set](v)
                Case StorageType.Integer
                    Dim i As Integer
                    Return Integer.TryParse(s, i) AndAlso [Set](i)
                Case StorageType.String
                    Return [Set](text)
            End Select
            Return False
        End Function

        Private Shared Function ParseFeet(s As String, ByRef feet As Double) As Boolean
            Dim m = Regex.Match(s, "^(?:(-?\d+(?:\.\d+)?)\s*')?\s*-?\s*(?:(\d+(?:\.\d+)?)?(?:\s*(\d+)/(\d+))?\s*"")?$")
            If s = "" OrElse Not m.Success Then
                Return Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, feet)
            End If
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim ft = If(m.Groups(1).Success, Double.Parse(m.Groups(1).Value, inv), 0.0)
            Dim inch = If(m.Groups(2).Success, Double.Parse(m.Groups(2).Value, inv), 0.0)
            If m.Groups(3).Success Then inch += Double.Parse(m.Groups(3).Value, inv) / Double.Parse(m.Groups(4).Value, inv)
            feet = If(ft < 0 OrElse s.StartsWith("-"), -(Math.Abs(ft) + inch / 12), ft + inch / 12)
            Return True
        End Function
    End Class

    Public Class ParameterSet
        Implements IEnumerable

        Private ReadOnly items As List(Of Parameter)

        Friend Sub New(items As IEnumerable(Of Parameter))
            Me.items = items.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class DoubleParameterValue
        Inherits ParameterValue
        Public Property Value As Double

        Public Sub New(value As Double)
            Me.Value = value
        End Sub
    End Class

    Public Class IntegerParameterValue
        Inherits ParameterValue
        Public Property Value As Integer

        Public Sub New(value As Integer)
            Me.Value = value
        End Sub
    End Class

    Public Class StringParameterValue
        Inherits ParameterValue
        Public Property Value As String

        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>A document-wide named value; its value's kind is fixed by the first value it gets.</summary>
    Public Class GlobalParameter
        Inherits Element

        Private mValue As ParameterValue
        ''' <summary>Stand-in: whether a formula drives the value.</summary>
        Public Property IsDrivenByFormula As Boolean

        Public Function GetValue() As ParameterValue
            Return mValue
        End Function

        Public Sub SetValue(value As ParameterValue)
            If IsDrivenByFormula Then Throw New InvalidOperationException("The global parameter is driven by a formula.")
            ' While no value has been set, any kind of value is accepted and then fixes the type.
            ' In Revit, a global parameter's type is set when it is created.
            If mValue IsNot Nothing AndAlso mValue.GetType() IsNot value.GetType() Then Throw New ArgumentException("The value's type does not match the parameter's type.")
            Changing()
            mValue = value
        End Sub
    End Class

    Public Class GlobalParametersManager
        Public Shared Function GetGlobalParametersOrdered(doc As Document) As IList(Of ElementId)
            ' The order here is that of the document's element store. Revit returns the order the
            ' user arranged in its Global Parameters dialog.
            Return doc.Elements.OfType(Of GlobalParameter)().Select(Function(g) g.Id).ToList()
        End Function
    End Class
End Namespace
