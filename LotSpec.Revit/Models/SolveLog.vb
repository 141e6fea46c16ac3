Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' What one solve (or settings save) reports: whether it failed, LotSpec's own messages, and the
''' Revit failures ExtApp.CheckWarnings collects while the log is set.
''' </summary>
Public Class SolveLog
    Public Property Request As SolveRequest
    Public Property Failed As Boolean
    Public Property LotSpecFailureMessages As New List(Of LotSpec.Common.Models.FailureMessage)
    Public Property RevitFailureMessages As New List(Of FailureMessageModel)

    Public Sub New(r As SolveRequest)
        Request = r
    End Sub
End Class

''' <summary>
''' A copy of one Revit failure message. Id is unique per message, so two messages that say the
''' same about the same element differ only by Id (ProjectTools.RemoveDuplicateFailureMessages).
''' </summary>
Public Class FailureMessageModel
    Public Property Id As String = Guid.NewGuid().ToString()
    Public Property FailingElementIds As List(Of ElementId)
    Public Property Severity As String
    Public Property DefaultResolution As String = ""
    Public Property Description As String

    Public Sub New(doc As Document, fm As Autodesk.Revit.DB.FailureMessage)
        FailingElementIds = fm.GetFailingElements().ToList
        Severity = fm.GetSeverity().ToString
        If fm.HasResolutions() Then DefaultResolution = fm.GetDefaultResolutionCaption()
        Description = fm.GetDescriptionText()
    End Sub
End Class
End Namespace
