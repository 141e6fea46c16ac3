Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Models
''' <summary>
''' Property option: conditions that set one parameter of the element each when their rule holds.
''' </summary>
Public Class PropertyOpt
    Inherits ObjectOptBase

    ''' <summary>
    ''' Starts with one empty condition, which the editor shows for an element without an option.
    ''' </summary>
    Public Property Conditions As ObservableCollection(Of PropertyOptCond)
    Public Property SelCond As PropertyOptCond
    ''' <summary>
    ''' Editable parameters of Elem, filled by PrepareForEdit.
    ''' </summary>
    Public Property Properties As New List(Of PropertyModel)
    Public m_Handler As EditPropertyOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New(elem As Element)
        Me.Elem = elem
        Conditions = New ObservableCollection(Of PropertyOptCond) From {New PropertyOptCond(Me, "")}
    End Sub

    ''' <summary>
    ''' Loads what the editor offers: the editable parameters of Elem, and per condition the chosen
    ''' parameter with its stored value read back as enum or yes/no value.
    ''' </summary>
    Public Sub PrepareForEdit(doc As Document)
        Properties = ProjectTools.GetElementProperties(doc, Elem)
        For Each c In Conditions
            c.LoadSelection(Properties)
        Next
    End Sub

    ''' <summary>
    ''' Options are only shared within one category, because the editor offers the parameters of
    ''' a single element.
    ''' </summary>
    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        Dim po = DirectCast(o, PropertyOpt)
        Return CategoryIdOf(Elem) = CategoryIdOf(po.Elem) AndAlso
            SameItems(Conditions, po.Conditions, Function(a, b) a.Rule = b.Rule AndAlso a.SameValue(b))
    End Function
End Class

''' <summary>
''' A value for one parameter: ParameterId (a BuiltInParameter id) with ElementId or OptValue as
''' stored. SelProperty, SelEnumValue and YesNoValue are the editor's form of that value; the
''' save code turns them back into text.
''' </summary>
Public MustInherit Class ParameterValueCond
    Public Property ParameterId As ElementId
    Public Property ElementId As ElementId
    Public Property OptValue As String = ""
    Public Property InitialOptValue As String
    Public Property SelProperty As PropertyModel
    Public Property SelEnumValue As EnumModel
    Public Property YesNoValue As Boolean

    ''' <summary>
    ''' Picks SelProperty out of props by ParameterId and reads OptValue back into SelEnumValue
    ''' (enum value text) or YesNoValue ("1"/"0").
    ''' </summary>
    Friend Sub LoadSelection(props As List(Of PropertyModel))
        If ParameterId Is Nothing Then Return
        SelProperty = props.FirstOrDefault(Function(p) p.Parameter.Id.IntegerValue = ParameterId.IntegerValue)
        If SelProperty Is Nothing Then Return
        SelEnumValue = SelProperty.EnumValues.FirstOrDefault(Function(ev) ev.Value.ToString = OptValue)
        If SelProperty.Parameter.Definition.ParameterType = ParameterType.YesNo Then YesNoValue = (OptValue = "1")
    End Sub

    Friend Function SameValue(c As ParameterValueCond) As Boolean
        Return IdOf(ParameterId) = IdOf(c.ParameterId) AndAlso IdOf(ElementId) = IdOf(c.ElementId) AndAlso OptValue = c.OptValue
    End Function

    Private Shared Function IdOf(id As Autodesk.Revit.DB.ElementId) As Integer
        Return If(id Is Nothing, -1, id.IntegerValue)
    End Function
End Class

Public Class PropertyOptCond
    Inherits ParameterValueCond

    Public ReadOnly Property PropertyOpt As PropertyOpt
    Public Property Rule As String
    Public Property InitialParameter As Parameter

    Public Sub New(parent As PropertyOpt, rule As String)
        PropertyOpt = parent
        Me.Rule = rule
    End Sub
End Class
End Namespace
