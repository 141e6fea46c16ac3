Imports System.ComponentModel
Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' Batch property option, stored on the project information: a property option applied to every
''' element of one category that passes the filters, plus the elements that include the option
''' and minus those that exclude it (Include/ExcludeBatchOptionsSchema hold its Id).
''' </summary>
Public Class BatchPropertyOpt
    Public Property Id As Guid
    Public Property Name As String = ""
    Public Property CategoryId As ElementId
    Public Property IsDisabled As Boolean
    Public Property PropertyOpt As PropertyOpt
    Public Property Filters As New ObservableCollection(Of BatchPropertyOptFilter)
    Public Property HasErrors As Boolean
    Public Property AffectedElems As New List(Of Element)
    Public Property IncludedElems As New List(Of Element)
    Public Property ExcludedElems As New List(Of Element)

    ''' <summary>
    ''' Fills AffectedElems with the category's elements that pass any filter (all of them when
    ''' there is no filter with conditions), and IncludedElems / ExcludedElems with the elements
    ''' that include or exclude this option. applyExceptions (the browser) also adds the included
    ''' and removes the excluded elements from AffectedElems; the solver does that itself.
    ''' </summary>
    Public Sub GetAffectedElements(doc As Document, applyExceptions As Boolean)
        Dim activeFilters = Filters.Where(Function(f) f.Conditions.Count > 0).ToList
        AffectedElems = New FilteredElementCollector(doc).OfCategoryId(CategoryId).WhereElementIsNotElementType().ToElements().
            Where(Function(e) activeFilters.Count = 0 OrElse activeFilters.Any(Function(f) f.Matches(e))).ToList
        IncludedElems = New List(Of Element)
        ExcludedElems = New List(Of Element)
        Dim incSchema = MySchemas.IncludeBatchOptionsSchema, excSchema = MySchemas.ExcludeBatchOptionsSchema
        For Each e In New FilteredElementCollector(doc).WhereElementIsNotElementType()
            If ListsThis(e, incSchema) Then IncludedElems.Add(e)
            ' The excluded entry is the AffectedElems instance when there is one, so that the
            ' solver's AffectedElems.Remove finds it.
            If ListsThis(e, excSchema) Then ExcludedElems.Add(If(AffectedElems.FirstOrDefault(Function(a) a.Id.IntegerValue = e.Id.IntegerValue), e))
        Next
        If applyExceptions Then
            AffectedElems = AffectedElems.Where(Function(a) Not ExcludedElems.Any(Function(x) x.Id.IntegerValue = a.Id.IntegerValue)).ToList
            AffectedElems.AddRange(IncludedElems.Where(Function(i) Not AffectedElems.Any(Function(a) a.Id.IntegerValue = i.Id.IntegerValue) AndAlso
                                                           Not ExcludedElems.Any(Function(x) x.Id.IntegerValue = i.Id.IntegerValue)))
        End If
    End Sub

    Private Function ListsThis(e As Element, schema As ExtensibleStorage.Schema) As Boolean
        Dim ent = e.GetEntity(schema)
        Return ent.IsValid AndAlso ent.Get(Of IList(Of Guid))("GUIDS").Contains(Id)
    End Function

    ''' <summary>
    ''' Loads the editor's data for the property option (from its sample element) and the filters.
    ''' </summary>
    Public Sub PrepareForEdit(doc As Document)
        PropertyOpt.PrepareForEdit(doc)
        For Each f In Filters
            f.PrepareForEdit(doc)
        Next
    End Sub
End Class

