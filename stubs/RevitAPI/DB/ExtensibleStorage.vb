' Stand-in for the Revit API (Autodesk.Revit.DB.ExtensibleStorage). Finish registers a schema by
' GUID for the whole process: the same definition again returns the registered schema, a different
' one under that GUID throws. Entities get and set values by field name with the field's exact type
' (IList(Of T) for arrays); length and angle fields take units and store feet and radians.
Namespace Autodesk.Revit.DB.ExtensibleStorage
    ''' <summary>
    ''' Revit's AccessLevel also has Vendor and Application levels; this stub defines only Public.
    ''' </summary>
    Public Enum AccessLevel
        [Public] = 1
    End Enum

    Public Class FieldBuilder
        Friend ReadOnly Name As String
        Friend ReadOnly ValueType As Type
        Friend ReadOnly IsArray As Boolean
        Friend SubSchemaGuid As Guid?
        Friend Unit As UnitType?

        Friend Sub New(name As String, valueType As Type, isArray As Boolean)
            Me.Name = name
            Me.ValueType = valueType
            Me.IsArray = isArray
        End Sub

        Public Function SetSubSchemaGUID(guid As Guid) As FieldBuilder
            If ValueType IsNot GetType(Entity) Then Throw New InvalidOperationException("Only Entity fields have a sub-schema.")
            SubSchemaGuid = guid
            Return Me
        End Function

        Public Function SetUnitType(unit As UnitType) As FieldBuilder
            ' Revit also accepts a unit type on Single, XYZ and UV fields, but this stub allows
            ' one only on Double and throws InvalidOperationException for any other field.
            If ValueType IsNot GetType(Double) Then Throw New InvalidOperationException("Only Double fields have units.")
            Me.Unit = unit
            Return Me
        End Function

        Friend Function Describe() As String
            Return String.Join("|", Name, ValueType.FullName, IsArray, SubSchemaGuid, Unit)
        End Function
    End Class

    Public Class SchemaBuilder
        ''' <summary>
        ''' Revit also takes Int16, Single, XYZ and UV fields. This stub's AddField throws
        ''' ArgumentException for any type outside this list.
        ''' </summary>
        Private Shared ReadOnly FieldTypes As Type() = {GetType(Boolean), GetType(Integer), GetType(Double), GetType(String),
            GetType(Guid), GetType(ElementId), GetType(Entity)}

        Private ReadOnly guid As Guid
        Private name As String = ""
        Private readAccess, writeAccess As AccessLevel
        Private ReadOnly fields As New List(Of FieldBuilder)

        Public Sub New(guid As Guid)
            Me.guid = guid
        End Sub

        Public Function SetSchemaName(name As String) As SchemaBuilder
            Me.name = name
            Return Me
        End Function

        Public Function SetReadAccessLevel(level As AccessLevel) As SchemaBuilder
            readAccess = level
            Return Me
        End Function

        Public Function SetWriteAccessLevel(level As AccessLevel) As SchemaBuilder
            writeAccess = level
            Return Me
        End Function

        Public Function AddSimpleField(name As String, type As Type) As FieldBuilder
            Return AddField(name, type, False)
        End Function

        Public Function AddArrayField(name As String, type As Type) As FieldBuilder
            Return AddField(name, type, True)
        End Function

        Private Function AddField(name As String, type As Type, isArray As Boolean) As FieldBuilder
            If Not FieldTypes.Contains(type) Then Throw New ArgumentException("Unsupported field type " & type.Name & ".")
            If fields.Any(Function(x) x.Name = name) Then Throw New ArgumentException("Field " & name & " already exists.")
            Dim f As New FieldBuilder(name, type, isArray)
            fields.Add(f)
            Return f
        End Function

        Public Function Finish() As Schema
            If name = "" Then Throw New InvalidOperationException("The schema has no name.")
            For Each f In fields
                If f.ValueType Is GetType(Entity) AndAlso f.SubSchemaGuid Is Nothing Then Throw New InvalidOperationException("Field " & f.Name & " has no sub-schema GUID.")
                If f.ValueType Is GetType(Double) AndAlso f.Unit Is Nothing Then Throw New InvalidOperationException("Field " & f.Name & " has no unit type.")
            Next
            Dim definition = String.Join(";", {name, readAccess.ToString(), writeAccess.ToString()}.Concat(fields.Select(Function(f) f.Describe())))
            Return Schema.Register(New Schema(guid, name, fields.ToList(), definition))
        End Function
    End Class

    Public Class Schema
        Private Shared ReadOnly Registry As New Dictionary(Of Guid, Schema)

        Public ReadOnly Property GUID As Guid
        Public ReadOnly Property SchemaName As String
        Friend ReadOnly Fields As List(Of FieldBuilder)
        Private ReadOnly definition As String

        Friend Sub New(guid As Guid, name As String, fields As List(Of FieldBuilder), definition As String)
            Me.GUID = guid
            SchemaName = name
            Me.Fields = fields
            Me.definition = definition
        End Sub

        Friend Shared Function Register(s As Schema) As Schema
            SyncLock Registry
                Dim existing As Schema = Nothing
                If Not Registry.TryGetValue(s.GUID, existing) Then
                    Registry(s.GUID) = s
                    Return s
                End If
                If existing.definition <> s.definition Then Throw New InvalidOperationException("A different schema with GUID " & s.GUID.ToString() & " already exists.")
                Return existing
            End SyncLock
        End Function

        ''' <summary>The schema registered under the GUID in this session, or Nothing.</summary>
        Public Shared Function Lookup(guid As Guid) As Schema
            SyncLock Registry
                Dim s As Schema = Nothing
                Registry.TryGetValue(guid, s)
                Return s
            End SyncLock
        End Function

        Friend Function Field(name As String) As FieldBuilder
            Dim f = Fields.FirstOrDefault(Function(x) x.Name = name)
            If f Is Nothing Then Throw New ArgumentException("Schema " & SchemaName & " has no field " & name & ".")
            Return f
        End Function
    End Class

    ''' <summary>Values of one schema's fields. New Entity() is not valid; copies are deep.</summary>
    Public Class Entity
        Private ReadOnly mSchema As Schema
        Private ReadOnly values As New Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public Sub New(schema As Schema)
            mSchema = schema
        End Sub

        Public Sub New(other As Entity)
            mSchema = other.mSchema
            For Each kv In other.values
                values(kv.Key) = CopyValue(kv.Value)
            Next
        End Sub

        Private Shared Function CopyValue(v As Object) As Object
            If TypeOf v Is Entity Then Return New Entity(CType(v, Entity))
            If TypeOf v Is IList(Of Entity) Then Return CType(v, IList(Of Entity)).Select(Function(e) New Entity(e)).ToList()
            If TypeOf v Is IList(Of String) Then Return New List(Of String)(CType(v, IList(Of String)))
            If TypeOf v Is IList(Of Guid) Then Return New List(Of Guid)(CType(v, IList(Of Guid)))
            If TypeOf v Is IList(Of ElementId) Then Return New List(Of ElementId)(CType(v, IList(Of ElementId)))
            Return v
        End Function

        Public Function IsValid() As Boolean
            Return mSchema IsNot Nothing
        End Function

        Public ReadOnly Property SchemaGUID As Guid
            Get
                Return If(mSchema Is Nothing, Guid.Empty, mSchema.GUID)
            End Get
        End Property

        ''' <summary>The field, after checking T against its type and the unit against its unit type.</summary>
        Private Function Check(Of T)(fieldName As String, unit As DisplayUnitType?) As FieldBuilder
            If mSchema Is Nothing Then Throw New InvalidOperationException("The entity is not valid.")
            Dim f = mSchema.Field(fieldName)
            Dim expected = If(f.IsArray, GetType(IList(Of )).MakeGenericType(f.ValueType), f.ValueType)
            If GetType(T) IsNot expected Then Throw New InvalidOperationException("Field " & fieldName & " holds " & expected.Name & ", not " & GetType(T).Name & ".")
            If f.Unit Is Nothing AndAlso unit IsNot Nothing Then Throw New ArgumentException("Field " & fieldName & " has no units.")
            If f.Unit IsNot Nothing Then
                If unit Is Nothing Then Throw New ArgumentException("Field " & fieldName & " needs a display unit.")
                ' Revit accepts any display unit of the field's unit type, such as millimetres or
                ' decimal feet for length, or radians for angle, and converts it. This stub
                ' accepts only DUT_DECIMAL_INCHES for UT_Length fields and DUT_DECIMAL_DEGREES for
                ' UT_Angle fields and throws ArgumentException for every other display unit.
                Dim fits = (f.Unit = UnitType.UT_Length AndAlso unit = DisplayUnitType.DUT_DECIMAL_INCHES) OrElse
                           (f.Unit = UnitType.UT_Angle AndAlso unit = DisplayUnitType.DUT_DECIMAL_DEGREES)
                If Not fits Then Throw New ArgumentException("The display unit does not suit field " & fieldName & ".")
            End If
            Return f
        End Function

        ''' <summary>Factor from the display unit to Revit's internal unit (feet, radians).</summary>
        Private Shared Function ToInternal(unit As DisplayUnitType?) As Double
            If unit = DisplayUnitType.DUT_DECIMAL_INCHES Then Return 1 / 12.0
            If unit = DisplayUnitType.DUT_DECIMAL_DEGREES Then Return Math.PI / 180
            Return 1
        End Function

        Private Function GetValue(Of T)(fieldName As String, unit As DisplayUnitType?) As T
            Dim f = Check(Of T)(fieldName, unit)
            Dim v As Object = Nothing
            If values.TryGetValue(fieldName, v) Then
                If f.Unit IsNot Nothing Then Return CType(CObj(CDbl(v) / ToInternal(unit)), T)
                Return CType(CopyValue(v), T)
            End If
            If f.IsArray Then Return CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(f.ValueType)), T)
            If f.ValueType Is GetType(String) Then Return CType(CObj(""), T)
            If f.ValueType Is GetType(ElementId) Then Return CType(CObj(ElementId.InvalidElementId), T)
            If f.ValueType Is GetType(Entity) Then Return CType(CObj(New Entity()), T)
            Return Nothing
        End Function

        Private Sub SetValue(Of T)(fieldName As String, value As T, unit As DisplayUnitType?)
            Dim f = Check(Of T)(fieldName, unit)
            Dim v As Object = value
            If f.ValueType Is GetType(Entity) Then
                Dim subs = If(f.IsArray, CType(v, IList(Of Entity)).ToList(), New List(Of Entity) From {CType(v, Entity)})
                If subs.Any(Function(e) e Is Nothing OrElse e.SchemaGUID <> f.SubSchemaGuid.Value) Then
                    Throw New ArgumentException("Field " & fieldName & " takes entities of schema " & f.SubSchemaGuid.Value.ToString() & ".")
                End If
            End If
            If f.Unit IsNot Nothing Then v = CDbl(v) * ToInternal(unit)
            If v Is Nothing AndAlso f.ValueType Is GetType(String) Then v = ""
            values(fieldName) = CopyValue(v)
        End Sub

        Public Function [Get](Of T)(fieldName As String) As T
            Return GetValue(Of T)(fieldName, Nothing)
        End Function

        Public Function [Get](Of T)(fieldName As String, unit As DisplayUnitType) As T
            Return GetValue(Of T)(fieldName, unit)
        End Function

        Public Sub [Set](Of T)(fieldName As String, value As T)
            SetValue(fieldName, value, Nothing)
        End Sub

        Public Sub [Set](Of T)(fieldName As String, value As T, unit As DisplayUnitType)
            SetValue(fieldName, value, unit)
        End Sub
    End Class
End Namespace
