' Stand-in for the Revit API (the Autodesk.Revit.DB element classes the add-in uses): real
' subclasses, so casts, TypeOf tests and OfClass work. Each starts in its usual category. Views,
' sheets, text notes, reference planes and curve elements keep the state the add-in reads and
' changes; the rest only need to exist.
Imports System.IO

Namespace Autodesk.Revit.DB
#Region "Types"
    Public Class ElementType
        Inherits Element

        ''' <summary>
        ''' FamilyName is settable here, while Revit's ElementType.FamilyName is read-only.
        ''' </summary>
        Public Property FamilyName As String = ""

        ''' <summary>Types of the same class and family, this one included.</summary>
        Public Function GetSimilarTypes() As ICollection(Of ElementId)
            Return Document.Elements.Where(Function(e) e.GetType() Is [GetType]() AndAlso CType(e, ElementType).FamilyName = FamilyName).
                Select(Function(e) e.Id).ToList()
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType

        Private familyId As ElementId

        ''' <summary>
        ''' Family is settable here with no transaction check, while Revit's FamilySymbol.Family is
        ''' read-only.
        ''' </summary>
        Public Property Family As Family
            Get
                Return Resolve(Of Family)(familyId)
            End Get
            Set(value As Family)
                familyId = value?.Id
            End Set
        End Property
    End Class

    Public Class AnnotationSymbolType
        Inherits FamilySymbol
    End Class

    Public Class TextNoteType
        Inherits ElementType
    End Class

    Public Class DimensionType
        Inherits ElementType
        ''' <summary>
        ''' StyleType is settable here, while Revit's DimensionType.StyleType is read-only.
        ''' </summary>
        Public Property StyleType As DimensionStyleType = DimensionStyleType.Linear
    End Class

    ''' <summary>A type of a nested family, offered as the value of a family-type parameter; in the
    ''' stand-in, FamilyName names the family it is nested in.</summary>
    Public Class NestedFamilyTypeReference
        Inherits ElementType
    End Class

    Public Class Family
        Inherits Element

        ''' <summary>The nested-type values this family's type parameters can take (those nested in it).</summary>
        Public Function GetFamilyTypeParameterValues(parameterId As ElementId) As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(Document.Elements.OfType(Of NestedFamilyTypeReference)().
                Where(Function(n) n.FamilyName <> "" AndAlso n.FamilyName = Name).Select(Function(n) n.Id))
        End Function
    End Class

    ''' <summary>A line style or other subcategory style (GraphicsStyleCategory is the subcategory).</summary>
    Public Class GraphicsStyle
        Inherits Element
        ''' <summary>
        ''' GraphicsStyleCategory is settable here, while Revit's
        ''' GraphicsStyle.GraphicsStyleCategory is read-only.
        ''' </summary>
        Public Property GraphicsStyleCategory As Category
    End Class
#End Region

#Region "Links"
    ''' <summary>Stand-in: a link type points at LinkPath (stored relative or absolute); reloading finds the file or not.</summary>
    Public MustInherit Class LinkTypeBase
        Inherits ElementType

        Public Property LinkPath As String = ""
        Public Property LinkPathType As PathType = PathType.Absolute
        Friend MustOverride ReadOnly Property ReferenceType As ExternalFileReferenceType

        Public Overrides Function IsExternalFileReference() As Boolean
            Return LinkPath <> ""
        End Function

        Public Overrides Function GetExternalFileReference() As ExternalFileReference
            If Not IsExternalFileReference() Then Return MyBase.GetExternalFileReference()
            Return New ExternalFileReference(LinkPath, ReferenceType, LinkPathType)
        End Function

        Public Overridable Function Reload() As LinkLoadResult
            Return Load()
        End Function

        ''' <summary>Loaded when the file at LinkPath exists, else not found.</summary>
        Friend Function Load() As LinkLoadResult
            ' Load only tests whether a file exists at LinkPath and reads nothing, while a Revit
            ' reload actually loads the linked file.
            Return New LinkLoadResult(If(File.Exists(LinkPath), LinkLoadResultType.LinkLoaded, LinkLoadResultType.LinkNotFound), Id)
        End Function
    End Class

    Public Class CADLinkType
        Inherits LinkTypeBase

        Friend Overrides ReadOnly Property ReferenceType As ExternalFileReferenceType
            Get
                Return ExternalFileReferenceType.CADLink
            End Get
        End Property
    End Class

    Public Class RevitLinkType
        Inherits LinkTypeBase

        ''' <summary>
        ''' IsNestedLink is settable here, while Revit's RevitLinkType.IsNestedLink is read-only.
        ''' </summary>
        Public Property IsNestedLink As Boolean

        Friend Overrides ReadOnly Property ReferenceType As ExternalFileReferenceType
            Get
                Return ExternalFileReferenceType.RevitLink
            End Get
        End Property

        ''' <summary>A link type for the model file (the document needs a started transaction).</summary>
        Public Shared Function Create(doc As Document, path As ModelPath, options As RevitLinkOptions) As LinkLoadResult
            Dim t As New RevitLinkType With {.LinkPath = path.Path, .Name = IO.Path.GetFileName(path.Path),
                .LinkPathType = If(options.IsRelative, PathType.Relative, PathType.Absolute)}
            doc.AddElement(t)
            Return t.Load()
        End Function

        ''' <summary>Revit links are reloaded and unloaded outside transactions.</summary>
        Public Overrides Function Reload() As LinkLoadResult
            If Document.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A Revit link cannot be reloaded while a transaction is open.")
            Return MyBase.Reload()
        End Function

        ''' <summary>Only checks the rule; the stand-in keeps no loaded state.</summary>
        Public Sub Unload(callback As ISaveSharedCoordinatesCallback)
            If Document.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A Revit link cannot be unloaded while a transaction is open.")
        End Sub
    End Class

    Public Interface ISaveSharedCoordinatesCallback
    End Interface

    Public Class LinkLoadResult
        Public ReadOnly Property LoadResult As LinkLoadResultType
        Public ReadOnly Property ElementId As ElementId

        Friend Sub New(result As LinkLoadResultType, id As ElementId)
            LoadResult = result
            ElementId = id
        End Sub
    End Class

    Public Class RevitLinkOptions
        Public ReadOnly Property IsRelative As Boolean

        Public Sub New(isRelative As Boolean)
            Me.IsRelative = isRelative
        End Sub
    End Class

    ''' <summary>A placed Revit link (its type is the RevitLinkType).</summary>
    Public Class RevitLinkInstance
        Inherits Element

        Public Shared Function Create(doc As Document, linkTypeId As ElementId) As RevitLinkInstance
            Dim linkType = TryCast(doc.GetElement(linkTypeId), RevitLinkType)
            If linkType Is Nothing Then Throw New ArgumentException("linkTypeId is not a Revit link type.")
            Dim inst As New RevitLinkInstance With {.typeId = linkTypeId, .Name = linkType.Name}
            doc.AddElement(inst)
            Return inst
        End Function
    End Class

    Public Class ImportInstance
        Inherits Element
    End Class
