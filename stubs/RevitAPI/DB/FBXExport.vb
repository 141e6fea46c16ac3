' Stand-in for the Revit API (FBX export): the add-in sets no FBX option, and Document.Export
' writes a file per call as the other exports do.
Namespace Autodesk.Revit.DB
    Public Class FBXExportOptions
    End Class

    Partial Public Class Document
        Public Function Export(folder As String, name As String, views As ViewSet, options As FBXExportOptions) As Boolean
            Return ExportFile(folder, name, ".fbx", views.Cast(Of View)().Select(Function(v) v.Id))
        End Function
    End Class
End Namespace
