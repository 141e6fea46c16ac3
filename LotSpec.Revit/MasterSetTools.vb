Imports System.IO
Imports System.Text.RegularExpressions
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

''' <summary>
''' The master set: a model that links the solved file of each option set.
''' </summary>
Public Module MasterSetTools

    Public Function GetSolvedSetRevitLinks(doc As Document) As List(Of RevitLinkModel)
        Return ProjectTools.GetRevitLinks(doc)
    End Function

    Public Function GetSolvedSetCADLinks(doc As Document) As List(Of CADLinkModel)
        Return ProjectTools.GetCADLinks(doc)
    End Function

    ''' <summary>
    ''' The option set code elem carries (MasterSetDataSchema); for a view without one, that of a
    ''' link instance in it, as CAD Link Views tag the DWG link. "" when there is none.
    ''' </summary>
    Public Function GetMasterSetCode(doc As Document, elem As Element) As String
        Dim schema = MySchemas.MasterSetDataSchema
        Dim data = elem.GetEntity(schema)
        If Not data.IsValid AndAlso TypeOf elem Is View Then
            data = New FilteredElementCollector(doc).OfClass(GetType(ImportInstance)).Where(Function(i) i.OwnerViewId = elem.Id).
                Select(Function(i) i.GetEntity(schema)).FirstOrDefault(Function(e) e.IsValid)
        End If
        Return If(data IsNot Nothing AndAlso data.IsValid, If(data.Get(Of String)("OptionSetCode"), ""), "")
    End Function

    ''' <summary>
    ''' Links (relative path, one instance at the origin) every solved model of each set, found as
    ''' &lt;project folder&gt;\&lt;OptionSetsCategory&gt;\&lt;set code&gt;\*.rvt, that is not
    ''' linked yet, and tags the link type with the set's code (MasterSetDataSchema) so that the
    ''' link lists and DeleteMasterSetViews know it. Revit's backups (name.0001.rvt) are skipped.
    ''' </summary>
    Public Sub InsertSolvedRevitLinks(doc As Document, sets As List(Of OptSet))
        Dim projectDir = LotSpecDefaults.GetProjectDir(doc).FullName
        Dim linked = ProjectTools.GetRevitLinks(doc).Select(Function(l) l.FilePath.ToLower).ToList
        Using t As New Transaction(doc, "Insert Solved Revit Links")
            t.Start()
            For Each os In sets
                Dim setDir As New DirectoryInfo(Path.Combine(projectDir, LotSpecDefaults.OptionSetsCategory, os.Code))
                If Not setDir.Exists Then Continue For
                For Each fi In setDir.GetFiles("*.rvt")
                    If Regex.IsMatch(fi.Name, "\.\d{4}\.rvt$", RegexOptions.IgnoreCase) OrElse linked.Contains(fi.FullName.ToLower) Then Continue For
                    Dim result = RevitLinkType.Create(doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(fi.FullName), New RevitLinkOptions(True))
                    RevitLinkInstance.Create(doc, result.ElementId)
                    Dim ent As New Entity(MySchemas.MasterSetDataSchema)
                    ent.Set(Of String)("OptionSetCode", os.Code)
                    ent.Set(Of String)("SourceViewName", "")
                    doc.GetElement(result.ElementId).SetEntity(ent)
                    linked.Add(fi.FullName.ToLower)
                Next
            Next
            t.Commit()
        End Using
    End Sub

End Module
