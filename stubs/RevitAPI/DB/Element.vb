' Stand-in for the Revit API (Autodesk.Revit.DB.Element): an in-memory element with an id, a
' category, parameters, extensible-storage entities, a location and optional geometry. Changes
' to an element that belongs to a document need an open transaction, as in Revit.
Imports System.Reflection
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Autodesk.Revit.DB
    Public Class Element
        Public ReadOnly Property Id As ElementId = ElementId.InvalidElementId
        Public ReadOnly Property UniqueId As String = ""
        Public ReadOnly Property Document As Document
        Public ReadOnly Property IsValidObject As Boolean = True
        Friend catId As ElementId
        Friend typeId As ElementId = ElementId.InvalidElementId
        Private mName As String = ""
        Private mPinned As Boolean
        Private entities As New Dictionary(Of Guid, Entity)
        Friend params As New List(Of Parameter)
        Friend values As New Dictionary(Of Integer, Object)

        ''' <summary>Stand-in: where the element is; Nothing when it has no location.</summary>
        Public Property Location As Location
        Public Property GroupId As ElementId = ElementId.InvalidElementId
        Public Property OwnerViewId As ElementId = ElementId.InvalidElementId
        Public Property WorksetId As WorksetId = WorksetId.InvalidWorksetId
        ''' <summary>Stand-in: the box BoundingBox(view) returns; when Nothing it comes from Location.</summary>
        Public Property Box As BoundingBoxXYZ
        ''' <summary>Stand-in: what Geometry(options) returns.</summary>
        Public Property GeometryObjects As New List(Of GeometryObject)

        Public Overridable Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                Changing()
                mName = value
            End Set
        End Property

        ''' <summary>For classes whose names are unique: whether another element of the document has the
        ''' name and this element's class, or when kind is given, kind or a class derived from it.</summary>
        Friend Function NameInUse(value As String, Optional kind As Type = Nothing) As Boolean
            Return Document IsNot Nothing AndAlso Document.Elements.Any(Function(e) e IsNot Me AndAlso e.Name = value AndAlso
                If(kind Is Nothing, e.GetType() Is [GetType](), kind.IsInstanceOfType(e)))
        End Function

        Public Property Pinned As Boolean
            Get
                Return mPinned
            End Get
            Set(value As Boolean)
                Changing()
                mPinned = value
            End Set
        End Property

        Public ReadOnly Property Category As Category
            Get
                If catId Is Nothing OrElse Document Is Nothing Then Return Nothing
                Return DB.Category.GetCategory(Document, catId)
            End Get
        End Property

        ''' <summary>Stand-in: sets the element's category (subclasses start with their usual one).</summary>
        Public Sub SetCategory(bic As BuiltInCategory)
            catId = New ElementId(bic)
        End Sub

        ''' <summary>The element of this document with the id, if it has type T (links between elements are kept as ids).</summary>
        Friend Function Resolve(Of T As Element)(id As ElementId) As T
            Return TryCast(Document?.GetElement(id), T)
        End Function

        Public Function GetTypeId() As ElementId
            Return typeId
        End Function

        Public Function ChangeTypeId(id As ElementId) As ElementId
            Changing()
            typeId = id
            Return Id
        End Function

        ''' <summary>Throws when the element is in a document that has no transaction started.</summary>
        Friend Sub Changing()
            If Not IsValidObject Then Throw New InvalidOperationException("The element has been deleted.")
            Document?.EnsureModifiable()
        End Sub

        Friend Sub Attach(doc As Document, id As ElementId, uid As String)
            _Document = doc
            _Id = id
            _UniqueId = uid
            _IsValidObject = True
        End Sub

        Friend Sub SetValid(valid As Boolean)
            _IsValidObject = valid
        End Sub

#Region "Parameters"
        Public Function Parameter(bip As BuiltInParameter) As Parameter
            Return params.FirstOrDefault(Function(p) p.Id.IntegerValue = bip)
        End Function

        Public Function get_Parameter(bip As BuiltInParameter) As Parameter
            Return Parameter(bip)
        End Function

        Public Function LookupParameter(name As String) As Parameter
            Return params.FirstOrDefault(Function(p) p.Definition.Name = name)
        End Function

        Public Function GetParameters(name As String) As IList(Of Parameter)
            Return params.Where(Function(p) p.Definition.Name = name).ToList()
        End Function

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Return New ParameterSet(params)
            End Get
        End Property

        Public Function GetOrderedParameters() As IList(Of Parameter)
            Return New List(Of Parameter)(params)
        End Function

        ''' <summary>
        ''' Stand-in: gives the element a parameter. A built-in one has Id = ElementId(bip); a named
        ''' (shared or project) one gets the same positive id on every element.
        ''' </summary>
        Public Function AddParameter(name As String, storage As StorageType, Optional value As Object = Nothing,
                                     Optional bip As BuiltInParameter = BuiltInParameter.INVALID,
                                     Optional type As ParameterType = ParameterType.Invalid,
                                     Optional unit As UnitType? = Nothing, Optional isReadOnly As Boolean = False) As Parameter
            Dim pid = If(bip = BuiltInParameter.INVALID, DB.Parameter.SharedId(name), New ElementId(bip))
            Dim p As New Parameter(Me, pid, New Definition(name, type, unit), storage, isReadOnly)
            params.RemoveAll(Function(x) x.Id = pid)
            params.Add(p)
            If value IsNot Nothing Then values(pid.IntegerValue) = value
            Return p
        End Function
