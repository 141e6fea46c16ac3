' Stand-in for the Revit API (Autodesk.Revit.DB.Document): Revit is the host program and is not rebuilt.
Namespace Autodesk.Revit.DB
    Public Class Document
        Public Property PathName As String = ""
        Public Property Title As String = ""
        Public Property IsModelInCloud As Boolean = False
    End Class
End Namespace
