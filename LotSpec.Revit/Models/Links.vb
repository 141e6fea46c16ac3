Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models

Namespace Models
''' <summary>
''' One master set view mapping (MasterSetViewMapSchema): for source views of SourceViewType, a
''' value (of kind SourceValueType) that goes into the target view's parameter TargetParameterId.
''' </summary>
Public Class MasterSetViewMap
    Public Property SourceValueType As Integer
    Public Property SourceViewType As Integer
    Public Property SourceValue As String = ""
    Public Property TargetParameterId As Integer
End Class

''' <summary>
''' A linked Revit model and the option set whose solved file it is (an empty OptSet for other
''' links).
''' </summary>
Public Class RevitLinkModel
    Public Property RevitLinkType As RevitLinkType
    Public Property OptionSet As OptSet
    Public Property FilePath As String

    Public Sub New(t As RevitLinkType, os As OptSet)
        RevitLinkType = t
        OptionSet = os
        FilePath = LinkPath(t)
    End Sub

    ''' <summary>
    ''' The linked file's full path, or the link's name when it has no file reference.
    ''' </summary>
    Friend Shared Function LinkPath(t As ElementType) As String
        If Not t.IsExternalFileReference() Then Return t.Name
        Return ModelPathUtils.ConvertModelPathToUserVisiblePath(t.GetExternalFileReference().GetAbsolutePath())
    End Function
End Class

''' <summary>
''' A linked CAD file, the option set it was exported for and the name of the view it came from.
''' </summary>
Public Class CADLinkModel
    Public Property CADLinkType As CADLinkType
    Public Property OptionSet As OptSet
    Public Property ViewName As String
    Public Property FilePath As String

    Public Sub New(t As CADLinkType, os As OptSet, viewName As String)
        CADLinkType = t
        OptionSet = os
        Me.ViewName = viewName
        FilePath = RevitLinkModel.LinkPath(t)
    End Sub
End Class
End Namespace
