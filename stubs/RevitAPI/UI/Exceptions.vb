' Stand-in for the Revit API (Autodesk.Revit.Exceptions): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.Exceptions

    ''' <summary>Thrown when the user cancels an operation, such as a pick (Esc).</summary>
    Public Class OperationCanceledException
        Inherits System.OperationCanceledException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
