Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Enums

Namespace Models
''' <summary>
''' Exterior opening auto-dimension option on a door or window: per condition, the view, the
''' wall sides and the opening points (left, right, centre) to dimension.
''' </summary>
Public Class ExtOpeningAutoDim
    Inherits ObjectOptBase

    ''' <summary>
    ''' Starts with one condition without a view, which marks an opening without an option.
    ''' </summary>
    Public Property Conditions As New ObservableCollection(Of ExtOpeningAutoDimCond)
    Public m_Handler As EditExtOpeningAutoDimHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New()
        Conditions.Add(New ExtOpeningAutoDimCond(Me, ""))
    End Sub

    ''' <summary>
    ''' Usable by the browser and the solver: the opening still exists with a point location, and
    ''' every condition names a view (SolveTools.GetExtOpeningAutoDim drops all conditions of an
    ''' opening once one of their views is gone).
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Elem IsNot Nothing AndAlso Elem.IsValidObject AndAlso TypeOf Elem.Location Is LocationPoint AndAlso
                Conditions.Count > 0 AndAlso Conditions.All(Function(c) c.ViewId IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Resolves each condition's stored view id to the view the editor selects.
    ''' </summary>
    Public Sub PrepareForEdit(doc As Document)
        For Each c In Conditions
            c.SelView = If(c.ViewId Is Nothing, Nothing, TryCast(doc.GetElement(c.ViewId), View))
            If c.SelView IsNot Nothing Then c.ViewName = c.SelView.Name
        Next
    End Sub

    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        Return SameItems(Conditions, DirectCast(o, ExtOpeningAutoDim).Conditions,
                         Function(a, b) a.Rule = b.Rule AndAlso IdOf(a.ViewId) = IdOf(b.ViewId) AndAlso
                             a.IsFront = b.IsFront AndAlso a.IsBack = b.IsBack AndAlso a.IsLeft = b.IsLeft AndAlso a.IsRight = b.IsRight AndAlso
                             a.DimLeft = b.DimLeft AndAlso a.DimRight = b.DimRight AndAlso a.DimCenter = b.DimCenter)
    End Function
End Class

Public Class ExtOpeningAutoDimCond
    Public ReadOnly Property ExtOpeningAutoDim As ExtOpeningAutoDim
    Public Property ViewId As ElementId
    Public Property ViewName As String
    Public Property SelView As View
    Public Property IsFront As Boolean
    Public Property IsBack As Boolean
    Public Property IsLeft As Boolean
    Public Property IsRight As Boolean
    Public Property DimLeft As Boolean
    Public Property DimRight As Boolean
    Public Property DimCenter As Boolean
    Public Property Rule As String

    Public Sub New(parent As ExtOpeningAutoDim, rule As String)
        ExtOpeningAutoDim = parent
        Me.Rule = rule
    End Sub

    ''' <summary>
    ''' The wall side the solver dimensions the opening on: the first side set (front, back, left,
    ''' right), or None while the rule fails for the options the model was solved with.
    ''' </summary>
    Public ReadOnly Property Compass As ExtPosition
        Get
            If Not String.IsNullOrEmpty(Rule) AndAlso Not SettingTools.SolvedRuleHolds(ExtOpeningAutoDim.Elem.Document, Rule) Then Return ExtPosition.None
            If IsFront Then Return ExtPosition.WallFront
            If IsBack Then Return ExtPosition.WallBack
            If IsLeft Then Return ExtPosition.WallLeft
            If IsRight Then Return ExtPosition.WallRight
            Return ExtPosition.None
        End Get
    End Property
End Class
End Namespace
