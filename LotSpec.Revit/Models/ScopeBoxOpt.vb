Imports System.ComponentModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Models
''' <summary>
''' Scope box option: the box's contents are deleted when no condition holds, or moved from the
''' condition's "from" point (two reference planes) to its "to" point when one does. bb, Area,
''' Views and Elems are working data the solver fills.
''' </summary>
Public Class ScopeBoxOpt
    Public Property ScopeBox As Element
    ''' <summary>
    ''' Starts with one empty condition for a scope box that has no option yet.
    ''' </summary>
    Public Property Conditions As New ObservableCollection(Of ScopeBoxOptCond)
    Public Property bb As BoundingBoxXYZ
    Public Property Area As Double
    Public Property Elems As New List(Of Element)
    Public Property Views As New List(Of View)
    Public m_Handler As EditScopeBoxOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New()
        Conditions.Add(New ScopeBoxOptCond(Me, ""))
    End Sub
End Class

''' <summary>
''' Notifies its window when the planes are picked (EditScopeBoxOptHandler sets the planes, then
''' the point).
''' </summary>
Public Class ScopeBoxOptCond
    Implements INotifyPropertyChanged

    Private fromPoint As XYZ
    Private toPoint As XYZ

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property ScopeBoxOpt As ScopeBoxOpt
    Public Property Rule As String
    Public Property FromPlane1 As ReferencePlane
    Public Property FromPlane2 As ReferencePlane
    Public Property ToPlane1 As ReferencePlane
    Public Property ToPlane2 As ReferencePlane
    Public Property FromPlanesSet As Boolean
    Public Property ToPlanesSet As Boolean

    Public Sub New(parent As ScopeBoxOpt, rule As String)
        ScopeBoxOpt = parent
        Me.Rule = rule
    End Sub

    ''' <summary>
    ''' Intersection of FromPlane1 and FromPlane2. Set last after a pick, so it refreshes every
    ''' binding of the condition.
    ''' </summary>
    Public Property xyzFrom As XYZ
        Get
            Return fromPoint
        End Get
        Set(value As XYZ)
            fromPoint = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        End Set
    End Property

    Public Property xyzTo As XYZ
        Get
            Return toPoint
        End Get
        Set(value As XYZ)
            toPoint = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        End Set
    End Property

    ''' <summary>
    ''' True when Rule holds for the options the model was solved with. Every solve saves them
    ''' (SettingTools.SaveSolvedProjectOptions) before it reads scope box options, so this splits
    ''' the boxes to move from the boxes to empty.
    ''' </summary>
    Public ReadOnly Property Checked As Boolean
        Get
            Return SettingTools.SolvedRuleHolds(ScopeBoxOpt.ScopeBox.Document, Rule)
        End Get
    End Property
End Class
End Namespace
