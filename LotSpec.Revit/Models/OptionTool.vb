Imports Autodesk.Revit.DB

Namespace Models
Public Enum OptionToolType
    ObjectOption
    PropertyOption
    TextOption
    TransformOption
    ScopeBoxOption
    GlobalParameterOption
    ExtOpeningAutoDim
    WorksetOption
End Enum

''' <summary>
''' Which elements SolveTools.GetPropertyOptions reads: all, all but group instances, or group
''' instances only (the solver alternates the last two, since solving a group can bring new
''' members with options).
''' </summary>
Public Enum PropertyOptionCollectMode
    All
    ExcludeGroups
    GroupsOnly
End Enum

''' <summary>
''' One row of the option browser: an option as text and the elements that share it.
''' </summary>
Public Class OptionTool
    Public Property Type As OptionToolType
    Public Property Text As String
    Public Property Elems As List(Of Element)
    Public Property HasErrors As Boolean

    Public Sub New(t As OptionToolType, text As String, elems As IEnumerable(Of Element), hasErrors As Boolean)
        Type = t
        Me.Text = text
        Me.Elems = elems.ToList
        Me.HasErrors = hasErrors
    End Sub

    ''' <summary>
    ''' The option kind in words, as in "Remove Transform Option".
    ''' </summary>
    Public ReadOnly Property TypeDisplay As String
        Get
            Select Case Type
                Case OptionToolType.ObjectOption : Return "Object"
                Case OptionToolType.PropertyOption : Return "Property"
                Case OptionToolType.TextOption : Return "Text"
                Case OptionToolType.TransformOption : Return "Transform"
                Case OptionToolType.ScopeBoxOption : Return "Scope Box"
                Case OptionToolType.GlobalParameterOption : Return "Global Parameter"
                Case OptionToolType.ExtOpeningAutoDim : Return "Exterior Opening Auto Dim"
                Case Else : Return "Workset"
            End Select
        End Get
    End Property
End Class
End Namespace
