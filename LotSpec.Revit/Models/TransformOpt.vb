Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Models
''' <summary>
''' Transform option: the first condition whose rule holds rotates, mirrors, moves or copies the
''' element.
''' </summary>
Public Class TransformOpt
    Inherits ObjectOptBase

    ''' <summary>
    ''' Starts with one empty condition; SolveTools.GetTransformOption replaces it only for
    ''' elements that carry the option.
    ''' </summary>
    Public Property Conditions As New ObservableCollection(Of TransformOptCond)
    Public m_Handler As EditTransOptHandler
    Public m_ExEvent As ExternalEvent

    Public Sub New()
        Conditions.Add(New TransformOptCond(Me, ""))
    End Sub

    Protected Overrides Function SameAs(o As ObjectOptBase) As Boolean
        Return SameItems(Conditions, DirectCast(o, TransformOpt).Conditions,
                         Function(a, b) a.Rule = b.Rule AndAlso a.Copy = b.Copy AndAlso
                             a.Translate = b.Translate AndAlso a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z AndAlso
                             a.Rotate = b.Rotate AndAlso a.RotateAngle = b.RotateAngle AndAlso
                             IdOf(a.RotatePlane1) = IdOf(b.RotatePlane1) AndAlso IdOf(a.RotatePlane2) = IdOf(b.RotatePlane2) AndAlso
                             a.Mirror = b.Mirror AndAlso IdOf(a.MirrorPlane) = IdOf(b.MirrorPlane))
    End Function
End Class

''' <summary>
''' X, Y and Z are inches and RotateAngle is degrees, as shown in the editor.
''' </summary>
Public Class TransformOptCond
    Public ReadOnly Property TransformOpt As TransformOpt
    Public Property Rule As String
    Public Property Translate As Boolean
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property Rotate As Boolean
    Public Property RotateAngle As Double
    Public Property RotatePlane1 As ReferencePlane
    Public Property RotatePlane2 As ReferencePlane
    Public Property RotatePlanesSet As Boolean
    Public Property Mirror As Boolean
    Public Property MirrorPlane As ReferencePlane
    Public Property MirrorPlaneSet As Boolean
    Public Property Copy As Boolean

    Public Sub New(parent As TransformOpt, rule As String)
        TransformOpt = parent
        Me.Rule = rule
    End Sub
End Class
End Namespace