#End Region

#Region "Instances and model elements"
    Public Class FamilyInstance
        Inherits Element

        Private superId As ElementId

        ''' <summary>The instance this one is nested in, or Nothing.</summary>
        Public Property SuperComponent As Element
            Get
                Return Resolve(Of Element)(superId)
            End Get
            Set(value As Element)
                ' Revit offers no setter for SuperComponent; here it can be set, and setting it
                ' skips the transaction check.
                superId = value?.Id
            End Set
        End Property
    End Class

    Public Class AnnotationSymbol
        Inherits FamilyInstance

        Public Sub New()
            SetCategory(BuiltInCategory.OST_GenericAnnotation)
        End Sub

        Public ReadOnly Property AnnotationSymbolType As AnnotationSymbolType
            Get
                Return Resolve(Of AnnotationSymbolType)(typeId)
            End Get
        End Property
    End Class

    Public Class HostObject
        Inherits Element
    End Class

    Public Class Wall
        Inherits HostObject

        ''' <summary>
        ''' The public constructor and the settable IsStackedWallMember let code build walls
        ''' directly; Revit makes walls only through its Create methods and keeps
        ''' IsStackedWallMember read-only.
        ''' </summary>
        Public Sub New()
            SetCategory(BuiltInCategory.OST_Walls)
        End Sub

        Public Property IsStackedWallMember As Boolean
    End Class

    Public Class ProjectInfo
        Inherits Element

        Public Sub New()
            SetCategory(BuiltInCategory.OST_ProjectInformation)
        End Sub
    End Class

    Public Class Level
        Inherits Element

        Public Sub New()
            SetCategory(BuiltInCategory.OST_Levels)
        End Sub

        Public Overrides Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(value As String)
                If NameInUse(value) Then Throw New ArgumentException("The name " & value & " is already in use.")
                MyBase.Name = value
            End Set
        End Property
    End Class

    ''' <summary>A group instance; its members have GroupId = its id.</summary>
    Public Class Group
        Inherits Element
    End Class

    Public Class BasePoint
        Inherits Element
    End Class

    Public Class ReferencePoint
        Inherits Element
    End Class

    ''' <summary>A reference plane through BubbleEnd and FreeEnd; Normal defaults to vertical (drawn in plan).</summary>
    Public Class ReferencePlane
        Inherits Element

        Private mNormal As XYZ

        Public Sub New()
            SetCategory(BuiltInCategory.OST_CLines)
        End Sub

        Public Property BubbleEnd As XYZ = XYZ.Zero
        Public Property FreeEnd As XYZ = XYZ.BasisX

        Public ReadOnly Property Direction As XYZ
            Get
                Return (FreeEnd - BubbleEnd).Normalize()
            End Get
        End Property

        Public Property Normal As XYZ
            Get
                Return If(mNormal, Direction.CrossProduct(XYZ.BasisZ).Normalize())
            End Get
            Set(value As XYZ)
                mNormal = value
            End Set
        End Property

        ''' <summary>Origin BubbleEnd, XVec along Direction, YVec the cut vector (Normal x Direction).</summary>
        Public Function GetPlane() As Plane
            Return Plane.CreateByThreePoints(BubbleEnd, FreeEnd, BubbleEnd + Normal.CrossProduct(Direction))
        End Function

        Friend Overrides Sub TransformBy(t As Transform)
            MyBase.TransformBy(t)
            BubbleEnd = t.OfPoint(BubbleEnd)
            FreeEnd = t.OfPoint(FreeEnd)
            If mNormal IsNot Nothing Then mNormal = t.OfVector(mNormal)
        End Sub
    End Class

    Public Class Dimension
        Inherits Element

        ''' <summary>Stand-in constructor (Document.Create.NewDimension makes dimensions).</summary>
        Public Sub New(line As Line, references As ReferenceArray, dimensionType As DimensionType)
            Curve = line
            Me.References = references
            If dimensionType IsNot Nothing Then typeId = dimensionType.Id
        End Sub

        ''' <summary>
        ''' Curve is settable here, while Revit's Dimension.Curve is read-only.
        ''' </summary>
        Public Property Curve As Curve
        Public ReadOnly Property References As ReferenceArray

        Public ReadOnly Property DimensionType As DimensionType
            Get
                Return Resolve(Of DimensionType)(typeId)
            End Get
        End Property

        Friend Overrides Sub TransformBy(t As Transform)
            MyBase.TransformBy(t)
            Curve = Curve.CreateTransformed(t)
        End Sub
    End Class
#End Region

#Region "Curves and text"
    ''' <summary>A curve element; its curve is held in a LocationCurve.</summary>
    Public Class CurveElement
        Inherits Element

        Public Property GeometryCurve As Curve
            Get
                Return TryCast(Location, LocationCurve)?.Curve
            End Get
            Set(value As Curve)
                Changing()
                Location = New LocationCurve(value)
            End Set
        End Property

        Private lineStyleId As ElementId

        Public Property LineStyle As Element
            Get
                Return Resolve(Of Element)(lineStyleId)
            End Get
            Set(value As Element)
                Changing()
                lineStyleId = value?.Id
            End Set
        End Property

        ''' <summary>The line styles: GraphicsStyles of the subcategories of Lines.</summary>
        Public Function GetLineStyleIds() As ICollection(Of ElementId)
            Return Document.Elements.OfType(Of GraphicsStyle)().
                Where(Function(g) g.GraphicsStyleCategory?.Parent IsNot Nothing AndAlso g.GraphicsStyleCategory.Parent.Id.IntegerValue = BuiltInCategory.OST_Lines).
                Select(Function(g) g.Id).ToList()
        End Function
    End Class

    Public Class DetailCurve
        Inherits CurveElement

        Public Sub New()
            SetCategory(BuiltInCategory.OST_Lines)
        End Sub
    End Class

    Public Class DetailLine
        Inherits DetailCurve
    End Class

    Public Class DetailArc
        Inherits DetailCurve
    End Class

    Public Class TextElement
        Inherits Element

        Private mText As String = ""
        Public Property Coord As XYZ = XYZ.Zero

        Public Property Text As String
            Get
                Return mText
            End Get
            Set(value As String)
                Changing()
                mText = value
            End Set
        End Property

        Friend Overrides Sub TransformBy(t As Transform)
            MyBase.TransformBy(t)
            Coord = t.OfPoint(Coord)
        End Sub
    End Class

    Public Class TextNoteOptions
        Public Property TypeId As ElementId = ElementId.InvalidElementId
        Public Property HorizontalAlignment As HorizontalTextAlignment = HorizontalTextAlignment.Left
        Public Property Rotation As Double
    End Class

    Public Class Leader
        Public Property [End] As XYZ
    End Class

    ''' <summary>A text note in a view, with its alignment parameters and leaders.</summary>
    Public Class TextNote
        Inherits TextElement

        Private leaders As New List(Of Leader)

        Public Sub New()
            SetCategory(BuiltInCategory.OST_TextNotes)
        End Sub

        Public Shared Function Create(doc As Document, viewId As ElementId, position As XYZ, text As String, typeId As ElementId) As TextNote
            Return Create(doc, viewId, position, text, New TextNoteOptions With {.TypeId = typeId})
        End Function

        Public Shared Function Create(doc As Document, viewId As ElementId, position As XYZ, text As String, options As TextNoteOptions) As TextNote
            If Not TypeOf doc.GetElement(viewId) Is View Then Throw New ArgumentException("viewId is not a view of the document.")
            If Not TypeOf doc.GetElement(options.TypeId) Is ElementType Then Throw New ArgumentException("The options have no valid text type.")
            Dim tn As New TextNote With {.Text = text, .Coord = position, .OwnerViewId = viewId, .typeId = options.TypeId}
            tn.AddParameter("Horizontal Align", StorageType.Integer, CInt(options.HorizontalAlignment), BuiltInParameter.TEXT_ALIGN_HORZ)
            tn.AddParameter("Vertical Align", StorageType.Integer, 256, BuiltInParameter.TEXT_ALIGN_VERT)
            doc.AddElement(tn)
            Return tn
        End Function

        ''' <summary>Revit always gives a note a box: without a set Box, a small one around Coord.</summary>
        Public Overrides Function BoundingBox(v As View) As BoundingBoxXYZ
            If Box IsNot Nothing Then Return MyBase.BoundingBox(v)
            ' The box has a fixed size of 1 by 0.25 around Coord whatever the text is, while
            ' Revit's box follows the extent of the note's text.
            Return BoxAround({New XYZ(Coord.X - 0.5, Coord.Y - 0.125, Coord.Z), New XYZ(Coord.X + 0.5, Coord.Y + 0.125, Coord.Z)})
        End Function

        Public Function AddLeader(type As TextNoteLeaderTypes) As Leader
            Changing()
            ' The leader type is ignored and the end is always Coord plus (1, 1, 0); in Revit the
            ' type chooses the leader's shape and side.
            Dim l As New Leader With {.End = Coord + New XYZ(1, 1, 0)}
            leaders.Add(l)
            Return l
        End Function

        Public Function GetLeaders() As IList(Of Leader)
            Return New List(Of Leader)(leaders)
        End Function

        Friend Overrides Function Snapshot() As Element
            Dim c = CType(MyBase.Snapshot(), TextNote)
            c.leaders = leaders.Select(Function(l) New Leader With {.End = l.End}).ToList()
            Return c
        End Function

        Friend Overrides Sub TransformBy(t As Transform)
            MyBase.TransformBy(t)
            For Each l In leaders
                l.End = t.OfPoint(l.End)
            Next
        End Sub
    End Class
#End Region

#Region "Views"
    Public Class View
        Inherits Element

        Public Sub New()
            SetCategory(BuiltInCategory.OST_Views)
        End Sub

        Private genLevelId As ElementId
        Private templateId As ElementId = ElementId.InvalidElementId
        Private hiddenIds As New HashSet(Of ElementId)
        ''' <summary>
        ''' IsTemplate and ViewType are settable here with no transaction check; in Revit both are
        ''' read-only and fixed by how the view was made.
        ''' </summary>
        Public Property IsTemplate As Boolean
        Public Property ViewType As ViewType
        Public Property Scale As Integer = 96

        Public Property ViewTemplateId As ElementId
            Get
                Return templateId
            End Get
            Set(value As ElementId)
                Changing()
                templateId = value
            End Set
        End Property

        ''' <summary>
        ''' The option is ignored and only IsTemplate decides; Revit's answer also depends on the
        ''' view's type and on the option asked for.
        ''' </summary>
        Public Function CanViewBeDuplicated(duplicateOption As ViewDuplicateOption) As Boolean
            Return Not IsTemplate
        End Function

        ''' <summary>A copy of the view, its parameters and entities included, named "name Copy n".</summary>
        Public Function Duplicate(duplicateOption As ViewDuplicateOption) As ElementId
            If Not CanViewBeDuplicated(duplicateOption) Then Throw New InvalidOperationException("The view cannot be duplicated.")
            Dim c = CType(CopyTo(Document), View)
            Document.AddElement(c)
            c.SetFreeName(Name & " Copy")
            Return c.Id
        End Function

        ''' <summary>Names the view "prefix n" with the lowest n no other view of its class has.</summary>
        Friend Sub SetFreeName(prefix As String)
            Dim n = 1
            Do While NameInUse(prefix & " " & n)
                n += 1
            Loop
            Name = prefix & " " & n
        End Sub

        Public Sub HideElements(elementIds As ICollection(Of ElementId))
            Changing()
            hiddenIds.UnionWith(elementIds)
        End Sub

        Friend Function Hides(id As ElementId) As Boolean
            Return hiddenIds.Contains(id)
        End Function

        ''' <summary>
        ''' GenLevel is settable here with no transaction check, while Revit's View.GenLevel is
        ''' read-only.
        ''' </summary>
        Public Property GenLevel As Level
            Get
                Return Resolve(Of Level)(genLevelId)
            End Get
            Set(value As Level)
                genLevelId = value?.Id
            End Set
        End Property

        ''' <summary>Unique among views of the same class (sheets excepted).</summary>
        Public Overrides Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(value As String)
                If Not TypeOf Me Is ViewSheet AndAlso NameInUse(value) Then Throw New ArgumentException("The name " & value & " is already in use.")
                MyBase.Name = value
            End Set
        End Property

        Friend Overrides Function Snapshot() As Element
            Dim c = CType(MyBase.Snapshot(), View)
            c.hiddenIds = New HashSet(Of ElementId)(hiddenIds)
            Return c
        End Function
    End Class

    Public Class View3D
        Inherits View
    End Class

    Public Class ViewSection
        Inherits View
    End Class

    Public Class ViewDrafting
        Inherits View

        ''' <summary>An empty drafting view of the drafting type, named "Drafting View n".</summary>
        Public Shared Function Create(doc As Document, viewFamilyTypeId As ElementId) As ViewDrafting
            Dim vft = TryCast(doc.GetElement(viewFamilyTypeId), ViewFamilyType)
            If vft Is Nothing OrElse vft.ViewFamily <> ViewFamily.Drafting Then Throw New ArgumentException("viewFamilyTypeId is not a drafting view type.")
            Dim v As New ViewDrafting With {.typeId = viewFamilyTypeId, .ViewType = ViewType.DraftingView}
            doc.AddElement(v)
            v.SetFreeName("Drafting View")
            Return v
        End Function
    End Class

    Public Class ViewFamilyType
        Inherits ElementType

        ''' <summary>
        ''' ViewFamily is settable here so drafting types can be made directly, while Revit's
        ''' ViewFamilyType.ViewFamily is read-only.
        ''' </summary>
        Public Property ViewFamily As ViewFamily
    End Class

    Public Class PlanViewRange
        Private ReadOnly levels As New Dictionary(Of PlanViewPlane, ElementId)
        Private ReadOnly offsets As New Dictionary(Of PlanViewPlane, Double)

        Public Function GetLevelId(plane As PlanViewPlane) As ElementId
            Dim id As ElementId = Nothing
            Return If(levels.TryGetValue(plane, id), id, ElementId.InvalidElementId)
        End Function

        Public Sub SetLevelId(plane As PlanViewPlane, id As ElementId)
            levels(plane) = id
        End Sub

        Public Function GetOffset(plane As PlanViewPlane) As Double
            Dim v As Double
            offsets.TryGetValue(plane, v)
            Return v
        End Function

        Public Sub SetOffset(plane As PlanViewPlane, offset As Double)
            offsets(plane) = offset
        End Sub

        Friend Function Copy() As PlanViewRange
            Dim c As New PlanViewRange()
            For Each kv In levels : c.levels(kv.Key) = kv.Value : Next
            For Each kv In offsets : c.offsets(kv.Key) = kv.Value : Next
            Return c
        End Function
    End Class

    Public Class ViewPlan
        Inherits View

        Private range As New PlanViewRange

        ''' <summary>A plan of the level, named after it (made unique), with the level as both range planes.</summary>
        Public Shared Function Create(doc As Document, viewFamilyTypeId As ElementId, levelId As ElementId) As ViewPlan
            If Not TypeOf doc.GetElement(viewFamilyTypeId) Is ElementType Then Throw New ArgumentException("viewFamilyTypeId is not a view family type.")
            Dim lvl = TryCast(doc.GetElement(levelId), Level)
            If lvl Is Nothing Then Throw New ArgumentException("levelId is not a level.")
            Dim vp As New ViewPlan With {.GenLevel = lvl, .typeId = viewFamilyTypeId}
            vp.range.SetLevelId(PlanViewPlane.CutPlane, levelId)
            vp.range.SetLevelId(PlanViewPlane.BottomClipPlane, levelId)
            vp.range.SetOffset(PlanViewPlane.CutPlane, 4)
            doc.AddElement(vp)
            ' Unlike a plain rename, the new name avoids the names of views of every kind.
            Dim name = lvl.Name
            Dim n = 1
            Do While vp.NameInUse(name, GetType(View))
                name = lvl.Name & " (" & n & ")"
                n += 1
            Loop
            vp.Name = name
            Return vp
        End Function

        Public Function GetViewRange() As PlanViewRange
            Return range.Copy()
        End Function

        Public Sub SetViewRange(value As PlanViewRange)
            Changing()
            range = value.Copy()
        End Sub

        Friend Overrides Function Snapshot() As Element
            Dim c = CType(MyBase.Snapshot(), ViewPlan)
            c.range = range.Copy()
            Return c
        End Function
    End Class

    ''' <summary>A sheet; its number is unique in the document (compared without case).</summary>
    Public Class ViewSheet
        Inherits View

        Private mNumber As String = ""

        Public Sub New()
            SetCategory(BuiltInCategory.OST_Sheets)
        End Sub

        Public Shared Function Create(doc As Document, titleBlockTypeId As ElementId) As ViewSheet
            If titleBlockTypeId <> ElementId.InvalidElementId AndAlso Not TypeOf doc.GetElement(titleBlockTypeId) Is FamilySymbol Then
                Throw New ArgumentException("titleBlockTypeId is not a title block type.")
            End If
            Dim sheet As New ViewSheet()
            doc.AddElement(sheet)
            Dim n = 101
            Do While sheet.NumberTaken("A" & n)
                n += 1
            Loop
            sheet.SheetNumber = "A" & n
            sheet.Name = "Unnamed"
            Return sheet
        End Function

        Private Function NumberTaken(number As String) As Boolean
            Return Document.Elements.OfType(Of ViewSheet)().Any(Function(s) s IsNot Me AndAlso String.Equals(s.mNumber, number, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Property SheetNumber As String
            Get
                Return mNumber
            End Get
            Set(value As String)
                If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("The sheet number is empty.")
                If Document IsNot Nothing AndAlso NumberTaken(value) Then Throw New ArgumentException("Sheet number " & value & " is already in use.")
                Changing()
                mNumber = value
            End Set
        End Property
    End Class

    Public Class ViewSheetSet
        Inherits Element

        Public Property Views As New ViewSet

        Friend Overrides Function Snapshot() As Element
            Dim c = CType(MyBase.Snapshot(), ViewSheetSet)
            c.Views = Views.Copy()
            Return c
        End Function
    End Class
#End Region
End Namespace

Namespace Autodesk.Revit.DB.Architecture
    Public Class Room
        Inherits Element
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Electrical
    Public Class ElectricalSystem
        Inherits Element
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Mechanical
    Public Class MechanicalSystem
        Inherits Element
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Plumbing
    Public Class PipingSystem
        Inherits Element
    End Class
End Namespace
