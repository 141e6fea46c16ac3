Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' One editable parameter of an element, as listed by ProjectTools.GetElementProperties.
''' </summary>
Public Class PropertyModel
    Private ReadOnly doc As Document
    Private elemValues As List(Of Element)

    Public Property Parameter As Parameter
    ''' <summary>
    ''' Named values of an integer parameter that holds an enum; empty for other parameters.
    ''' </summary>
    Public Property EnumValues As List(Of EnumModel)

    Public Sub New(doc As Document, p As Parameter)
        Me.doc = doc
        Parameter = p
        EnumValues = ProjectTools.GetParameterEnumValues(p)
    End Sub

    ''' <summary>
    ''' Choices for an ElementId parameter (similar types, levels, line styles ...). Read on first
    ''' use, because GetParameterElementValues may scan the whole model.
    ''' </summary>
    Public ReadOnly Property ElementValues As List(Of Element)
        Get
            If elemValues Is Nothing Then elemValues = ProjectTools.GetParameterElementValues(doc, Parameter)
            Return elemValues
        End Get
    End Property
End Class

''' <summary>
''' One named value of an enum-valued integer parameter. Value is the integer the parameter
''' stores, so Value.ToString is the text a property option saves and the solver converts back.
''' </summary>
Public Class EnumModel
    Public Property Name As String
    Public Property Value As Integer

    Public Sub New(name As String, value As Integer)
        Me.Name = name
        Me.Value = value
    End Sub
End Class
End Namespace
