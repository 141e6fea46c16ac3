Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Models
''' <summary>
''' Text option on a text note: conditions that add a prefix, replace the text or add a suffix.
''' </summary>
Public Class TextOpt
    Inherits ObjectOptBase

    ''' <summary>
    ''' Starts with one empty condition, which the editor shows for a note without an option.
    ''' </summary>
    Public Property Conditions As ObservableCollection(Of TextOptCond)
    Public Property SelCond As TextOptCond
    Public m_Handler As EditTextOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New(elem As Element)
        Me.Elem = elem
        Conditions = New ObservableCollection(Of TextOptCond) From {New TextOptCond(Me, "")}
    End Sub

    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        Return SameItems(Conditions, DirectCast(o, TextOpt).Conditions,
                         Function(a, b) a.Rule = b.Rule AndAlso a.Prefix = b.Prefix AndAlso a.Text = b.Text AndAlso
                                        a.Suffix = b.Suffix AndAlso a.ReplaceText = b.ReplaceText)
    End Function
End Class

Public Class TextOptCond
    Public ReadOnly Property TextOpt As TextOpt
    Public Property Rule As String
    Public Property Prefix As String = ""
    Public Property Text As String = ""
    Public Property Suffix As String = ""
    Public Property ReplaceText As Boolean

    Public Sub New(parent As TextOpt, rule As String)
        TextOpt = parent
        Me.Rule = rule
    End Sub
End Class
End Namespace
