Imports System.IO
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI

Namespace Commands

    ''' <summary>
    ''' CAD link views: for each DWG an option-set solve exported (&lt;project folder&gt;\
    ''' &lt;OptionSetsCategory&gt;\&lt;set code&gt;\*.dwg, described by the .xml beside it) that is
    ''' not linked yet, a drafting view named after the file with the DWG linked into it only. The
    ''' view is a master set view of its source view (MasterSetViewSchema), the link carries its set
    ''' and source view name (MasterSetDataSchema), as GetCADLinks reads them.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class InsertSolvedDWGLinks
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Try
                ' Read first: GetCADLinks runs its own transaction.
                Dim linked = ProjectTools.GetCADLinks(doc).Select(Function(l) l.FilePath.ToLower()).ToList()
                Dim draftingType = New FilteredElementCollector(doc).OfClass(GetType(ViewFamilyType)).Cast(Of ViewFamilyType).
                    First(Function(vft) vft.ViewFamily = ViewFamily.Drafting)
                Dim setsDir = Path.Combine(LotSpecDefaults.GetProjectDir(doc).FullName, LotSpecDefaults.OptionSetsCategory)
                Dim count = 0
                Using t As New Transaction(doc, "Insert Solved DWG Links")
                    t.Start()
                    For Each os In LotSpecXml.GetOptSets(LotSpecDefaults.GetLotSpecXML(doc))
                        Dim setDir As New DirectoryInfo(Path.Combine(setsDir, os.Code))
                        If Not setDir.Exists Then Continue For
                        For Each dwg In setDir.GetFiles("*.dwg")
                            If linked.Contains(dwg.FullName.ToLower()) Then Continue For
                            Dim xmlFile = Path.ChangeExtension(dwg.FullName, ".xml")
                            Dim info = If(File.Exists(xmlFile), XDocument.Load(xmlFile).Root, New XElement("ExportedView"))

                            Dim v = ViewDrafting.Create(doc, draftingType.Id)
                            v.Name = Path.GetFileNameWithoutExtension(dwg.Name)
                            Dim scale = If(CType(info.Attribute("ViewScale"), Integer?), 0)
                            If scale > 0 Then v.Scale = scale
                            Dim viewEnt As New Entity(MySchemas.MasterSetViewSchema)
                            viewEnt.Set(Of Integer)("SourceViewId", If(CType(info.Attribute("ViewId"), Integer?), -1))
                            v.SetEntity(viewEnt)

                            Dim linkId As ElementId = Nothing
                            doc.Link(dwg.FullName, New DWGImportOptions With {.ThisViewOnly = True, .Placement = ImportPlacement.Origin}, v, linkId)
                            Dim dataEnt As New Entity(MySchemas.MasterSetDataSchema)
                            dataEnt.Set(Of String)("OptionSetCode", os.Code)
                            dataEnt.Set(Of String)("SourceViewName", If(CStr(info.Attribute("ViewName")), v.Name))
                            doc.GetElement(linkId).SetEntity(dataEnt)
                            count += 1
                        Next
                    Next
                    t.Commit()
                End Using
                TaskDialog.Show("LotSpec", "CAD link views created: " & count & ".")
                Return Result.Succeeded
            Catch ex As Exception
                message = ex.Message
                Return Result.Failed
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Revit link views: for the selected views (else the active view) and each option set whose
    ''' solved model is linked (MasterSetDataSchema on the link type), a copy of the view named
    ''' "view - set" that hides the other sets' links and takes the option set view template and
    ''' scope box of the Master Set Settings. It is a master set view of its source
    ''' (MasterSetViewSchema) for its set (MasterSetDataSchema); copies made before are kept.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class CreateSolvedRevitLinkViews
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim doc As Document = uidoc.Document
            Dim sources = uidoc.Selection.GetElementIds().Select(Function(id) doc.GetElement(id)).OfType(Of View).ToList()
            If sources.Count = 0 Then sources.Add(doc.ActiveView)
            sources = sources.Where(Function(v) v IsNot Nothing AndAlso v.CanViewBeDuplicated(ViewDuplicateOption.Duplicate)).ToList()
            Dim links = ProjectTools.GetRevitLinks(doc).Where(Function(l) l.OptionSet.Code <> "").ToList()
            If sources.Count = 0 OrElse links.Count = 0 Then
                TaskDialog.Show("LotSpec", "Select the views to copy, and link the solved option sets first (Link Manager).")
                Return Result.Succeeded
            End If

            Dim viewSchema = MySchemas.MasterSetViewSchema, dataSchema = MySchemas.MasterSetDataSchema
            Dim instances = New FilteredElementCollector(doc).OfClass(GetType(RevitLinkInstance)).ToList()
            ' "source view id|set code" of the copies made before.
            Dim made = New FilteredElementCollector(doc).OfClass(GetType(View)).
                Where(Function(v) v.GetEntity(viewSchema).IsValid AndAlso v.GetEntity(dataSchema).IsValid).
                Select(Function(v) v.GetEntity(viewSchema).Get(Of Integer)("SourceViewId") & "|" & v.GetEntity(dataSchema).Get(Of String)("OptionSetCode")).ToList()
            Dim templateId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema)
            Dim template = If(templateId Is Nothing, Nothing, TryCast(doc.GetElement(templateId), View))
            Dim scopeBoxId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema)
            Dim count = 0
            Try
                Using t As New Transaction(doc, "Create Solved Revit Link Views")
                    t.Start()
                    For Each src In sources
                        For Each code In links.Select(Function(l) l.OptionSet.Code).Distinct().ToList()
                            If made.Contains(src.Id.IntegerValue & "|" & code) Then Continue For
                            Dim v = CType(doc.GetElement(src.Duplicate(ViewDuplicateOption.Duplicate)), View)
                            v.Name = src.Name & " - " & code
                            Dim others = links.Where(Function(l) l.OptionSet.Code <> code).Select(Function(l) l.RevitLinkType.Id).ToList()
                            Dim hide = instances.Where(Function(i) others.Contains(i.GetTypeId())).Select(Function(i) i.Id).ToList()
                            If hide.Count > 0 Then v.HideElements(hide)
                            If template IsNot Nothing AndAlso template.ViewType = v.ViewType Then v.ViewTemplateId = templateId
                            Dim crop = v.get_Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP)
                            If scopeBoxId IsNot Nothing AndAlso crop IsNot Nothing AndAlso Not crop.IsReadOnly Then crop.Set(scopeBoxId)

                            Dim viewEnt As New Entity(viewSchema)
                            viewEnt.Set(Of Integer)("SourceViewId", src.Id.IntegerValue)
                            v.SetEntity(viewEnt)
                            Dim dataEnt As New Entity(dataSchema)
                            dataEnt.Set(Of String)("OptionSetCode", code)
                            dataEnt.Set(Of String)("SourceViewName", src.Name)
                            v.SetEntity(dataEnt)
                            count += 1
                        Next
                    Next
                    t.Commit()
                End Using
            Catch ex As Exception
                message = ex.Message
                Return Result.Failed
            End Try
            TaskDialog.Show("LotSpec", "Revit link views created: " & count & ".")
            Return Result.Succeeded
        End Function
    End Class

End Namespace
