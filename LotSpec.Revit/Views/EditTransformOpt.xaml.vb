Imports System.Windows
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Edits the conditions of a transform option: per rule a move (X, Y, Z), a rotation about the
''' intersection of two reference planes, a mirror about a plane, and copy. Modeless, its buttons
''' go to the EditTransOptHandler on EditOpt; modal (Option Browser), OK returns True and the
''' caller saves.
''' </summary>
Public Class EditTransformOpt
    Private _EditOpt As TransformOpt
    ''' <summary>
    ''' The option as stored, to tell whether EditOpt holds unsaved changes.
    ''' </summary>
    Public Property OriginalOpt As TransformOpt
    Public Property SelCond As TransformOptCond
    ''' <summary>
    ''' The reference planes of the document, offered for rotating and mirroring.
    ''' </summary>
    Public Property RefPlanes As List(Of ReferencePlane)

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
        RefPlanes = New FilteredElementCollector(v.Document).OfClass(GetType(ReferencePlane)).Cast(Of ReferencePlane).
            OrderBy(Function(p) p.Name).ToList
    End Sub

    ''' <summary>
    ''' The plane boxes select by reference, so each plane of the option is replaced by the listed
    ''' plane with its id (Nothing if it is gone).
    ''' </summary>
    Public Property EditOpt As TransformOpt
        Get
            Return _EditOpt
        End Get
        Set(value As TransformOpt)
            _EditOpt = value
            For Each c In value.Conditions
                c.RotatePlane1 = Listed(c.RotatePlane1)
                c.RotatePlane2 = Listed(c.RotatePlane2)
                c.MirrorPlane = Listed(c.MirrorPlane)
            Next
        End Set
    End Property

    Private Function Listed(p As ReferencePlane) As ReferencePlane
        If p Is Nothing OrElse Not p.IsValidObject Then Return Nothing
        Return RefPlanes.FirstOrDefault(Function(r) r.Id.IntegerValue = p.Id.IntegerValue)
    End Function

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditTransOptRequest.RefreshLabels)
    End Sub

    Protected Overrides Function NewCond() As Object
        Return New TransformOptCond(EditOpt, "")
    End Function

    ''' <summary>
    ''' A rotation needs two planes that intersect and a mirror needs a plane; otherwise the save
    ''' would drop them silently.
    ''' </summary>
    Private Function Ready() As Boolean
        CommitEdits()
        For Each c In EditOpt.Conditions
            c.RotatePlanesSet = c.RotatePlane1 IsNot Nothing AndAlso c.RotatePlane2 IsNot Nothing
            c.MirrorPlaneSet = c.MirrorPlane IsNot Nothing
            If c.Rotate AndAlso (Not c.RotatePlanesSet OrElse ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(c.RotatePlane1),
                                                                                       ProjectTools.GetLineFromRefPlane(c.RotatePlane2)) Is Nothing) Then
                Return Refuse(String.Format("Choose two intersecting rotate planes for the rule ""{0}"".", c.Rule))
            End If
            If c.Mirror AndAlso Not c.MirrorPlaneSet Then
                Return Refuse(String.Format("Choose a mirror plane for the rule ""{0}"".", c.Rule))
            End If
        Next
        Return RulesOk(EditOpt.Conditions.Select(Function(c) c.Rule))
    End Function

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditTransOptRequest.Save)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Finish(True, EditOpt.m_Handler, EditOpt.m_ExEvent, EditTransOptRequest.SaveAndClose)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        Dim changed = EditOpt.FindDuplicate(New List(Of TransformOpt) From {OriginalOpt}, Nothing, Nothing) Is Nothing
        If Not changed OrElse Ask("Discard the unsaved changes?") Then Finish(False, EditOpt.m_Handler, EditOpt.m_ExEvent, EditTransOptRequest.Close)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditTransformOpt Is Me Then
            ExtApp.thisApp.EditTransformOpt = Nothing
        End If
    End Sub
End Class
End Namespace