#End Region

#Region "Extensible storage"
        Public Function GetEntity(schema As Schema) As Entity
            Dim e As Entity = Nothing
            If entities.TryGetValue(schema.GUID, e) Then Return New Entity(e)
            Return New Entity()
        End Function

        Public Sub SetEntity(entity As Entity)
            If Not entity.IsValid() Then Throw New ArgumentException("The entity is not valid.")
            Changing()
            entities(entity.SchemaGUID) = New Entity(entity)
        End Sub

        Public Function DeleteEntity(schema As Schema) As Boolean
            Changing()
            Return entities.Remove(schema.GUID)
        End Function

        Public Function GetEntitySchemaGuids() As IList(Of Guid)
            Return entities.Keys.ToList()
        End Function
#End Region

#Region "Geometry"
        Public Overridable Function BoundingBox(v As View) As BoundingBoxXYZ
            Dim pts As New List(Of XYZ)
            If Box IsNot Nothing Then
                pts.Add(Box.Min) : pts.Add(Box.Max)
            ElseIf TypeOf Location Is LocationPoint Then
                pts.Add(CType(Location, LocationPoint).Point)
            ElseIf TypeOf Location Is LocationCurve Then
                Dim c = CType(Location, LocationCurve).Curve
                pts.Add(c.GetEndPoint(0)) : pts.Add(c.GetEndPoint(1))
            Else
                Return Nothing
            End If
            Return BoxAround(pts)
        End Function

        Public Function get_BoundingBox(v As View) As BoundingBoxXYZ
            Return BoundingBox(v)
        End Function

        Friend Shared Function BoxAround(pts As IEnumerable(Of XYZ)) As BoundingBoxXYZ
            Return New BoundingBoxXYZ With {
                .Min = New XYZ(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                .Max = New XYZ(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z))}
        End Function

        Public Function Geometry(o As Options) As GeometryElement
            If GeometryObjects.Count = 0 Then Return Nothing
            Return New GeometryElement(GeometryObjects)
        End Function

        Public Function get_Geometry(o As Options) As GeometryElement
            Return Geometry(o)
        End Function

        Public Function GetGeometryObjectFromReference(r As Reference) As GeometryObject
            Return GeometryObject.FindByReference(GeometryObjects, r)
        End Function

        ''' <summary>Whether the element is hidden in the view (View.HideElements).</summary>
        Public Function IsHidden(view As View) As Boolean
            Return view.Hides(Id)
        End Function

        Public Function RefersToExternalResourceReferences() As Boolean
            Return False
        End Function

        ''' <summary>Only link types refer to external files in the stand-in.</summary>
        Public Overridable Function IsExternalFileReference() As Boolean
            Return False
        End Function

        Public Overridable Function GetExternalFileReference() As ExternalFileReference
            Throw New InvalidOperationException("The element is not an external file reference.")
        End Function

        ''' <summary>Moves the element's own geometry; the default moves its Location.</summary>
        Friend Overridable Sub TransformBy(t As Transform)
            Changing()
            Location?.TransformBy(t)
            If Box IsNot Nothing Then Box = BoxAround({t.OfPoint(Box.Min), t.OfPoint(Box.Max)})
        End Sub
#End Region

#Region "Copies (undo snapshots and copies to other documents)"
        ''' <summary>A copy whose mutable parts are separate from this element's.</summary>
        Friend Overridable Function Snapshot() As Element
            Dim c = CType(MemberwiseClone(), Element)
            c.entities = New Dictionary(Of Guid, Entity)(entities)
            c.values = New Dictionary(Of Integer, Object)(values)
            c.params = New List(Of Parameter)(params)
            c.GeometryObjects = New List(Of GeometryObject)(GeometryObjects)
            c.Location = Location?.Copy()
            If Box IsNot Nothing Then c.Box = New BoundingBoxXYZ With {.Min = Box.Min, .Max = Box.Max}
            Return c
        End Function

        ''' <summary>Puts back every field from a snapshot, so held references see the old state.</summary>
        Friend Sub Restore(saved As Element)
            Dim s = saved.Snapshot()
            Dim t = [GetType]()
            Do While t IsNot Nothing
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(s))
                Next
                t = t.BaseType
            Loop
        End Sub

        ''' <summary>A deep copy with no id yet, for adding to a document.</summary>
        Friend Overridable Function CopyTo(target As Document) As Element
            Dim c = Snapshot()
            c.params = params.Select(Function(p) New Parameter(c, p.Id, p.Definition, p.StorageType, p.IsReadOnly)).ToList()
            c.Attach(Nothing, ElementId.InvalidElementId, "")
            Return c
        End Function
#End Region
    End Class
End Namespace
