' Stand-in for the Revit API (Autodesk.Revit.DB.Events): arguments of the document events the
' add-in handles.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.DB.Events
    ''' <summary>
    ''' Revit derives these arguments from its post-event base, which adds a Status; this stub
    ''' carries only the document.
    ''' </summary>
    Public Class DocumentSavedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document

        Friend Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentSavedAsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document

        Friend Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class FailuresProcessingEventArgs
        Inherits EventArgs
        Private ReadOnly accessor As FailuresAccessor
        Private result As FailureProcessingResult = FailureProcessingResult.Continue

        Friend Sub New(accessor As FailuresAccessor)
            Me.accessor = accessor
        End Sub

        Public Function GetFailuresAccessor() As FailuresAccessor
            Return accessor
        End Function

        Public Sub SetProcessingResult(value As FailureProcessingResult)
            result = value
        End Sub

        Public Function GetProcessingResult() As FailureProcessingResult
            Return result
        End Function
    End Class
End Namespace