''' <summary>
''' One filter: an element passes when every condition holds. FilterDisplay is the filter as text.
''' </summary>
Public Class BatchPropertyOptFilter
    Implements INotifyPropertyChanged

    Private display As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property BatchPropertyOpt As BatchPropertyOpt
    Public Property Conditions As New ObservableCollection(Of BatchPropertyOptFilterCond)
    ''' <summary>
    ''' True while the conditions are being loaded; the display is not rebuilt meanwhile.
    ''' </summary>
    Public Property IsLoading As Boolean

    Public Sub New(parent As BatchPropertyOpt)
        BatchPropertyOpt = parent
    End Sub

    Public Property FilterDisplay As String
        Get
            Return display
        End Get
        Set(value As String)
            display = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(FilterDisplay)))
        End Set
    End Property

    ''' <summary>
    ''' Reads each condition's parameter and value back for the editor, from the parameters of the
    ''' option's sample element.
    ''' </summary>
    Public Sub PrepareForEdit(doc As Document)
        Dim props = BatchPropertyOpt.PropertyOpt.Properties
        If props.Count = 0 Then props = ProjectTools.GetElementProperties(doc, BatchPropertyOpt.PropertyOpt.Elem)
        For Each c In Conditions
            c.LoadSelection(props)
        Next
        UpdateFilterDisplay(Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds FilterDisplay, e.g. "Type = Door: 900x2100 AND Mark &lt;&gt; A". sender is unused
    ''' (it lets the call serve as an event handler).
    ''' </summary>
    Public Sub UpdateFilterDisplay(sender As Object)
        If IsLoading Then Return
        FilterDisplay = String.Join(" AND ", Conditions.Select(Function(c) c.DisplayText))
    End Sub

    Friend Function Matches(e As Element) As Boolean
        Return Conditions.All(Function(c) c.Matches(e))
    End Function
End Class

''' <summary>
''' A filter condition: the element's parameter equals (IsEqual) or differs from the value.
''' </summary>
Public Class BatchPropertyOptFilterCond
    Inherits ParameterValueCond

    Public ReadOnly Property BatchPropertyOptFilter As BatchPropertyOptFilter
    Public Property IsEqual As Boolean = True

    Public Sub New(f As BatchPropertyOptFilter)
        BatchPropertyOptFilter = f
    End Sub

    ''' <summary>
    ''' Compares like the solver sets values: ElementId by id, text and integers as text, lengths
    ''' and other doubles by their display text. A missing parameter never equals.
    ''' </summary>
    Friend Function Matches(e As Element) As Boolean
        Dim p As Parameter = If(ParameterId Is Nothing, Nothing, e.get_Parameter(CType(ParameterId.IntegerValue, BuiltInParameter)))
        Dim equal As Boolean
        If p Is Nothing Then
            equal = False
        ElseIf p.StorageType = StorageType.ElementId Then
            equal = ElementId IsNot Nothing AndAlso p.AsElementId().IntegerValue = ElementId.IntegerValue
        ElseIf p.StorageType = StorageType.Integer Then
            equal = p.AsInteger().ToString = OptValue
        ElseIf p.StorageType = StorageType.Double Then
            equal = String.Equals(p.AsValueString(), OptValue, StringComparison.OrdinalIgnoreCase)
        Else
            equal = p.AsString() = OptValue
        End If
        Return equal = IsEqual
    End Function

    Friend ReadOnly Property DisplayText As String
        Get
            Dim sample = BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem
            Dim name As String = "?"
            If SelProperty IsNot Nothing Then
                name = SelProperty.Parameter.Definition.Name
            ElseIf ParameterId IsNot Nothing AndAlso sample IsNot Nothing AndAlso sample.get_Parameter(CType(ParameterId.IntegerValue, BuiltInParameter)) IsNot Nothing Then
                name = sample.get_Parameter(CType(ParameterId.IntegerValue, BuiltInParameter)).Definition.Name
            End If
            Dim value As String = OptValue
            If SelEnumValue IsNot Nothing Then
                value = SelEnumValue.Name
            ElseIf ElementId IsNot Nothing AndAlso sample IsNot Nothing AndAlso sample.Document.GetElement(ElementId) IsNot Nothing Then
                value = sample.Document.GetElement(ElementId).Name
            End If
            Return name & If(IsEqual, " = ", " <> ") & value
        End Get
    End Property
End Class
End Namespace
