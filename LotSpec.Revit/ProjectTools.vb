' Helpers, mostly Revit document extension methods, for option rules kept as extensible-storage
' entities on elements: reading links and option data, drawing and removing in-view option labels,
' saving edited options, listing candidate parameter values, counting invalid rules and running a
' bulk find and replace. A label refresh collects options through SolveTools, groups them with
' FindDuplicate, deletes the old labels with DeleteOptionLabels and places new notes. Each note is
' tagged with an empty entity of its label schema so the next refresh can find it. Label and
' delete methods need the caller's open transaction; the Save methods, GetLineStyles and the copy
' helper start their own.
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Interop
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Analysis
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Dynamo.Applications
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Common.LotSpecXml
Imports LotSpec.Revit.Views

''' <summary>
''' Members marked with the Extension attribute can be called as if they were methods of their first
''' argument's type; the rest are plain module functions.
''' </summary>
Public Module ProjectTools
    ''' <summary>
    ''' Starts Dynamo inside the running Revit session without its UI and runs the graph file at
    ''' path. It returns Succeeded once the run has been requested, and Failed when the file is
    ''' missing or any step throws; the exception itself is discarded.
    ''' </summary>
    <Extension()>
    Public Function ExecuteDynamo(ByVal uiapp As UIApplication, path As String) As Autodesk.Revit.UI.Result
        Try

            ' Checked before Dynamo is started, so a missing graph returns at once without
            ' starting anything.
            If (Not File.Exists(path)) Then
                Return Result.Failed
            End If

            ' Journal options handed to the Dynamo command. The Boolean values travel as their
            ' ToString text, because the journal data is a string-to-string map.
            Dim journalData As IDictionary(Of String, String) = New Dictionary(Of String, String) From {
                {"dynShowUI", False.ToString()},
                {"dynAutomation", True.ToString()},
                {"dynPath", ""},
                {"dynPathExecute", True.ToString()},
                {"dynForceManualRun", False.ToString()},
                {"dynModelShutDown", True.ToString()},
                {"dynModelNodesInfo", False.ToString()}
            }

            ' Packs the live UIApplication and the journal map into the command data object that
            ' DynamoRevit.ExecuteCommand takes.
            Dim indata As New DynamoRevitCommandData
            indata.Application = uiapp
            indata.JournalData = journalData
            Dim dv As New Dynamo.Applications.DynamoRevit

            ' Must run before the two calls below. They go through the static
            ' DynamoRevit.RevitDynamoModel, which is only touched here after this command has
            ' started Dynamo.
            dv.ExecuteCommand(indata)
            'dynamo has been started


            DynamoRevit.RevitDynamoModel.OpenFileFromPath(path, True)

            ' OpenFileFromPath is called with True as its second argument, and ForceRun then
            ' executes the opened graph; a failure in either one lands in the Catch and becomes
            ' Failed.
            DynamoRevit.RevitDynamoModel.ForceRun()

            Return Result.Succeeded
        Catch ex As Exception
            Return Result.Failed
        End Try
    End Function

    ''' <summary>
    ''' Copies a single element from one document into another with the identity transform, inside a
    ''' transaction on the target document. It returns the id of the new element, or Nothing when
    ''' the copy returned no ids. Because it starts its own transaction, the target document must
    ''' have none open.
    ''' </summary>
    <Extension()>
    Public Function DuplicateElementAcrossDocuments(ByVal fromDocument As Document, ByVal elementId As ElementId, ByVal toDocument As Document) As ElementId
        Dim elementsIdToCopy As List(Of ElementId) = New List(Of ElementId)()
        elementsIdToCopy.Add(elementId)

        Dim copiedElementIds As ICollection(Of ElementId)
        Using transaction = New Transaction(toDocument, "Duplicate elements")
            transaction.Start()
            copiedElementIds = ElementTransformUtils.CopyElements(fromDocument, elementsIdToCopy, toDocument, Transform.Identity, Nothing)
            transaction.Commit()
        End Using

        ' ElementAtOrDefault yields Nothing for an empty result, since ElementId is a reference
        ' type; when more than one id comes back, only the first is returned.
        Return copiedElementIds.ElementAtOrDefault(0)
    End Function

    ''' <summary>
    ''' Removes near-identical messages from the shared RevitFailureMessages list. Two messages
    ''' count as duplicates when their ids differ but each has exactly one failing element, that
    ''' element is the same, and severity, default resolution and description match ignoring case.
    ''' Messages with zero or several failing elements are never removed.
    ''' </summary>
    Public Sub RemoveDuplicateFailureMessages()
        Dim DupFound = True
        While DupFound
            DupFound = False
            ' Iterates over a ToList copy so the Remove below does not disturb this enumeration,
            ' while the Where inside still reads the live list.
            For Each fmm As FailureMessageModel In ExtApp.thisApp.sl.RevitFailureMessages.ToList
                Dim DupList = ExtApp.thisApp.sl.RevitFailureMessages.Where(Function(fmmTmp) fmmTmp.Id.ToLower <> fmm.Id.ToLower AndAlso fmmTmp.FailingElementIds.Count = 1 AndAlso fmm.FailingElementIds.Count = 1 AndAlso fmmTmp.FailingElementIds(0) = fmm.FailingElementIds(0) AndAlso fmmTmp.Severity.ToLower = fmm.Severity.ToLower AndAlso fmmTmp.DefaultResolution.ToLower = fmm.DefaultResolution.ToLower AndAlso fmmTmp.Description.ToLower = fmm.Description.ToLower).ToList
                If DupList.Count > 0 Then
                    ' Exit For after a single removal restarts the outer While with a fresh
                    ' snapshot, and the loop ends only after a full pass finds nothing. Example:
                    ' with duplicates A, B and C in that order, the first pass removes B, the
                    ' second removes C, and the third finds nothing, so A is kept.
                    ExtApp.thisApp.sl.RevitFailureMessages.Remove(DupList(0))
                    DupFound = True
                    Exit For
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Returns the family instance this element is nested in, or Nothing when the element is not a
    ''' FamilyInstance or the instance has no parent component.
    ''' </summary>
    <Extension()>
    Public Function GetSuperComponent(ByVal elem As Element) As Element
        Dim SuperComponent As Element = Nothing
        If TypeOf elem Is FamilyInstance Then
            Dim fi As FamilyInstance = elem
            SuperComponent = fi.SuperComponent
        End If
        Return SuperComponent
    End Function

    ''' <summary>
    ''' The views, sheets and elements of one raw category that carry the master set view entity
    ''' (DeleteMasterSetViews, Quick Sheets).
    ''' </summary>
    Public Function GetMasterSetViews(ByVal doc As Document) As List(Of Element)
        ' Membership is decided only by a valid entity of MasterSetViewSchema; the category filter
        ' just narrows the candidates first.
        Dim schem As Schema = MySchemas.MasterSetViewSchema
        Dim collector As FilteredElementCollector
        collector = New FilteredElementCollector(doc)
        Dim filters As New List(Of ElementFilter)
        filters.Add(New ElementCategoryFilter(BuiltInCategory.OST_Views))
        ' A raw category id cast to BuiltInCategory, ORed with the view and sheet categories so
        ' that one collector covers all three.
        filters.Add(New ElementCategoryFilter(CType(-2000573, BuiltInCategory)))
        filters.Add(New ElementCategoryFilter(BuiltInCategory.OST_Sheets))
        collector.WherePasses(New LogicalOrFilter(filters))
        ' GetEntity is evaluated on every candidate; elements without the schema entity return an
        ' invalid entity and are dropped.
        Return collector.Where(Function(elem) elem.GetEntity(schem).IsValid).ToList
    End Function

    ''' <summary>
    ''' Deletes the master set views (GetMasterSetViews). Outside a preview solve, it also deletes
    ''' link types that carry master set data. The caller must have a transaction open.
    ''' </summary>
    <Extension()>
    Public Sub DeleteMasterSetViews(ByVal doc As Document, ByVal IsPreviewSolve As Boolean)
        Dim schem2 As Schema = MySchemas.MasterSetDataSchema
        Dim ids As ICollection(Of ElementId) = New List(Of ElementId)
        ' Ids are gathered first and removed in a single doc.Delete call at the end, so the views
        ' and the link types go together.
        For Each elem As Element In GetMasterSetViews(doc)
            ids.Add(elem.Id)
        Next

        ' Link types are recognized by a valid entity of MasterSetDataSchema, the same test
        ' GetRevitLinks uses to read their option set code.
        If Not IsPreviewSolve Then
            Dim fec As New FilteredElementCollector(doc)
            Dim list As List(Of Element) = fec.OfClass(GetType(RevitLinkType)).ToList
            Dim RevitLinkList = list.Where(Function(elem) elem.GetEntity(schem2).IsValid)
            For Each elem As Element In RevitLinkList
                ids.Add(elem.Id)
            Next
        End If

        ' doc.Delete is only called when there is something to delete, and it needs the caller's
        ' open transaction.
        If ids.Count > 0 Then doc.Delete(ids)
    End Sub

    ''' <summary>
    ''' Finds the last saved path of the current model by scanning the recording journal. It keeps
    ''' every line containing Jrn.BasicFileInfo, takes the last one, and cuts out the text between
    ''' the LastSavePath marker and the first .rvt that follows. The result is returned only when
    ''' that file exists; otherwise, including when no such line was recorded, the empty string is
    ''' returned.
    ''' </summary>
    <Extension()>
    Function GetLocalCacheFile(ByVal app As Application) As String
        Dim cachepath As String = ""
        Dim jns As New List(Of String)
        ' FileShare.ReadWrite lets the journal be read while it is still held open for writing.
        Using fs As FileStream = New FileStream(app.RecordingJournalFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using r As StreamReader = New StreamReader(fs)
                While True
                    Dim line As String = r.ReadLine()
                    If line Is Nothing Then
                        Exit While
                    End If
                    If line.Contains("Jrn.BasicFileInfo") Then jns.Add(line)
                End While
            End Using
        End Using

        If jns.Count > 0 Then
            Dim pathMarker As String = "Rvt.Attr.LastSavePath:"
            Dim rvtExtension As String = ".rvt"
            ' The last matching line is used, so the most recently written entry wins.
            Dim jrn As String = jns(jns.Count - 1)
            ' Everything up to and including the marker is dropped, and the remainder is then cut
            ' just after the first ".rvt". Example: for a line containing "...LastSavePath:X.rvt,
            ' Y", the first Substring leaves "X.rvt, Y" and the second leaves "X.rvt". Any
            ' character directly after the colon is kept.
            jrn = jrn.Substring(jrn.IndexOf(pathMarker) + pathMarker.Length)
            cachepath = jrn.Substring(0, jrn.IndexOf(rvtExtension) + rvtExtension.Length)
        End If

        ' The existence check is the final gate, so a path that was parsed but is not on disk also
        ' yields the empty result.
        If Not File.Exists(cachepath) Then
            Return ""
        Else
            Return cachepath
        End If
    End Function

    ''' <summary>
    ''' Builds one model per top-level Revit link type, skipping nested links. Each model is tagged
    ''' with the option set code read from the type's MasterSetDataSchema entity, or with a default
    ''' OptSet when the type has no such entity. The list is sorted by option set code, then by file
    ''' path.
    ''' </summary>
    <Extension()>
    Public Function GetRevitLinks(ByVal doc As Document) As List(Of RevitLinkModel)
        Dim schem2 As Schema = MySchemas.MasterSetDataSchema
        Dim RevitLinks As New List(Of RevitLinkModel)
        Dim fec As New FilteredElementCollector(doc)
        fec.OfClass(GetType(RevitLinkType))
        For Each elem As Element In fec
            Dim rlt As RevitLinkType = elem
            If rlt.IsNestedLink Then
                Continue For
            End If

            Dim osTmp As New OptSet
            Dim ent As Entity = rlt.GetEntity(MySchemas.MasterSetDataSchema)
            If ent.IsValid Then
                ' Only OptionSetCode is read from the entity; the second OptSet argument is always
                ' the empty string here.
                osTmp = New OptSet(ent.Get(Of String)("OptionSetCode"), "")
            End If

            RevitLinks.Add(New RevitLinkModel(rlt, osTmp))
        Next

        Return RevitLinks.OrderBy(Function(rlm) rlm.OptionSet.Code).ThenBy(Function(rlm) rlm.FilePath).ToList
    End Function

    ''' <summary>
    ''' Lists CAD links in three passes. First it finds view-specific imports that lack their own
    ''' MasterSetDataSchema entity while their owner view has one. Then it copies that view's data
    ''' onto those imports in a transaction of its own. Finally it builds a model for every import
    ''' whose type is an externally referenced CADLinkType. When legacy imports exist, the
    ''' transaction means no other transaction may be open. Results are sorted by code, view name,
    ''' then file path.
    ''' </summary>
    <Extension()>
    Public Function GetCADLinks(ByVal doc As Document) As List(Of CADLinkModel)
        Dim schem2 As Schema = MySchemas.MasterSetDataSchema
        Dim CADLinks As New List(Of CADLinkModel)
        Dim fec As New FilteredElementCollector(doc)
        fec.OfClass(GetType(ImportInstance))
        Dim iiList As List(Of ImportInstance) = fec.Select(Function(iiTmp) CType(iiTmp, ImportInstance)).ToList
        Dim iiListToUpgrade As New List(Of ImportInstance)

        For Each ii In iiList
            Dim ownerViewId As ElementId = ii.OwnerViewId
            ' Only imports placed in a single view can be upgraded, since the data is taken from
            ' their owner view.
            If ownerViewId = ElementId.InvalidElementId Then
                Continue For
            End If

            Dim cadType As Element = doc.GetElement(ii.GetTypeId)
            If TypeOf cadType Is CADLinkType Then
                Dim ct As CADLinkType = cadType
                Dim os As New OptSet
                Dim SourceView As String = ""
                Dim ent As Entity = ii.GetEntity(MySchemas.MasterSetDataSchema)
                If ent.IsValid = False Then
                    Dim vSourceDefiner As View = doc.GetElement(ownerViewId)
                    ' The owner view is read as a View; an import qualifies only when the view
                    ' carries master set data and the import itself does not.
                    If vSourceDefiner.GetEntity(MySchemas.MasterSetDataSchema).IsValid Then
                        iiListToUpgrade.Add(ii)
                    End If
                End If
            End If
        Next

        ' Writing happens only after the read pass, and only when there is something to upgrade,
        ' so a document without legacy imports is left unmodified.
        If iiListToUpgrade.Count > 0 Then
            Using tx As New Transaction(doc, "Upgrade Legacy Master Set CAD Links")
                tx.Start()
                For Each ii In iiListToUpgrade

                    Dim ownerViewId As ElementId = ii.OwnerViewId
                    If ownerViewId = ElementId.InvalidElementId Then
                        Continue For
                    End If

                    Dim os As New OptSet
                    Dim SourceView As String = ""
                    Dim vSourceDefiner As View = doc.GetElement(ownerViewId)
                    Dim ent2 As Entity = vSourceDefiner.GetEntity(MySchemas.MasterSetDataSchema)
                    If ent2.IsValid Then
                        ' The view's OptionSetCode and SourceViewName are copied into a new entity
                        ' on the import, so the listing pass below and later calls read them from
                        ' the import directly.
                        os = New OptSet(ent2.Get(Of String)("OptionSetCode"), "")
                        SourceView = ent2.Get(Of String)("SourceViewName")
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of String)("OptionSetCode", os.Code)
                        ent3.Set(Of String)("SourceViewName", SourceView)
                        ii.SetEntity(ent3)
                    End If
                Next
                tx.Commit()
            End Using
        End If

        ' Runs over all imports again, including those without an owner view, so an import without
        ' an entity still appears with a default OptSet and an empty view name.
        For Each ii In iiList
            Dim cadType As Element = doc.GetElement(ii.GetTypeId)
            If TypeOf cadType Is CADLinkType Then
                Dim ct As CADLinkType = doc.GetElement(ii.GetTypeId)
                ' Only link types that refer to an external file or external resource are listed;
                ' other imports are left out.
                If ct.IsExternalFileReference OrElse ct.RefersToExternalResourceReferences Then
                    Dim os As New OptSet
                    Dim SourceView As String = ""
                    Dim ent As Entity = ii.GetEntity(MySchemas.MasterSetDataSchema)
                    If ent.IsValid Then
                        os = New OptSet(ent.Get(Of String)("OptionSetCode"), "")
                        SourceView = ent.Get(Of String)("SourceViewName")
                    End If
                    CADLinks.Add(New CADLinkModel(ct, os, SourceView))
                End If
            End If
        Next

        Return CADLinks.OrderBy(Function(clm) clm.OptionSet.Code).ThenBy(Function(clm) clm.ViewName).ThenBy(Function(clm) clm.FilePath).ToList
    End Function

    ''' <summary>
    ''' Removes every kind of option label, either in the whole document or, when v is given, only
    ''' among elements the view-scoped collector returns. The six label schemas are handed to
    ''' DeleteOptionLabels one after another, all inside the caller's transaction.
    ''' </summary>
    <Extension()>
    Public Sub DeleteAllOptionLabels(ByVal doc As Document, Optional ByVal v As View = Nothing)
        DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, v)
    End Sub

    ''' <summary>
    ''' Deletes every non-type element that carries an entity of the given schema. Label notes and
    ''' arcs are created with an empty entity of their label schema, so passing a label schema
    ''' removes exactly the labels of that kind. The doc.Delete call needs an open transaction.
    ''' </summary>
    <Extension()>
    Public Sub DeleteOptionLabels(ByVal doc As Document, ByVal schem As Schema, Optional ByVal v As View = Nothing)
        Dim collector As FilteredElementCollector
        ' Nothing means the whole document; a view restricts the search to the elements the
        ' collector returns for that view id.
        If v Is Nothing Then
            collector = New FilteredElementCollector(doc)
        Else
            collector = New FilteredElementCollector(doc, v.Id)
        End If
        collector.WhereElementIsNotElementType()
        Dim defElemList = collector.Where(Function(elem) elem.GetEntity(schem).IsValid)
        Dim ids As ICollection(Of ElementId) = New List(Of ElementId)
        For Each elem As Element In defElemList
            ids.Add(elem.Id)
        Next
        If ids.Count > 0 Then doc.Delete(ids)
    End Sub

    ''' <summary>
    ''' Decides whether two elements sit close enough for their labels to be grouped. Each element
    ''' gets an anchor point from its bounding box in the active view, and the method returns True
    ''' when the two anchors are closer than GroupLabelsMaxObjectDistance. Both elements must have a
    ''' bounding box in the active view.
    ''' </summary>
    <Extension()>
    Public Function GroupInPlaceOptionLabels(ByVal doc As Document, ByVal ps As ProjectSettings, ByVal e1 As Element, ByVal e2 As Element) As Boolean
        Dim bbxy As BoundingBoxXYZ = e1.get_BoundingBox(doc.ActiveView)
        Dim bbxy2 As BoundingBoxXYZ = e2.get_BoundingBox(doc.ActiveView)
        Dim anchor1 As XYZ
        Dim anchor2 As XYZ
        If TypeOf doc.ActiveView Is ViewPlan Then
            ' In plan views a small element is anchored at its XY center and a large one at its
            ' max X/Y corner, with Z set to 0. Example: with CenterLabelMaxObjectExtents 5, a box
            ' from (0,0,0) to (1,1,3) has diagonal √11 ≈ 3.3 and is anchored at (0.5, 0.5, 0). A
            ' box from (0,0,0) to (8,2,0) has diagonal ≈ 8.2 and is anchored at (8, 2, 0).
            If bbxy.Min.DistanceTo(bbxy.Max) < ps.CenterLabelMaxObjectExtents Then
                anchor1 = New XYZ((bbxy.Min.X + bbxy.Max.X) / 2, (bbxy.Min.Y + bbxy.Max.Y) / 2, 0)
            Else
                anchor1 = New XYZ(bbxy.Max.X, (bbxy.Max.Y), 0)
            End If
            If bbxy2.Min.DistanceTo(bbxy2.Max) < ps.CenterLabelMaxObjectExtents Then
                anchor2 = New XYZ((bbxy2.Min.X + bbxy2.Max.X) / 2, (bbxy2.Min.Y + bbxy2.Max.Y) / 2, 0)
            Else
                anchor2 = New XYZ(bbxy2.Max.X, (bbxy2.Max.Y), 0)
            End If
        Else
            ' Outside plan views the full 3D box center is used for both elements, whatever their
            ' size.
            anchor1 = New XYZ((bbxy.Min.X + bbxy.Max.X) / 2, (bbxy.Min.Y + bbxy.Max.Y) / 2, (bbxy.Min.Z + bbxy.Max.Z) / 2)
            anchor2 = New XYZ((bbxy2.Min.X + bbxy2.Max.X) / 2, (bbxy2.Min.Y + bbxy2.Max.Y) / 2, (bbxy2.Min.Z + bbxy2.Max.Z) / 2)
        End If
        ' The comparison is strict: anchors exactly GroupLabelsMaxObjectDistance apart are not
        ' grouped.
        If anchor1.DistanceTo(anchor2) < ps.GroupLabelsMaxObjectDistance Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Refreshes every kind of option label in the active view; ErrorsOnly limits each kind to
    ''' options with a failing rule. Each step deletes and creates elements, so the caller must hold
    ''' an open transaction.
    ''' </summary>
    <Extension()>
    Public Sub AddAllOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        AddAllObjectOptionLabels(doc, ErrorsOnly)
        AddAllPropertyOptionLabels(doc, ErrorsOnly)
        AddAllTextOptionLabels(doc, ErrorsOnly)
        AddAllTransformOptionLabels(doc, ErrorsOnly)
        AddAllExtOpeningAutoDimLabels(doc, ErrorsOnly)
        ' Scope box labels are only drawn when the active view is a plan view.
        If TypeOf doc.ActiveView Is ViewPlan Then AddAllScopeBoxOptionLabels(doc, ErrorsOnly)
    End Sub

    ''' <summary>
    ''' Rebuilds the Keep If labels for object options in the active view. Each element's option is
    ''' read again through SolveTools.GetObjectOption and filtered for errors when ErrorsOnly is
    ''' set. It is then merged with an equal option already collected, so elements that
    ''' FindDuplicate matches share one note, with one leader per element.
    ''' </summary>
    <Extension()>
    Public Sub AddAllObjectOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim ObjectOpts As New List(Of ObjectOpt)

        For Each oopt In SolveTools.GetObjectOptions(doc, doc.ActiveView)
            Dim elem As Element = oopt.Elem
            Dim opt = SolveTools.GetObjectOption(elem)
            ' In ErrorsOnly mode a rule that validates (ValidRule returns Nothing) skips the
            ' element, so only failing rules get labels.
            If ErrorsOnly Then
                Dim optRule = New OptRule(xstring, opt.Rule)
                Dim ruleError = optRule.ValidRule(xstring)
                If ruleError Is Nothing Then Continue For
            End If
            ' The first element seen becomes the representative of its group; later matches only
            ' add their element to its Elems.
            Dim dup = opt.FindDuplicate(ObjectOpts, doc, ps)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                ObjectOpts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next

        ' Old labels of this kind are removed only after collection and just before the new ones
        ' are placed, so a refresh replaces the previous set in the active view instead of adding
        ' to it.
        DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, doc.ActiveView)

        AddObjectOptionLabels(doc, ObjectOpts)
    End Sub

    ''' <summary>
    ''' Same refresh flow as the object labels, for property options collected with
    ''' PropertyOptionCollectMode.All in the active view.
    ''' </summary>
    <Extension()>
    Public Sub AddAllPropertyOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim PropertyOpts As New List(Of PropertyOpt)

        For Each popt In SolveTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, doc.ActiveView)
            Dim elem As Element = popt.Elem
            Dim opt = SolveTools.GetPropertyOption(doc, elem, False)
            ' A property option counts as erroneous when any condition has a failing rule, no
            ' ParameterId, a parameter the element does not have, or an ElementId parameter
            ' without a target id. The first failing condition ends the check.
            ' GetOptionRuleErrorCount counts the same four cases.
            If ErrorsOnly Then
                Dim CondError As Boolean = False
                For Each cond In opt.Conditions
                    Dim optRule = New OptRule(xstring, cond.Rule)
                    Dim ruleError = optRule.ValidRule(xstring)
                    If ruleError IsNot Nothing OrElse cond.ParameterId Is Nothing Then
                        CondError = True
                        Exit For
                    Else
                        ' The parameter is looked up by casting the stored id's integer value to
                        ' BuiltInParameter.
                        Dim p = opt.Elem.get_Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter))
                        If p Is Nothing Then
                            CondError = True
                            Exit For
                        End If
                        If p.StorageType = StorageType.ElementId AndAlso (cond.ElementId Is Nothing OrElse cond.ElementId = ElementId.InvalidElementId) Then
                            CondError = True
                            Exit For
                        End If
                    End If

                Next
                ' In ErrorsOnly mode, options whose conditions all pass are skipped here; outside
                ' that mode every option goes on to grouping.
                If CondError = False Then Continue For
            End If
            Dim dup = opt.FindDuplicate(PropertyOpts, doc, ps)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                PropertyOpts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next

        DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, doc.ActiveView)

        AddPropertyOptionLabels(doc, PropertyOpts)
    End Sub

    ''' <summary>
    ''' Text option labels follow the same refresh flow. In ErrorsOnly mode an option is labelled
    ''' when at least one condition rule fails validation.
    ''' </summary>
    <Extension()>
    Public Sub AddAllTextOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim TextOpts As New List(Of TextOpt)

        For Each topt In SolveTools.GetTextOptions(doc, doc.ActiveView)
            Dim elem As Element = topt.Elem
            Dim opt = SolveTools.GetTextOption(doc, elem)
            If ErrorsOnly Then
                Dim CondError As Boolean = False
                For Each cond In opt.Conditions
                    Dim optRule = New OptRule(xstring, cond.Rule)
                    Dim ruleError = optRule.ValidRule(xstring)
                    If ruleError IsNot Nothing Then
                        CondError = True
                        Exit For
                    End If
                Next
                If CondError = False Then Continue For
            End If
            Dim dup = opt.FindDuplicate(TextOpts, doc, ps)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                TextOpts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next

        DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, doc.ActiveView)

        AddTextOptionLabels(doc, TextOpts)
    End Sub

    ''' <summary>
    ''' Transform option labels follow the same refresh flow and error test as text options.
    ''' </summary>
    <Extension()>
    Public Sub AddAllTransformOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim TransformOpts As New List(Of TransformOpt)

        For Each topt In SolveTools.GetTransformOptions(doc, doc.ActiveView)
            Dim elem As Element = topt.Elem
            Dim opt = SolveTools.GetTransformOption(doc, elem)
            If ErrorsOnly Then
                Dim CondError As Boolean = False
                For Each cond In opt.Conditions
                    Dim optRule = New OptRule(xstring, cond.Rule)
                    Dim ruleError = optRule.ValidRule(xstring)
                    If ruleError IsNot Nothing Then
                        CondError = True
                        Exit For
                    End If
                Next
                If CondError = False Then Continue For
            End If
            Dim dup = opt.FindDuplicate(TransformOpts, doc, ps)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                TransformOpts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next

        DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)

        AddTransformOptionLabels(doc, TransformOpts)
    End Sub

    ''' <summary>
    ''' Scope box labels differ from the other kinds: options are not grouped with FindDuplicate and
    ''' no project settings are read, so each scope box gets its own arcs and notes.
    ''' </summary>
    <Extension()>
    Public Sub AddAllScopeBoxOptionLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ScopeBoxOpts = SolveTools.GetScopeBoxOptions(doc, doc.ActiveView, Nothing, False, False)
        Dim ScopeBoxOptsTmp As New List(Of ScopeBoxOpt)

        ' ErrorsOnly keeps a scope box when any of its conditions has a failing rule; without it,
        ' the collected list is used as it is.
        If ErrorsOnly Then
            For Each so In ScopeBoxOpts
                Dim CondError As Boolean = False
                For Each cond In so.Conditions
                    Dim optRule = New OptRule(xstring, cond.Rule)
                    Dim ruleError = optRule.ValidRule(xstring)
                    If ruleError IsNot Nothing Then
                        CondError = True
                        Exit For
                    End If
                Next
                If CondError Then
                    ScopeBoxOptsTmp.Add(so)
                End If
            Next
        Else
            ScopeBoxOptsTmp = ScopeBoxOpts
        End If

        DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, doc.ActiveView)

        AddScopeBoxOptionLabels(doc, ScopeBoxOptsTmp)
    End Sub

    ''' <summary>
    ''' Exterior opening auto-dimension labels follow the same refresh flow, except that options are
    ''' collected with Nothing instead of the active view. Conditions with an empty rule are left
    ''' out of the error check, and the notes are still placed in the active view.
    ''' </summary>
    <Extension()>
    Public Sub AddAllExtOpeningAutoDimLabels(ByVal doc As Document, Optional ByVal ErrorsOnly As Boolean = False)
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim ExtOpeningAutoDims As New List(Of ExtOpeningAutoDim)

        For Each eoad In SolveTools.GetExtOpeningAutoDims(doc, Nothing)
            Dim elem = eoad.Elem
            Dim opt = SolveTools.GetExtOpeningAutoDim(doc, elem)
            If ErrorsOnly Then
                Dim CondError As Boolean = False
                ' Empty rules are filtered out here, so an auto-dimension condition without a rule
                ' never makes its option count as an error.
                For Each cond In opt.Conditions.Where(Function(c) Not String.IsNullOrEmpty(c.Rule))
                    Dim optRule = New OptRule(xstring, cond.Rule)
                    Dim ruleError = optRule.ValidRule(xstring)
                    If ruleError IsNot Nothing Then
                        CondError = True
                        Exit For
                    End If
                Next
                If CondError = False Then Continue For
            End If
            Dim dup = opt.FindDuplicate(ExtOpeningAutoDims, doc, ps)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                ExtOpeningAutoDims.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next

        DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, doc.ActiveView)

        AddExtOpeningAutoDimLabels(doc, ExtOpeningAutoDims)
    End Sub

    ''' <summary>
    ''' Writes one Keep If note per object option that has a rule. The text note type comes from the
    ''' option label text type project setting. When that setting returns Nothing, the document's
    ''' default TextNoteType is used.
    ''' </summary>
    <Extension()>
    Public Sub AddObjectOptionLabels(ByVal doc As Document, ByVal ObjectOpts As List(Of ObjectOpt))
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim schem As Schema = MySchemas.ObjectOptionLabelSchema
        Dim rad As Double = 0.0
        Dim p As New XYZ(Math.Cos(rad), Math.Sin(rad), 0.0)
        Dim xyz As XYZ = p.Normalize
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        For Each oopt In ObjectOpts
            ' Options without a rule get no label. Example: the rule "R" yields the text "Keep If
            ' R".
            If String.IsNullOrEmpty(oopt.Rule) Then
                Continue For
            End If

            Dim txt = "Keep If " & oopt.Rule
            AddInPlaceOptionLabels(doc, ps, oopt, txt, OptLabelTextTypeId, schem)
        Next
    End Sub

    ''' <summary>
    ''' Builds one note per transform option. For each condition with a rule it writes a line "If
    ''' &lt;rule&gt; Then", followed by a marker-prefixed line for each of translate, rotate, mirror
    ''' and copy that applies. Options that end up with no text get no note.
    ''' </summary>
    <Extension()>
    Public Sub AddTransformOptionLabels(ByVal doc As Document, ByVal TransformOpts As List(Of TransformOpt))
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim schem As Schema = MySchemas.TransformOptionLabelSchema
        Dim rad As Double = 0.0
        Dim p As New XYZ(Math.Cos(rad), Math.Sin(rad), 0.0)
        Dim xyz As XYZ = p.Normalize
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        For Each topt In TransformOpts
            Dim txt = ""

            For Each tcond In topt.Conditions
                Dim CondHasValue As Boolean = False
                Dim ChangeDetected As Boolean = False
                If String.IsNullOrEmpty(tcond.Rule) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf
                txt = txt & "If " & tcond.Rule & " Then"
                ' Translation is shown whenever the offset is non-zero, whatever the Translate
                ' flag says. Example: rule R with X 12, Y and Z 0 and Mirror set gives three
                ' lines: "If R Then", a translate line ending in "12, 0, 0", and a mirror line.
                If Not (tcond.X = 0 AndAlso tcond.Y = 0 AndAlso tcond.Z = 0) Then
                    txt = txt & vbCrLf & Chr(&H95) & " Translate " & CStr(tcond.X) & ", " & CStr(tcond.Y) & ", " & CStr(tcond.Z)
                    CondHasValue = True
                End If
                ' Rotation is listed only when Rotate is set and the angle is non-zero, so an
                ' angle of 0 adds no line even with Rotate on.
                If tcond.Rotate AndAlso Not tcond.RotateAngle = 0 Then
                    txt = txt & vbCrLf & Chr(&H95) & " Rotate " & CStr(tcond.RotateAngle) & Chr(176)
                    ChangeDetected = True
                End If
                If tcond.Mirror Then
                    txt = txt & vbCrLf & Chr(&H95) & " Mirror"
                End If
                If tcond.Copy Then
                    txt = txt & vbCrLf & Chr(&H95) & " Copy"
                End If
            Next

            If String.IsNullOrEmpty(txt) Then
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, topt, txt, OptLabelTextTypeId, schem)
        Next
    End Sub

    <Extension()>
    Public Sub AddPropertyOptionLabels(ByVal doc As Document, ByVal PropertyOpts As List(Of PropertyOpt))
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim schem As Schema = MySchemas.PropertyOptionLabelSchema
        Dim rad As Double = 0.0
        Dim p As New XYZ(Math.Cos(rad), Math.Sin(rad), 0.0)
        Dim xyz As XYZ = p.Normalize
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        For Each popt In PropertyOpts
            Dim txt = ""

            For Each pcond In popt.Conditions
                If String.IsNullOrEmpty(pcond.Rule) Then
                    Continue For
                End If
                If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf
                txt = txt & "If " & pcond.Rule & " Then"
                ' An absent or invalid ParameterId and a parameter the element lacks both produce
                ' the missing property marker, so a broken condition still shows up in the label.
                If pcond.ParameterId IsNot Nothing AndAlso Not pcond.ParameterId = ElementId.InvalidElementId Then
                    Dim opttarget As Parameter = popt.Elem.get_Parameter(CType(pcond.ParameterId.IntegerValue, BuiltInParameter))
                    If Not opttarget Is Nothing Then
                        txt = txt & vbCrLf & opttarget.Definition.Name & " = "
                        ' ElementId parameters show the referenced element: an ElementType as
                        ' "FamilyName: Name", any other element by its Name, and an id that
                        ' resolves to nothing as the missing family or type marker.
                        If opttarget.StorageType = StorageType.ElementId Then
                            If Not pcond.ElementId Is Nothing AndAlso Not pcond.ElementId = ElementId.InvalidElementId Then
                                Dim elemTarget As Element = doc.GetElement(pcond.ElementId)
                                Dim eType = TryCast(elemTarget, ElementType)
                                If Not eType Is Nothing Then
                                    txt = txt & eType.FamilyName & ": " & eType.Name
                                ElseIf Not elemTarget Is Nothing Then
                                    txt = txt & elemTarget.Name
                                Else
                                    txt = txt & " **MISSING TARGET FAMILY OR TYPE**"
                                End If
                            Else 'If no target type, let the user know.
                                txt = txt & " **MISSING TARGET FAMILY OR TYPE**"
                            End If
                        Else
                            ' All other storage types show the stored OptValue text unchanged.
                            txt = txt & pcond.OptValue
                        End If
                    Else
                        txt = txt & " **MISSING TARGET PROPERTY**"
                    End If
                Else
                    txt = txt & " **MISSING TARGET PROPERTY**"
                End If
            Next

            If String.IsNullOrEmpty(txt) Then
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, popt, txt, OptLabelTextTypeId, schem)
        Next
    End Sub

    ''' <summary>
    ''' Builds one note per text option. Conditions with a rule are separated by an OR line, and
    ''' each one lists the prefix, replacement text and suffix it applies.
    ''' </summary>
    <Extension()>
    Public Sub AddTextOptionLabels(ByVal doc As Document, ByVal TextOpts As List(Of TextOpt))
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim schem As Schema = MySchemas.TextOptionLabelSchema
        Dim rad As Double = 0.0
        Dim p As New XYZ(Math.Cos(rad), Math.Sin(rad), 0.0)
        Dim xyz As XYZ = p.Normalize
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        For Each topt In TextOpts
            Dim txt = ""

            For Each tcond In topt.Conditions
                If String.IsNullOrEmpty(tcond.Rule) Then
                    Continue For
                End If
                ' The OR separator goes only between conditions. Example: condition R1 with prefix
                ' P and condition R2 with suffix S give "If R1 Then", the prefix line, "OR", "If
                ' R2 Then", then the suffix line.
                If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf & "OR" & vbCrLf
                txt = txt & "If " & tcond.Rule & " Then"
                If Not String.IsNullOrEmpty(tcond.Prefix) Then
                    txt = txt & vbCrLf & Chr(&H95) & " Prefix = " & tcond.Prefix
                End If
                ' Replacement text is listed whenever ReplaceText is set, even when Text is empty,
                ' while prefix and suffix lines appear only when they are non-empty.
                If tcond.ReplaceText Then
                    txt = txt & vbCrLf & Chr(&H95) & " Text = " & tcond.Text
                End If
                If Not String.IsNullOrEmpty(tcond.Suffix) Then
                    txt = txt & vbCrLf & Chr(&H95) & " Suffix = " & tcond.Suffix
                End If
            Next

            If String.IsNullOrEmpty(txt) Then
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, topt, txt, OptLabelTextTypeId, schem)
        Next
    End Sub

    ''' <summary>
    ''' Places one text note for an option and draws a leader to each of its elements. The note
    ''' position comes from the union of the elements' bounding boxes in the active view, so every
    ''' element must have such a box. The note gets an empty entity of schem so that
    ''' DeleteOptionLabels can remove it later.
    ''' </summary>
    <Extension()>
    Public Sub AddInPlaceOptionLabels(ByVal doc As Document, ByVal ps As ProjectSettings, ByVal opt As ObjectOptBase, ByVal txt As String, ByVal OptLabelTextTypeId As ElementId, ByVal schem As Schema)
        ' An option that was not grouped has an empty Elems list, so its own element is added
        ' here; this also changes the caller's option object.
        If opt.Elems.Count < 1 Then opt.Elems.Add(opt.Elem)
        ' The first element's box object seeds the union, and its Min and Max are overwritten with
        ' the combined extents below.
        Dim bbxy As BoundingBoxXYZ = opt.Elems(0).get_BoundingBox(doc.ActiveView)
        Dim minX As Double = bbxy.Min.X
        Dim minY As Double = bbxy.Min.Y
        Dim minZ As Double = bbxy.Min.Z
        Dim maxX As Double = bbxy.Max.X
        Dim maxY As Double = bbxy.Max.Y
        Dim maxZ As Double = bbxy.Max.Z
        ' The loop includes the first element again, which leaves the seed values unchanged.
        For Each elem In opt.Elems
            Dim bbxyTmp As BoundingBoxXYZ = elem.get_BoundingBox(doc.ActiveView)
            If bbxyTmp.Min.X < minX Then minX = bbxyTmp.Min.X
            If bbxyTmp.Min.Y < minY Then minY = bbxyTmp.Min.Y
            If bbxyTmp.Min.Z < minZ Then minZ = bbxyTmp.Min.Z
            If bbxyTmp.Max.X > maxX Then maxX = bbxyTmp.Max.X
            If bbxyTmp.Max.Y > maxY Then maxY = bbxyTmp.Max.Y
            If bbxyTmp.Max.Z > maxZ Then maxZ = bbxyTmp.Max.Z
        Next
        bbxy.Min = New XYZ(minX, minY, minZ)
        bbxy.Max = New XYZ(maxX, maxY, maxZ)
        Dim notePoint As XYZ
        ' A single small element gets the note 3 feet up and to the right of its center; anything
        ' larger or grouped gets it 3 feet beyond the max X/Y corner. Both cases place it at mid
        ' Z. Example: one element with box (0,0,0) to (2,2,1) has diagonal 3, so with
        ' CenterLabelMaxObjectExtents 5 the note goes to (4, 4, 0.5).
        If opt.Elems.Count = 1 AndAlso bbxy.Min.DistanceTo(bbxy.Max) < ps.CenterLabelMaxObjectExtents Then
            notePoint = New XYZ(((bbxy.Min.X + bbxy.Max.X) / 2 + 3), ((bbxy.Min.Y + bbxy.Max.Y) / 2 + 3), ((bbxy.Min.Z + bbxy.Max.Z) / 2))
        Else
            notePoint = New XYZ(((bbxy.Max.X + 3)), ((bbxy.Max.Y + 3)), ((bbxy.Min.Z + bbxy.Max.Z) / 2))
        End If

        Dim textnote As TextNote = TextNote.Create(doc, doc.ActiveView.Id, notePoint, txt, OptLabelTextTypeId)
        Dim ent As New Entity(schem)
        textnote.SetEntity(ent)

        For Each elem In opt.Elems
            Dim elemBox As BoundingBoxXYZ = elem.get_BoundingBox(doc.ActiveView)

            Dim leaderEnd As XYZ
            ' Each leader ends at its own element's center when that element is small, or
            ' otherwise at its max X/Y corner at mid Z, using the same size test as the note.
            If elemBox.Min.DistanceTo(elemBox.Max) < ps.CenterLabelMaxObjectExtents Then
                leaderEnd = New XYZ(((elemBox.Min.X + elemBox.Max.X) / 2), ((elemBox.Min.Y + elemBox.Max.Y) / 2), ((elemBox.Min.Z + elemBox.Max.Z) / 2))
            Else
                leaderEnd = New XYZ((elemBox.Max.X), (elemBox.Max.Y), ((elemBox.Min.Z + elemBox.Max.Z) / 2))
            End If

            ' One straight leader is added per element, so a grouped label points at every member
            ' of its group.
            Dim noteLeader As Leader = textnote.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_R)
            noteLeader.End = leaderEnd
        Next
    End Sub

    ''' <summary>
    ''' Draws scope box labels in the active view. A condition with all four reference planes valid
    ''' and distinct from and to points becomes a detail arc between those points, with its rule as
    ''' a rotated note at the arc's middle point. Every other condition's rule is collected into one
    ''' left-aligned note just below the scope box. All created elements get an empty
    ''' ScopeBoxOptionLabelSchema entity for later deletion.
    ''' </summary>
    <Extension()>
    Public Sub AddScopeBoxOptionLabels(ByVal doc As Document, ByVal ScopeBoxOpts As List(Of ScopeBoxOpt))
        Dim schem As Schema = MySchemas.ScopeBoxOptionLabelSchema
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        Dim arcLineStyle As GraphicsStyle = Nothing
        ' The arc line style is optional: when the setting yields no id, the arcs keep their
        ' default style.
        Dim OptLabelLineStyleId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema)
        If Not OptLabelLineStyleId Is Nothing Then arcLineStyle = doc.GetElement(OptLabelLineStyleId)
        Dim v As View = doc.ActiveView
        For Each sbo In ScopeBoxOpts
            ' The scope box's bounding box in the active view decides which side the arc bends
            ' toward and where the fallback note goes.
            Dim bbxy As BoundingBoxXYZ = sbo.ScopeBox.get_BoundingBox(v)
            Dim txt As String = ""
            For Each cond In sbo.Conditions
                If cond.FromPlane1 IsNot Nothing AndAlso cond.FromPlane1.IsValidObject AndAlso
                         cond.FromPlane2 IsNot Nothing AndAlso cond.FromPlane2.IsValidObject AndAlso
                         cond.ToPlane1 IsNot Nothing AndAlso cond.ToPlane1.IsValidObject AndAlso
                         cond.ToPlane2 IsNot Nothing AndAlso cond.ToPlane2.IsValidObject Then
                    Dim xyzFrom As XYZ = cond.xyzFrom
                    Dim xyzTo As XYZ = cond.xyzTo
                    ' Points are compared through their ToString text, so points that print the
                    ' same count as equal and get no arc.
                    If xyzFrom IsNot Nothing AndAlso
                        xyzTo IsNot Nothing AndAlso
                        Not xyzFrom.ToString = xyzTo.ToString Then
                        Dim bShowMark As Boolean = True 'show arrow
                        Dim bShowTextOnTop As Boolean = False
                        Dim bShowTextOnBottom As Boolean = False
                        Dim bShowTextOnLeft As Boolean = False
                        Dim bShowTextOnRight As Boolean = False
                        ' Sides are chosen by the from point's nearer box edge. Example: with the
                        ' box spanning Y 0 to 10 and from.Y at 8, the top gap of 2 is smaller than
                        ' the bottom gap of 8, so top is chosen. The X test picks right or left in
                        ' the same way.
                        If (bbxy.Max.Y - xyzFrom.Y) < (xyzFrom.Y - bbxy.Min.Y) Then
                            bShowTextOnTop = True
                        Else
                            bShowTextOnBottom = True
                        End If
                        If (bbxy.Max.X - xyzFrom.X) < (xyzFrom.X - bbxy.Min.X) Then
                            bShowTextOnRight = True
                        Else
                            bShowTextOnLeft = True
                        End If
                        Dim dX As Double = xyzTo.X - xyzFrom.X 'length x
                        Dim dY As Double = xyzTo.Y - xyzFrom.Y 'length y
                        Dim dHypt As Double = Math.Sqrt(dX * dX + dY * dY) 'get hypotenuse of lengh x,y
                        Dim dAngB As Double = Math.Atan2(xyzTo.Y - xyzFrom.Y, xyzTo.X - xyzFrom.X) 'determine angle of line 
                        Dim dAngD As Double = dAngB * 180 / Math.PI
                        ' The signed Atan2 result is turned into 0 to 360, so a chord at −30° is
                        ' taken as 330° and keeps its direction.
                        dAngD = Math.Round(If(dAngD < 0, dAngD + 360, dAngD))
                        ' The rounded chord direction falls into one of four 90° sectors, around
                        ' +X, +Y, -X and -Y. When the from point's chosen side matches that
                        ' sector's side (bottom, left, top or right, in that order), bShowMark
                        ' turns False and the bulge below is flipped to the other side of the
                        ' chord.
                        If dAngD <= 45 Or (dAngD >= 315 And dAngD <= 360) Then
                            If bShowTextOnBottom Then bShowMark = False
                        ElseIf dAngD > 45 And dAngD < 135 Then
                            If bShowTextOnLeft Then bShowMark = False
                        ElseIf dAngD >= 135 And dAngD <= 225 Then
                            If bShowTextOnTop Then bShowMark = False
                        ElseIf dAngD > 225 And dAngD < 315 Then
                            If bShowTextOnRight Then bShowMark = False
                        End If
                        ' Adding 90° turns the chord direction into its left-hand normal, along
                        ' which the arc's middle point is pushed.
                        dAngD = dAngD + 90 'next add 90 degrees to angle
                        ' The bulge depth is a quarter of the chord length; the Y offset is then
                        ' scaled by 1.1 and the X offset divided by 1.1.
                        Dim d As Double = dHypt / 4 'get lengh of arc mark dimension to be 1/4 of lengh of line
                        ' Example: a chord from (0,0) to (8,0) has angle 0, so the normal is at
                        ' 90°, d is 2, dA is 2.2 and dB is about 0. That puts the middle point at
                        ' (4, 2.2), or at (4, -2.2) when bShowMark is False and the signs flip.
                        Dim dA As Double = d * 1.1 * Math.Sin(dAngD * Math.PI / 180) 'get distance to move in Y as a delta of the hypotenuse.
                        Dim dB As Double = d / 1.1 * Math.Cos(dAngD * Math.PI / 180) 'get distance to move in X as a delta of the hypotenuse.
                        Dim dXMid As Double = (xyzFrom.X + xyzTo.X) / 2
                        Dim dYMid As Double = (xyzFrom.Y + xyzTo.Y) / 2
                        If bShowMark = False Then 'as in, it lies rigjt on the line
                            dA = -dA
                            dB = -dB
                        End If
                        ' When both offsets round to the same whole number, the Y offset is
                        ' dropped. Example: a chord of length 1 gives d = 0.25, both offsets round
                        ' to 0, and only the X offset is kept.
                        If Math.Round(dA) = Math.Round(dB) Then
                            dA = 0 'pure X axis line
                        End If
                        ' The middle point is built at Z 0 and serves both as the arc's third
                        ' point and as the insertion point of the rule note.
                        Dim xyzP1 As XYZ = New XYZ(dXMid + dB, dYMid + dA, 0)
                        Dim dAngP As Double = Math.Atan2(xyzFrom.Y - xyzP1.Y, xyzFrom.X - xyzP1.X)
                        Dim pArc As Arc = Arc.Create(xyzFrom, xyzTo, xyzP1)
                        Dim pArcDraw As DetailArc = doc.Create.NewDetailCurve(v, pArc)
                        If Not arcLineStyle Is Nothing Then pArcDraw.LineStyle = arcLineStyle
                        pArcDraw.SetEntity(New Entity(schem))
                        If Not String.IsNullOrEmpty(cond.Rule) Then
                            Dim optns As TextNoteOptions = New TextNoteOptions()
                            optns.HorizontalAlignment = HorizontalTextAlignment.Center
                            optns.TypeId = OptLabelTextTypeId
                            ' The note is rotated by the chord angle in radians (dAngB), taken
                            ' before the 0–360 adjustment, so the text runs along the chord.
                            optns.Rotation = dAngB
                            Dim tn As TextNote = TextNote.Create(doc, doc.ActiveView.Id, xyzP1, cond.Rule, optns)
                            ' The vertical alignment parameter is set to a raw integer value; the
                            ' fallback note below uses a different value.
                            tn.get_Parameter(BuiltInParameter.TEXT_ALIGN_VERT).Set(1024)
                            tn.SetEntity(New Entity(schem))
                        End If
                    Else
                        ' With missing or equal end points, a non-empty rule is still shown,
                        ' appended to the fallback note instead of being drawn as an arc.
                        If Not String.IsNullOrEmpty(cond.Rule) Then
                            If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf
                            txt = txt & cond.Rule
                        End If
                    End If
                Else
                    ' With any plane missing or deleted, the rule is added to the fallback text as
                    ' well.
                    If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf
                    txt = txt & cond.Rule
                End If
            Next
            If Not String.IsNullOrEmpty(txt) Then
                ' The fallback note is anchored at the box's min corner, 0.5 feet lower in Y, and
                ' left-aligned, so the list of rules sits just below the scope box.
                Dim xyzMin As XYZ = New XYZ((bbxy.Min.X), (bbxy.Min.Y - 0.5), (bbxy.Min.Z))
                Dim optns As TextNoteOptions = New TextNoteOptions()
                optns.HorizontalAlignment = HorizontalTextAlignment.Left
                optns.TypeId = OptLabelTextTypeId
                Dim tn As TextNote = TextNote.Create(doc, doc.ActiveView.Id, xyzMin, txt, optns)
                tn.get_Parameter(BuiltInParameter.TEXT_ALIGN_VERT).Set(512)
                tn.SetEntity(New Entity(schem))
            End If
        Next
    End Sub

    <Extension()>
    Public Sub AddExtOpeningAutoDimLabels(ByVal doc As Document, ByVal ExtOpeningAutoDims As List(Of ExtOpeningAutoDim))
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps = GetProjectSettings(xstring)
        Dim schem As Schema = MySchemas.ExtOpeningAutoDimLabelSchema
        Dim rad As Double = 0.0
        Dim p As New XYZ(Math.Cos(rad), Math.Sin(rad), 0.0)
        Dim xyz As XYZ = p.Normalize
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If OptLabelTextTypeId Is Nothing Then OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)

        For Each eoad In ExtOpeningAutoDims
            Dim txt = ""

            For Each eoadcond In eoad.Conditions
                If eoadcond.ViewId Is Nothing Then Continue For
                Dim eView As View = doc.GetElement(eoadcond.ViewId)
                If Not String.IsNullOrEmpty(txt) Then txt = txt & vbCrLf
                ' Slashes are written only between selected entries. Example: DimLeft and
                ' DimCenter with IsFront, in a view named East with rule R, give "Dimension To
                ' LEFT/CENTER @FRONT In East If R".
                txt = txt & "Dimension To "
                If eoadcond.DimLeft Then txt = txt & "LEFT"
                If eoadcond.DimRight Then
                    If eoadcond.DimLeft Then txt = txt & "/"
                    txt = txt & "RIGHT"
                End If
                If eoadcond.DimCenter Then
                    If eoadcond.DimLeft OrElse eoadcond.DimRight Then txt = txt & "/"
                    txt = txt & "CENTER"
                End If
                txt = txt & " @"
                If eoadcond.IsFront Then
                    txt = txt & "FRONT"
                End If
                If eoadcond.IsBack Then
                    If eoadcond.IsFront Then txt = txt & "/"
                    txt = txt & "BACK"
                End If
                If eoadcond.IsLeft Then
                    If eoadcond.IsFront OrElse eoadcond.IsBack Then txt = txt & "/"
                    txt = txt & "LEFT"
                End If
                If eoadcond.IsRight Then
                    If eoadcond.IsFront OrElse eoadcond.IsBack OrElse eoadcond.IsLeft Then txt = txt & "/"
                    txt = txt & "RIGHT"
                End If
                txt = txt & " In " & eView.Name
                If Not String.IsNullOrEmpty(eoadcond.Rule) Then
                    txt = txt & " If " & eoadcond.Rule
                End If
            Next

            If String.IsNullOrEmpty(txt) Then
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, eoad, txt, OptLabelTextTypeId, schem)
        Next
    End Sub

    ''' <summary>
    ''' Projects a reference plane onto the XY plane as an unbound line. Planes whose Direction has
    ''' a Z component use the plane origin as the point and YVec as the direction. Others use
    ''' FreeEnd and Direction. Z is set to 0 in every case.
    ''' </summary>
    <Extension()>
    Public Function GetLineFromRefPlane(ByVal rp As ReferencePlane) As Line
        Dim p1 As XYZ
        Dim p2 As XYZ
        If rp.Direction.Z <> 0 Then
            p1 = New XYZ(rp.GetPlane.Origin.X, rp.GetPlane.Origin.Y, 0)
            p2 = New XYZ(rp.GetPlane.YVec.X, rp.GetPlane.YVec.Y, 0)
        Else
            p1 = New XYZ(rp.FreeEnd.X, rp.FreeEnd.Y, 0)
            p2 = New XYZ(rp.Direction.X, rp.Direction.Y, 0)
        End If
        Return Line.CreateUnbound(p1, p2)
    End Function

    ''' <summary>
    ''' Returns the first intersection point of the two lines, or Nothing when Intersect leaves the
    ''' result array Nothing; the array is filled through Intersect's output argument.
    ''' </summary>
    <Extension()>
    Public Function GetIntersect(ByVal l1 As Line, ByVal l2 As Line) As XYZ
        Dim interResAy As IntersectionResultArray = New IntersectionResultArray
        l1.Intersect(l2, interResAy)
        If interResAy IsNot Nothing Then
            Return interResAy.Item(0).XYZPoint
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns property models for an element: the family-and-type parameter first when the element
    ''' has one, then each parameter from GetOrderedParameters that is writable and has a storage
    ''' type. An element given as Nothing yields an empty list.
    ''' </summary>
    <Extension()>
    Public Function GetElementProperties(ByVal doc As Document, ByVal elem As Element) As List(Of PropertyModel)
        Dim Properties As New List(Of PropertyModel)
        If Not elem Is Nothing Then
            ' Matched on the raw parameter id and added without the writable check that the loop
            ' below applies to the other parameters.
            Dim familyTypeParams As IEnumerable(Of Parameter) = elem.Parameters.Cast(Of Parameter).Where(Function(p) p.Id.IntegerValue = BuiltInParameter.ELEM_FAMILY_AND_TYPE_PARAM)
            If familyTypeParams.Count > 0 Then
                Properties.Add(New PropertyModel(doc, familyTypeParams(0)))
            End If
            For Each p In elem.GetOrderedParameters()
                If Not p.IsReadOnly AndAlso Not p.StorageType = StorageType.None Then
                    Properties.Add(New PropertyModel(doc, p))
                End If
            Next
        End If
        Return Properties
    End Function

    ''' <summary>
    ''' Lists the elements an ElementId parameter may be set to; other storage types give an empty
    ''' list. With a current value, a nested family type reference yields the family's allowed
    ''' values, and any other element yields GetSimilarValues with itself included. Without one, the
    ''' value of any element that sets this parameter is used as the sample; if none does, every
    ''' type and element is returned.
    ''' </summary>
    <Extension()>
    Public Function GetParameterElementValues(ByVal doc As Document, ByVal param As Parameter) As List(Of Element)
        Dim ElementValues As New List(Of Element)
        If param.StorageType = StorageType.ElementId Then
            Dim id As ElementId = param.AsElementId()
            If Not id Is Nothing AndAlso Not id = ElementId.InvalidElementId Then
                Dim elem As Element = doc.GetElement(id)
                'Added to check for "Nested Family Type" Parameter (only type-based parameter that changes a Nested Elements' type)
                If elem IsNot Nothing AndAlso elem.GetType() = GetType(NestedFamilyTypeReference) Then
                    ' Here param.Element must be a FamilyInstance; its family supplies the list
                    ' through GetFamilyTypeParameterValues.
                    Dim fi As FamilyInstance = param.Element
                    Dim fs As FamilySymbol = doc.GetElement(fi.GetTypeId()) 'Get the current Nested Element's Family Symbol
                    Dim f As Family = fs.Family
                    For Each elem_id In f.GetFamilyTypeParameterValues(param.Id)
                        Dim e2 As Element = doc.GetElement(elem_id)
                        ElementValues.Add(e2)
                    Next
                ElseIf Not elem Is Nothing Then
                    ElementValues = doc.GetSimilarValues(doc.GetElement(id), True)
                End If
            Else
                ' The rule keeps elements whose value for this parameter compares greater than
                ' InvalidElementId, that is, elements where the parameter holds a set id.
                Dim pvp As New ParameterValueProvider(New ElementId(param.Id.IntegerValue))
                Dim fnr As New FilterNumericGreater()
                Dim rule As New FilterElementIdRule(pvp, fnr, ElementId.InvalidElementId)
                Dim filter As New ElementParameterFilter(rule)
                Dim fec As FilteredElementCollector = New FilteredElementCollector(doc).WherePasses(filter)
                If fec.Count > 0 Then
                    ' Only the first matching element is sampled; if its value does not resolve to
                    ' an element, the list stays empty.
                    Dim pe As Element = doc.GetElement(fec(0).get_Parameter(CType(param.Id.IntegerValue, BuiltInParameter)).AsElementId)
                    If Not pe Is Nothing Then ElementValues = doc.GetSimilarValues(pe, True)
                Else
                    ' Used when no element in the document sets this parameter, giving the widest
                    ' possible choice.
                    ElementValues = doc.GetAllElementsAndTypes()
                End If
            End If
        End If
        Return ElementValues
    End Function

    ''' <summary>
    ''' Finds elements of the same kind as a sample; the sample is kept only when IncludeSample is
    ''' True. The first matching branch decides: types with similar types, then elements with a
    ''' category, then line styles, then elements of the same API class, and finally all types or
    ''' all elements. Each branch sorts by name, and types are sorted by family name first.
    ''' </summary>
    <Extension()>
    Private Function GetSimilarValues(ByVal doc As Document, ByVal Elem As Element, Optional ByVal IncludeSample As Boolean = False) As List(Of Element)
        Dim elems As New List(Of Element)
        Dim eType As ElementType = TryCast(Elem, ElementType)
        If Not eType Is Nothing AndAlso eType.GetSimilarTypes.Count > 0 Then 'Get Element Type List
            For Each id In eType.GetSimilarTypes
                If id.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(doc.GetElement(id))
            Next
            ' The similar ids are all types, so the cast to ElementType holds and the list can be
            ' sorted by family name, then type name.
            elems = New List(Of Element)(elems.Select(Function(tmpElemType) CType(tmpElemType, ElementType)).OrderBy(Function(tmpElemType) tmpElemType.FamilyName).ThenBy(Function(tmpElemType) tmpElemType.Name))
        ElseIf Not Elem.Category Is Nothing Then 'Get Element List of same Category, Element or Element Type
            ' Instances are compared with instances and types with types, so a sample type without
            ' similar types still lists the other types in its category.
            Dim iElems As New FilteredElementCollector(doc)
            iElems.OfCategory(CType(Elem.Category.Id.IntegerValue, BuiltInCategory))
            If eType Is Nothing Then
                iElems.WhereElementIsNotElementType()
            Else
                iElems.WhereElementIsElementType()
            End If
            For Each tmpElem As Element In iElems
                If tmpElem.Id.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(tmpElem)
            Next
            elems = New List(Of Element)(elems.OrderBy(Function(tmpElem) tmpElem.Name))
        Else
            ' An uncategorized graphics style whose parent category is Lines is treated as a line
            ' style, and the list comes from GetLineStyles.
            If TypeOf Elem Is GraphicsStyle AndAlso TryCast(Elem, GraphicsStyle).GraphicsStyleCategory.Parent.Id.IntegerValue = BuiltInCategory.OST_Lines Then
                elems = doc.GetLineStyles
                Dim sample = elems.Where(Function(tmpElem) tmpElem.Id.IntegerValue = Elem.Id.IntegerValue).ToList
                If sample.Count > 0 AndAlso Not IncludeSample Then elems.Remove(sample(0))
            ElseIf Not Elem.GetType.Equals(GetType(Element)) Then
                ' Elements of a derived API class are matched by that exact class through OfClass.
                Dim iElems As New FilteredElementCollector(doc)
                iElems.OfClass(Elem.GetType)
                For Each tmpElem As Element In iElems
                    If tmpElem.Id.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(tmpElem)
                Next
                elems = New List(Of Element)(elems.OrderBy(Function(tmpElem) tmpElem.Name))
            Else
                ' A sample of the plain Element class falls back to every type, or every named
                ' element, in the document.
                If Not eType Is Nothing Then
                    elems = doc.GetAllElementTypes()
                Else
                    elems = doc.GetAllElements()
                End If
            End If
        End If
        Return elems
    End Function

    ''' <summary>
    ''' Types come before elements, and each half keeps the order of its own helper.
    ''' </summary>
    <Extension()>
    Public Function GetAllElementsAndTypes(ByVal doc As Document) As List(Of Element)
        Dim elems As New List(Of Element)
        For Each elem In doc.GetAllElementTypes()
            elems.Add(elem)
        Next
        For Each elem In doc.GetAllElements()
            elems.Add(elem)
        Next
        Return elems
    End Function

    <Extension()>
    Public Function GetAllElementTypes(ByVal doc As Document) As List(Of Element)
        Dim elems As New List(Of Element)
        Dim typeCollector As New FilteredElementCollector(doc)
        typeCollector.WhereElementIsElementType()
        ' Types with both FamilyName and Name empty are dropped; the rest are sorted by family
        ' name, then by name.
        Dim eTypes As List(Of ElementType) = typeCollector.Select(Function(tmpElemType) CType(tmpElemType, ElementType)).Where(Function(tmpElemType) Not String.IsNullOrEmpty(tmpElemType.FamilyName) OrElse Not String.IsNullOrEmpty(tmpElemType.Name)).OrderBy(Function(tmpElemType) tmpElemType.FamilyName).ThenBy(Function(tmpElemType) tmpElemType.Name).ToList
        For Each tmpElemType In eTypes
            elems.Add(tmpElemType)
        Next
        Return elems
    End Function

    <Extension()>
    Public Function GetAllElements(ByVal doc As Document) As List(Of Element)
        Dim elems As New List(Of Element)
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.WhereElementIsNotElementType()
        ' Only named non-type elements are kept, sorted by name.
        Dim el As List(Of Element) = elemCollector.Where(Function(tmpElem) Not String.IsNullOrEmpty(tmpElem.Name)).OrderBy(Function(tmpElem) tmpElem.Name).ToList
        For Each tmpElem In el
            elems.Add(tmpElem)
        Next
        Return elems
    End Function

    ''' <summary>
    ''' Collects the line styles a detail line may use by building a throwaway plan view and detail
    ''' line inside a transaction that is rolled back, so nothing stays in the document. It starts
    ''' its own transaction, so none may be open, and the document needs at least one level.
    ''' </summary>
    <Extension()>
    Public Function GetLineStyles(ByVal doc As Document) As List(Of Element)
        Dim elems As New List(Of Element)
        Using tx As New Transaction(doc, "Get Line Styles")
            tx.Start()
            ' The first level returned hosts the temporary view, which is why the document must
            ' contain a level.
            Dim l As Level = New FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Levels).WhereElementIsNotElementType()(0)
            ' The view family type is the document default for an element type group given as a
            ' raw integer.
            Dim vp As ViewPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(CType(71, ElementTypeGroup)), l.Id)
            ' The line only has to exist; nothing but its allowed line style ids is read.
            Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, Line.CreateBound(New XYZ(0, 0, 0), New XYZ(10, 0, 0)))

            For Each id In dc.GetLineStyleIds()
                elems.Add(doc.GetElement(id))
            Next
            elems = New List(Of Element)(elems.OrderBy(Function(tmpElem) tmpElem.Name))
            ' The rollback discards the view and the line; the style elements are read and sorted
            ' by name before it.
            tx.RollBack()
        End Using
        Return elems
    End Function

    ''' <summary>
    ''' Maps a few integer parameters, identified by built-in or raw ids, to the enum whose members
    ''' list their allowed values, giving one EnumModel per member name and value. Any other
    ''' parameter, and any parameter not stored as Integer, yields an empty list.
    ''' </summary>
    <Extension()>
    Public Function GetParameterEnumValues(ByVal param As Parameter) As List(Of EnumModel)
        Dim enums As New List(Of EnumModel)
        If param.StorageType = StorageType.Integer AndAlso param.Id.IntegerValue = BuiltInParameter.WALL_KEY_REF_PARAM Then
            For Each item As Object In System.Enum.GetValues(GetType(WallLocationLine))
                Dim loc As WallLocationLine = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        ElseIf param.StorageType = StorageType.Integer AndAlso (param.Id.IntegerValue = -1013305 OrElse param.Id.IntegerValue = -1013304) Then
            For Each item As Object In System.Enum.GetValues(GetType(SpacingRuleJustification))
                Dim loc As SpacingRuleJustification = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        ElseIf param.StorageType = StorageType.Integer AndAlso param.Id.IntegerValue = BuiltInParameter.VIEW_DISCIPLINE Then
            For Each item As Object In System.Enum.GetValues(GetType(ViewDiscipline))
                Dim loc As ViewDiscipline = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        ElseIf param.StorageType = StorageType.Integer AndAlso param.Id.IntegerValue = -1154613 Then
            For Each item As Object In System.Enum.GetValues(GetType(ShowHiddenLinesValues))
                Dim loc As ShowHiddenLinesValues = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        ElseIf param.StorageType = StorageType.Integer AndAlso param.Id.IntegerValue = BuiltInParameter.TEXT_ALIGN_HORZ Then
            For Each item As Object In System.Enum.GetValues(GetType(HorizontalTextAlignment))
                Dim loc As HorizontalTextAlignment = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        ElseIf param.StorageType = StorageType.Integer AndAlso (param.Id.IntegerValue = -1150230 OrElse param.Id.IntegerValue = -1150231) Then
            For Each item As Object In System.Enum.GetValues(GetType(LeaderAtachement))
                Dim loc As LeaderAtachement = item
                enums.Add(New EnumModel(loc.ToString(), loc))
            Next
        End If
        Return enums
    End Function

    ''' <summary>
    ''' Global parameters in the order GlobalParametersManager reports them.
    ''' </summary>
    <Extension()>
    Public Function GetGlobalParameters(ByVal doc As Document) As List(Of GlobalParameter)
        Dim gpList As New List(Of GlobalParameter)
        For Each id In GlobalParametersManager.GetGlobalParametersOrdered(doc)
            gpList.Add(doc.GetElement(id))
        Next
        Return gpList
    End Function

    ''' <summary>
    ''' Builds a model for every workset the collector returns. It then attaches the rules stored in
    ''' the Options list of the ProjectInformation element's WorksetOptionsSchema entity, matching
    ''' on the integer workset id. Stored ids with no matching workset are ignored, and if an id
    ''' appears twice, the later rule wins.
    ''' </summary>
    <Extension()>
    Public Function GetWorksets(ByVal doc As Document) As List(Of WorksetModel)
        Dim WorksetModels As New List(Of WorksetModel)
        Dim fec As New FilteredWorksetCollector(doc)
        For Each ws In fec.ToList
            WorksetModels.Add(New WorksetModel(doc, ws))
        Next
        Dim WsOptsSchem = MySchemas.WorksetOptionsSchema
        Dim WsOptSchem = MySchemas.WorksetOptionSchema
        Dim OptsFec As New FilteredElementCollector(doc)
        OptsFec.OfCategory(BuiltInCategory.OST_ProjectInformation)
        ' The first ProjectInformation element holds the workset rules; SaveWorksetOptions writes
        ' to the same element.
        Dim piTmp As ProjectInfo = OptsFec(0)
        Dim e1 As Entity = piTmp.GetEntity(WsOptsSchem)
        If e1.IsValid Then
            Dim els As IList(Of Entity) = e1.Get(Of IList(Of Entity))("Options")
            For Each e2 In els
                Dim WorksetId As Integer = e2.Get(Of Integer)("WorksetId")
                Dim Rule As String = e2.Get(Of String)("Rule")
                Dim WorksetQuery = WorksetModels.Where(Function(wsm) wsm.Workset.Id.IntegerValue = WorksetId)
                If WorksetQuery.Count > 0 Then WorksetQuery(0).Rule = Rule
            Next
        End If
        Return WorksetModels
    End Function

    ''' <summary>
    ''' Replaces an element's object option entity in its own transaction. The old entity is deleted
    ''' and a new one with the trimmed rule is written, so an empty rule clears the option.
    ''' Exceptions are not thrown; their message is returned in ErrorMsg, and disposing the
    ''' uncommitted transaction rolls its changes back.
    ''' </summary>
    <Extension()>
    Public Sub SaveObjectOption(ByVal doc As Document, ByVal opt As ObjectOpt, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Object Option")
                tx.Start()
                Dim schem As Schema = MySchemas.ObjectOptionSchema
                Dim elem = opt.Elem
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If Not String.IsNullOrEmpty(opt.Rule) Then
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of String)("Rule", opt.Rule.Trim)
                    elem.SetEntity(ent2)
                End If
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces a property option entity in its own transaction. The option is written only when
    ''' the first condition has a rule; otherwise it is just cleared. Each condition stores its
    ''' trimmed rule and ParameterId, plus either the target id or the value string depending on the
    ''' parameter's storage type. Any exception ends up in ErrorMsg.
    ''' </summary>
    <Extension()>
    Public Sub SavePropertyOption(ByVal doc As Document, ByVal opt As PropertyOpt, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Property Option")
                tx.Start()
                Dim schem As Schema = MySchemas.PropertyOptionSchema
                Dim schem2 As Schema = MySchemas.PropertyOptionConditionSchema
                Dim elem = opt.Elem
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        ent3.Set(Of ElementId)("ParameterId", cond.ParameterId)
                        ' Each condition's ParameterId must name a parameter the element has,
                        ' because its storage type is read without a check; a failure here aborts
                        ' the whole save through the Catch.
                        Dim p As Parameter = opt.Elem.get_Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter))
                        If p.StorageType = StorageType.ElementId Then
                            ent3.Set(Of ElementId)("AsElementId", cond.ElementId)
                        Else
                            ent3.Set(Of String)("AsString", cond.OptValue)
                        End If
                        ' Each condition is added to the Conditions list as a copy made with New
                        ' Entity(ent3).
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces a text option entity in its own transaction. Unlike SaveTextOptions, it writes the
    ''' entity even when there are no conditions, and each condition's Rule must be non-Nothing for
    ''' Trim. Errors are returned through ErrorMsg.
    ''' </summary>
    <Extension()>
    Public Sub SaveTextOption(ByVal doc As Document, ByVal opt As TextOpt, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Text Option")
                tx.Start()
                Dim schem As Schema = MySchemas.TextOptionSchema
                Dim schem2 As Schema = MySchemas.TextOptionConditionSchema
                Dim elem = opt.Elem
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                Dim condEnts As New List(Of Entity)
                For Each cond In opt.Conditions
                    Dim ent3 As New Entity(schem2)
                    ent3.Set(Of String)("Rule", cond.Rule.Trim)
                    ent3.Set(Of String)("Prefix", cond.Prefix)
                    ent3.Set(Of String)("Text", cond.Text)
                    ent3.Set(Of String)("Suffix", cond.Suffix)
                    ent3.Set(Of Boolean)("ReplaceText", cond.ReplaceText)
                    condEnts.Add(New Entity(ent3))
                Next
                Dim ent2 As New Entity(schem)
                ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                elem.SetEntity(ent2)
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces a transform option entity in its own transaction, writing one condition entity per
    ''' condition. Translation offsets are rounded to six decimals and written back to the
    ''' condition, so the model matches what is stored. Doubles are stored with decimal inches and
    ''' decimal degrees as their units.
    ''' </summary>
    <Extension()>
    Public Sub SaveTransformOption(ByVal doc As Document, ByVal opt As TransformOpt, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Transform Option")
                tx.Start()
                Dim schem As Schema = MySchemas.TransformOptionSchema
                Dim schem2 As Schema = MySchemas.TransformOptionConditionSchema
                Dim elem = opt.Elem
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                Dim condEnts As New List(Of Entity)
                For Each cond In opt.Conditions
                    Dim ent3 As New Entity(schem2)
                    ent3.Set(Of String)("Rule", cond.Rule.Trim)
                    ent3.Set(Of Boolean)("Translate", cond.Translate)
                    If cond.Translate Then
                        ' Example: an X of 1.23456789 is stored, and kept on the model, as
                        ' 1.234568.
                        cond.X = Math.Round(cond.X, 6)
                        cond.Y = Math.Round(cond.Y, 6)
                        cond.Z = Math.Round(cond.Z, 6)
                        ent3.Set(Of Double)("X", cond.X, DisplayUnitType.DUT_DECIMAL_INCHES)
                        ent3.Set(Of Double)("Y", cond.Y, DisplayUnitType.DUT_DECIMAL_INCHES)
                        ent3.Set(Of Double)("Z", cond.Z, DisplayUnitType.DUT_DECIMAL_INCHES)
                    End If
                    ent3.Set(Of Boolean)("Rotate", cond.Rotate)
                    If cond.Rotate Then
                        If cond.RotatePlane1 IsNot Nothing AndAlso cond.RotatePlane1.IsValidObject Then ent3.Set(Of ElementId)("RotatePlane1", cond.RotatePlane1.Id)
                        If cond.RotatePlane2 IsNot Nothing AndAlso cond.RotatePlane2.IsValidObject Then ent3.Set(Of ElementId)("RotatePlane2", cond.RotatePlane2.Id)
                        ent3.Set(Of Double)("RotateAngle", cond.RotateAngle, DisplayUnitType.DUT_DECIMAL_DEGREES)
                    Else
                        ' With Rotate off, the rotation planes, their flag and the angle are reset
                        ' on the model, so later labels or saves carry no leftover rotation.
                        cond.RotatePlane1 = Nothing
                        cond.RotatePlane2 = Nothing
                        cond.RotatePlanesSet = False
                        cond.RotateAngle = 0
                    End If
                    ent3.Set(Of Boolean)("Mirror", cond.Mirror)
                    ' A mirror plane is stored only when Mirror is set and the plane still exists;
                    ' otherwise the model's mirror plane and its flag are cleared, even if Mirror
                    ' stays True.
                    If cond.Mirror AndAlso Not cond.MirrorPlane Is Nothing AndAlso cond.MirrorPlane.IsValidObject Then
                        ent3.Set(Of ElementId)("MirrorPlane", cond.MirrorPlane.Id)
                    Else
                        cond.MirrorPlane = Nothing
                        cond.MirrorPlaneSet = False
                    End If
                    ent3.Set(Of Boolean)("Copy", cond.Copy)
                    condEnts.Add(New Entity(ent3))
                Next
                Dim ent2 As New Entity(schem)
                ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                elem.SetEntity(ent2)
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces a scope box option entity and renames the scope box after its rules, all in one
    ''' transaction. The option is written only when the first condition has a rule. Plane ids are
    ''' stored only for planes that still exist, and errors are returned through ErrorMsg.
    ''' </summary>
    <Extension()>
    Public Sub SaveScopeBoxOption(ByVal doc As Document, ByVal opt As ScopeBoxOpt, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Scope Box Option")
                tx.Start()
                If opt.ScopeBox.GetEntity(MySchemas.ScopeBoxOptionSchema).IsValid Then opt.ScopeBox.DeleteEntity(MySchemas.ScopeBoxOptionSchema)
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim rule As String = ""
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        ' All condition rules are joined with " OR " to form the name. Example:
                        ' rules "A" and "B" give "A OR B".
                        If String.IsNullOrEmpty(rule) Then
                            rule = cond.Rule.Trim
                        Else
                            rule &= " OR " & cond.Rule.Trim
                        End If
                        Dim ent3 As New Entity(MySchemas.ScopeBoxOptionConditionSchema)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        If cond.FromPlane1 IsNot Nothing AndAlso cond.FromPlane1.IsValidObject Then ent3.Set(Of ElementId)("FromPlane1", cond.FromPlane1.Id)
                        If cond.FromPlane2 IsNot Nothing AndAlso cond.FromPlane2.IsValidObject Then ent3.Set(Of ElementId)("FromPlane2", cond.FromPlane2.Id)
                        If cond.ToPlane1 IsNot Nothing AndAlso cond.ToPlane1.IsValidObject Then ent3.Set(Of ElementId)("ToPlane1", cond.ToPlane1.Id)
                        If cond.ToPlane2 IsNot Nothing AndAlso cond.ToPlane2.IsValidObject Then ent3.Set(Of ElementId)("ToPlane2", cond.ToPlane2.Id)
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(MySchemas.ScopeBoxOptionSchema)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    opt.ScopeBox.SetEntity(ent2)

                    Dim fec2 As New FilteredElementCollector(doc)
                    Dim scopeBoxList As IList(Of Element) = fec2.OfCategory(BuiltInCategory.OST_VolumeOfInterest).ToElements
                    Dim i = 0
                    ' Tries the plain name first, then adds a counter until no other scope box
                    ' uses the name. Example: if another scope box is already named "A OR B", the
                    ' next try is "A OR B (1)", then "A OR B (2)".
                    While True
                        Dim newName As String = rule
                        If i > 0 Then
                            newName = rule & " (" & CStr(i) & ")"
                        End If

                        ' The scope box being saved is excluded, so saving it again under its
                        ' current name does not add a counter.
                        Dim nameClashes As IEnumerable(Of Element) = fec2.Where(Function(tmpScopeBox) tmpScopeBox.Id.IntegerValue <> opt.ScopeBox.Id.IntegerValue AndAlso tmpScopeBox.Name = newName)
                        If nameClashes.Count < 1 Then
                            ' The accepted string is written to the built-in parameter with this
                            ' raw id.
                            opt.ScopeBox.get_Parameter(CType(-1012205, BuiltInParameter)).Set(newName)
                            Exit While
                        End If

                        i += 1
                    End While
                End If
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replaces an exterior opening auto-dimension entity in its own transaction. For every
    ''' condition it writes the view id, the side and dimension flags and the trimmed rule; with no
    ''' conditions, the option is just cleared. Errors are returned through ErrorMsg.
    ''' </summary>
    <Extension()>
    Public Sub SaveExtOpeningAutoDim(ByVal doc As Document, ByVal opt As ExtOpeningAutoDim, ByRef ErrorMsg As String)
        Try
            Using tx As New Transaction(doc, "Save Exterior Opening Auto Dim")
                tx.Start()
                Dim schem As Schema = MySchemas.ExtOpeningAutoDimSchema
                Dim schem2 As Schema = MySchemas.ExtOpeningAutoDimConditionSchema
                Dim elem = opt.Elem
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of ElementId)("View", cond.ViewId)
                        ent3.Set(Of Boolean)("IsFront", cond.IsFront)
                        ent3.Set(Of Boolean)("IsBack", cond.IsBack)
                        ent3.Set(Of Boolean)("IsLeft", cond.IsLeft)
                        ent3.Set(Of Boolean)("IsRight", cond.IsRight)
                        ent3.Set(Of Boolean)("DimLeft", cond.DimLeft)
                        ent3.Set(Of Boolean)("DimRight", cond.DimRight)
                        ent3.Set(Of Boolean)("DimCenter", cond.DimCenter)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites all workset rules on the ProjectInformation element in one transaction. The old
    ''' list is removed and rebuilt from the models that have a non-empty rule, so clearing a rule
    ''' in a model drops that workset from storage. When no model has a rule, no entity is written
    ''' at all.
    ''' </summary>
    <Extension()>
    Public Sub SaveWorksetOptions(ByVal doc As Document, ByVal WorksetModels As List(Of WorksetModel), ByRef ErrorMsg As String)
        Try
            Dim WsOptsSchem = MySchemas.WorksetOptionsSchema
            Dim WsOptSchem = MySchemas.WorksetOptionSchema
            Using tx As New Transaction(doc, "Save Workset Options")
                tx.Start()
                Dim OptsFec As New FilteredElementCollector(doc)
                OptsFec.OfCategory(BuiltInCategory.OST_ProjectInformation)
                Dim pi As ProjectInfo = OptsFec(0)
                If pi.GetEntity(WsOptsSchem).IsValid Then
                    pi.DeleteEntity(WsOptsSchem)
                End If

                Dim WorksetModelsFiltered = WorksetModels.Where(Function(wsm) Not String.IsNullOrEmpty(wsm.Rule))
                If WorksetModelsFiltered.Count > 0 Then
                    Dim els As New List(Of Entity)
                    For Each wsm In WorksetModelsFiltered
                        Dim e As New Entity(WsOptSchem)
                        e.Set(Of Integer)("WorksetId", wsm.Workset.Id.IntegerValue)
                        e.Set(Of String)("Rule", wsm.Rule)
                        els.Add(New Entity(e))
                    Next
                    Dim e2 As New Entity(WsOptsSchem)
                    e2.Set(Of IList(Of Entity))("Options", els)
                    pi.SetEntity(e2)
                End If
                tx.Commit()
            End Using
        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Applies one object option to every element in Elems inside a single transaction. Unlike
    ''' SaveObjectOption, exceptions are not caught: they reach the caller, and leaving the Using
    ''' block rolls the transaction back.
    ''' </summary>
    <Extension()>
    Public Sub SaveObjectOptions(ByVal doc As Document, ByVal opt As ObjectOpt)
        Using tx As New Transaction(doc, "Save Object Option")
            tx.Start()
            Dim schem As Schema = MySchemas.ObjectOptionSchema
            For Each elem In opt.Elems
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If Not String.IsNullOrEmpty(opt.Rule) Then
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of String)("Rule", opt.Rule.Trim)
                    elem.SetEntity(ent2)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Applies one property option to every element in Elems in a single transaction. The storage
    ''' type and value kind are read from each condition's SelProperty rather than from the element,
    ''' and exceptions reach the caller.
    ''' </summary>
    <Extension()>
    Public Sub SavePropertyOptions(ByVal doc As Document, ByVal opt As PropertyOpt)
        Using tx As New Transaction(doc, "Save Property Option")
            tx.Start()
            Dim schem As Schema = MySchemas.PropertyOptionSchema
            Dim schem2 As Schema = MySchemas.PropertyOptionConditionSchema
            For Each elem In opt.Elems
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        ent3.Set(Of ElementId)("ParameterId", cond.ParameterId)
                        If cond.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                            ent3.Set(Of ElementId)("AsElementId", cond.ElementId)
                        Else
                            ' Enum-backed parameters store the selected enum value's text, Yes/No
                            ' parameters store "1" or "0" converted from YesNoValue, and all
                            ' others store OptValue.
                            If cond.SelProperty.EnumValues.Count > 0 Then
                                ent3.Set(Of String)("AsString", cond.SelEnumValue.Value.ToString)
                            Else
                                If cond.SelProperty.Parameter.Definition.ParameterType = ParameterType.YesNo Then
                                    ent3.Set(Of String)("AsString", Convert.ToInt32(cond.YesNoValue).ToString)
                                Else
                                    ent3.Set(Of String)("AsString", cond.OptValue)
                                End If
                            End If
                        End If
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Applies one text option to every element in Elems. The entity is written only when the first
    ''' condition has a rule; otherwise each element's option is cleared.
    ''' </summary>
    <Extension()>
    Public Sub SaveTextOptions(ByVal doc As Document, ByVal opt As TextOpt)
        Using tx As New Transaction(doc, "Save Text Option")
            tx.Start()
            Dim schem As Schema = MySchemas.TextOptionSchema
            Dim schem2 As Schema = MySchemas.TextOptionConditionSchema
            For Each elem In opt.Elems
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        ent3.Set(Of String)("Prefix", cond.Prefix)
                        ent3.Set(Of String)("Text", cond.Text)
                        ent3.Set(Of String)("Suffix", cond.Suffix)
                        ent3.Set(Of Boolean)("ReplaceText", cond.ReplaceText)
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Transform counterpart for all elements in Elems, with the same rounding and model resets as
    ''' SaveTransformOption, but written only when the first condition has a rule.
    ''' </summary>
    <Extension()>
    Public Sub SaveTransformOptions(ByVal doc As Document, ByVal opt As TransformOpt)
        Using tx As New Transaction(doc, "Save Transform Option")
            tx.Start()
            Dim schem As Schema = MySchemas.TransformOptionSchema
            Dim schem2 As Schema = MySchemas.TransformOptionConditionSchema
            For Each elem In opt.Elems
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        ent3.Set(Of Boolean)("Translate", cond.Translate)
                        If cond.Translate Then
                            cond.X = Math.Round(cond.X, 6)
                            cond.Y = Math.Round(cond.Y, 6)
                            cond.Z = Math.Round(cond.Z, 6)
                            ent3.Set(Of Double)("X", cond.X, DisplayUnitType.DUT_DECIMAL_INCHES)
                            ent3.Set(Of Double)("Y", cond.Y, DisplayUnitType.DUT_DECIMAL_INCHES)
                            ent3.Set(Of Double)("Z", cond.Z, DisplayUnitType.DUT_DECIMAL_INCHES)
                        End If
                        ent3.Set(Of Boolean)("Rotate", cond.Rotate)
                        If cond.Rotate Then
                            If cond.RotatePlane1 IsNot Nothing AndAlso cond.RotatePlane1.IsValidObject Then ent3.Set(Of ElementId)("RotatePlane1", cond.RotatePlane1.Id)
                            If cond.RotatePlane2 IsNot Nothing AndAlso cond.RotatePlane2.IsValidObject Then ent3.Set(Of ElementId)("RotatePlane2", cond.RotatePlane2.Id)
                            ent3.Set(Of Double)("RotateAngle", cond.RotateAngle, DisplayUnitType.DUT_DECIMAL_DEGREES)
                        Else
                            cond.RotatePlane1 = Nothing
                            cond.RotatePlane2 = Nothing
                            cond.RotatePlanesSet = False
                            cond.RotateAngle = 0
                        End If
                        ent3.Set(Of Boolean)("Mirror", cond.Mirror)
                        If cond.Mirror AndAlso Not cond.MirrorPlane Is Nothing AndAlso cond.MirrorPlane.IsValidObject Then
                            ent3.Set(Of ElementId)("MirrorPlane", cond.MirrorPlane.Id)
                        Else
                            cond.MirrorPlane = Nothing
                            cond.MirrorPlaneSet = False
                        End If
                        ent3.Set(Of Boolean)("Copy", cond.Copy)
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Auto-dimension counterpart for all elements in Elems. The view id comes from each
    ''' condition's SelView, so SelView must be set on every condition.
    ''' </summary>
    <Extension()>
    Public Sub SaveExtOpeningAutoDims(ByVal doc As Document, ByVal opt As ExtOpeningAutoDim)
        Using tx As New Transaction(doc, "Save Exterior Opening Auto Dim")
            tx.Start()
            Dim schem As Schema = MySchemas.ExtOpeningAutoDimSchema
            Dim schem2 As Schema = MySchemas.ExtOpeningAutoDimConditionSchema
            For Each elem In opt.Elems
                Dim ent As Entity = elem.GetEntity(schem)
                If ent.IsValid Then
                    elem.DeleteEntity(schem)
                End If
                If opt.Conditions.Count > 0 Then
                    Dim condEnts As New List(Of Entity)
                    For Each cond In opt.Conditions
                        Dim ent3 As New Entity(schem2)
                        ent3.Set(Of ElementId)("View", cond.SelView.Id)
                        ent3.Set(Of Boolean)("IsFront", cond.IsFront)
                        ent3.Set(Of Boolean)("IsBack", cond.IsBack)
                        ent3.Set(Of Boolean)("IsLeft", cond.IsLeft)
                        ent3.Set(Of Boolean)("IsRight", cond.IsRight)
                        ent3.Set(Of Boolean)("DimLeft", cond.DimLeft)
                        ent3.Set(Of Boolean)("DimRight", cond.DimRight)
                        ent3.Set(Of Boolean)("DimCenter", cond.DimCenter)
                        ent3.Set(Of String)("Rule", cond.Rule.Trim)
                        condEnts.Add(New Entity(ent3))
                    Next
                    Dim ent2 As New Entity(schem)
                    ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
                    elem.SetEntity(ent2)
                End If
            Next
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Replaces a global parameter option entity with each condition's trimmed rule and value text.
    ''' There is no error capture here, so FindReplaceOptionRules wraps the call in its own Try.
    ''' </summary>
    <Extension()>
    Public Sub SaveGlobalParameterOption(ByVal doc As Document, ByVal opt As GlobalParameterOpt)
        Using tx As New Transaction(doc, "Save Global Parameter Option")
            tx.Start()
            Dim schem As Schema = MySchemas.GlobalParameterOptionSchema
            Dim schem2 As Schema = MySchemas.GlobalParameterOptionConditionSchema
            Dim elem = opt.Elem
            Dim ent As Entity = elem.GetEntity(schem)
            If ent.IsValid Then
                elem.DeleteEntity(schem)
            End If
            Dim condEnts As New List(Of Entity)
            For Each cond In opt.Conditions
                Dim ent3 As New Entity(schem2)
                ent3.Set(Of String)("Rule", cond.Rule.Trim)
                ent3.Set(Of String)("ValueAsString", cond.OptValue)
                condEnts.Add(New Entity(ent3))
            Next
            Dim ent2 As New Entity(schem)
            ent2.Set(Of IList(Of Entity))("Conditions", condEnts)
            elem.SetEntity(ent2)
            tx.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Groups elements by equal object option. Each element's option is read and merged into an
    ''' earlier one that FindDuplicate matches, so the result has one entry per distinct option,
    ''' with Elems listing its elements in input order. FindDuplicate receives Nothing for the
    ''' document and settings here.
    ''' </summary>
    <Extension()>
    Public Function GetDistinctObjectOptions(ByVal _elems As List(Of Element)) As List(Of ObjectOpt)
        Dim opts As New List(Of ObjectOpt)
        For Each elem In _elems
            Dim opt = SolveTools.GetObjectOption(elem)
            Dim dup = opt.FindDuplicate(opts, Nothing, Nothing)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                opts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next
        Return opts
    End Function

    ''' <summary>
    ''' Same grouping for property options; GetPropertyOption is called with True here, whereas the
    ''' label refresh passes False.
    ''' </summary>
    <Extension()>
    Public Function GetDistinctPropertyOptions(ByVal doc As Document, ByVal _elems As List(Of Element)) As List(Of PropertyOpt)
        Dim opts As New List(Of PropertyOpt)
        For Each elem In _elems
            Dim opt = SolveTools.GetPropertyOption(doc, elem, True)
            Dim dup = opt.FindDuplicate(opts, Nothing, Nothing)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                opts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next
        Return opts
    End Function

    ''' <summary>
    ''' Same grouping, for transform options.
    ''' </summary>
    <Extension()>
    Public Function GetDistinctTransformOptions(ByVal doc As Document, ByVal _elems As List(Of Element)) As List(Of TransformOpt)
        Dim opts As New List(Of TransformOpt)
        For Each elem In _elems
            Dim opt = SolveTools.GetTransformOption(doc, elem)
            Dim dup = opt.FindDuplicate(opts, Nothing, Nothing)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                opts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next
        Return opts
    End Function

    ''' <summary>
    ''' Same grouping, for exterior opening auto-dimensions.
    ''' </summary>
    <Extension()>
    Public Function GetDistinctExtOpeningAutoDims(ByVal doc As Document, ByVal _elems As List(Of Element)) As List(Of ExtOpeningAutoDim)
        Dim opts As New List(Of ExtOpeningAutoDim)
        For Each elem In _elems
            Dim opt = SolveTools.GetExtOpeningAutoDim(doc, elem)
            Dim dup = opt.FindDuplicate(opts, Nothing, Nothing)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                opts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next
        Return opts
    End Function

    ''' <summary>
    ''' Same grouping, for text options.
    ''' </summary>
    <Extension()>
    Public Function GetDistinctTextOptions(ByVal doc As Document, ByVal _elems As List(Of Element)) As List(Of TextOpt)
        Dim opts As New List(Of TextOpt)
        For Each elem In _elems
            Dim opt = SolveTools.GetTextOption(doc, elem)
            Dim dup = opt.FindDuplicate(opts, Nothing, Nothing)
            If dup Is Nothing Then
                opt.Elems.Add(elem)
                opts.Add(opt)
            Else
                dup.Elems.Add(elem)
            End If
        Next
        Return opts
    End Function

    ''' <summary>
    ''' Returns the selected elements that have a bounding box in the active view, optionally only
    ''' those whose category id equals cat. The default Nothing is the enum's zero value and means
    ''' no category filter; with a filter, every kept element must have a category.
    ''' </summary>
    <Extension()>
    Public Function GetSelectionFromActiveView(ByVal uidoc As UIDocument, Optional ByVal cat As BuiltInCategory = Nothing) As List(Of Element)
        Dim doc As Document = uidoc.Document
        Dim selelist As New List(Of Element)
        For Each selId In uidoc.Selection.GetElementIds()
            Dim selElem = doc.GetElement(selId)
            If selElem.get_BoundingBox(doc.ActiveView) Is Nothing Then Continue For
            If cat = Nothing Then
                selelist.Add(selElem)
            Else
                If selElem.Category.Id.IntegerValue = cat Then selelist.Add(selElem)
            End If
        Next
        Return selelist
    End Function

    ''' <summary>
    ''' The parameter has no declared type, so it is an Object, and the call passes it straight to
    ''' an external helper, returning that helper's string.
    ''' </summary>
    <Extension()>
    Public Function GetXrayHouseCode(doc) As String
        Return CGVisions.Revit.XRAY.API.Utils.getHouseCodeFromProject(doc)
    End Function

    <Extension()>
    Public Function GetXrayHouseName(doc) As String
        Return CGVisions.Revit.XRAY.API.Utils.getHouseNameFromProject(doc)
    End Function

    ''' <summary>
    ''' Counts failing rules across the whole document for every option kind, validating against the
    ''' rules file at _lspecfile. The count is per condition, so an element with two failing
    ''' conditions adds 2. Property conditions also count a missing ParameterId, a parameter the
    ''' element lacks, or an ElementId parameter without a target.
    ''' </summary>
    <Extension()>
    Public Function GetOptionRuleErrorCount(ByVal doc As Document, ByVal _lspecfile As String) As Integer
        Dim xdoc As XDocument = GetXdoc(_lspecfile)
        Dim RuleErrorCount As Integer = 0

        For Each opt In SolveTools.GetObjectOptions(doc, Nothing)
            Dim optRule = New OptRule(xdoc, opt.Rule)
            Dim ruleError = optRule.ValidRule(xdoc)
            If ruleError IsNot Nothing Then RuleErrorCount += 1
        Next

        For Each opt In SolveTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, Nothing)
            For Each cond In opt.Conditions
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                ' The same four property tests as the ErrorsOnly check in
                ' AddAllPropertyOptionLabels, except that every failing condition is counted
                ' instead of stopping at the first.
                If ruleError IsNot Nothing OrElse cond.ParameterId Is Nothing Then
                    RuleErrorCount += 1
                Else
                    Dim p = opt.Elem.get_Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter))
                    If p Is Nothing Then
                        RuleErrorCount += 1
                    Else
                        If p.StorageType = StorageType.ElementId AndAlso (cond.ElementId Is Nothing OrElse cond.ElementId = ElementId.InvalidElementId) Then
                            RuleErrorCount += 1
                        End If
                    End If
                End If
            Next
        Next

        For Each opt In SolveTools.GetTextOptions(doc, Nothing)
            For Each cond In opt.Conditions
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                If ruleError IsNot Nothing Then RuleErrorCount += 1
            Next
        Next

        For Each opt In SolveTools.GetTransformOptions(doc, Nothing)
            For Each cond In opt.Conditions
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                If ruleError IsNot Nothing Then RuleErrorCount += 1
            Next
        Next

        For Each sbo In SolveTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
            For Each cond In sbo.Conditions
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                If ruleError IsNot Nothing Then RuleErrorCount += 1
            Next
        Next

        For Each gpo In SolveTools.GetGlobalParameterOptions(doc)
            For Each cond In gpo.Conditions
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                If ruleError IsNot Nothing Then RuleErrorCount += 1
            Next
        Next

        Dim eoads As New List(Of ExtOpeningAutoDim)
        For Each eoad In SolveTools.GetExtOpeningAutoDims(doc, Nothing)
            ' Auto-dimension conditions without a rule are not validated, just as in the label
            ' refresh.
            For Each cond In eoad.Conditions.Where(Function(c) Not String.IsNullOrEmpty(c.Rule))
                Dim optRule = New OptRule(xdoc, cond.Rule)
                Dim ruleError = optRule.ValidRule(xdoc)
                If ruleError IsNot Nothing Then RuleErrorCount += 1
            Next
        Next

        ' Only worksets with a stored rule are checked, and each adds at most 1.
        Dim WorksetList As List(Of WorksetModel) = GetWorksets(doc)
        Dim WorksetModelsFiltered = WorksetList.Where(Function(wsm) Not String.IsNullOrEmpty(wsm.Rule))
        For Each wsm In WorksetModelsFiltered
            Dim collector As New FilteredElementCollector(doc)
            Dim filter As ElementFilter = New ElementWorksetFilter(wsm.Workset.Id, False)
            Dim worksetElements As IList(Of Element) = collector.WherePasses(filter).ToElements
            Dim MultipleRuleErrorsFound As Boolean = False
            Dim optRule = New OptRule(xdoc, wsm.Rule)
            Dim ruleError = optRule.ValidRule(xdoc)
            If ruleError IsNot Nothing Then RuleErrorCount += 1
        Next

        Return RuleErrorCount
    End Function

    ''' <summary>
    ''' Shows the find and replace dialog, optionally pre-filled, and on OK rewrites matching rules
    ''' for every option kind and for the worksets, saving each changed option through its single
    ''' Save method. All saves run inside one transaction group that becomes a single undo step. A
    ''' text report of old and new rules is written next to the model file, and the user may then
    ''' open it.
    ''' </summary>
    <Extension()>
    Public Sub FindReplaceOptionRules(ByVal uiapp As UIApplication, Optional ByVal _find As String = "", Optional ByVal _replace As String = "")
        Dim doc As Document = uiapp.ActiveUIDocument.Document
        Dim xstring As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim vFind As New LotSpec.Common.Views.FindAndReplace
        If Not String.IsNullOrEmpty(_find) Then vFind.FindWhat = _find
        If Not String.IsNullOrEmpty(_replace) Then vFind.ReplaceWith = _replace
        ' Making the Revit main window the owner keeps the dialog in front of Revit.
        Dim interopHelper = New WindowInteropHelper(vFind)
        interopHelper.Owner = uiapp.MainWindowHandle
        Dim result As Boolean?
        result = vFind.ShowDialog()
        ' Because result is a Boolean?, only an explicit True from ShowDialog proceeds; cancelling
        ' or closing does nothing.
        If result = True Then
            Dim ReportLines As New List(Of String)
            ' Each Save call starts its own transaction inside this group, so no transaction may
            ' already be open on the document.
            Using trxGroup As New TransactionGroup(doc, "Find and Replace Option Rule")
                trxGroup.Start()
                ReportLines.Add("Object Options:")
                For Each opt In SolveTools.GetObjectOptions(doc, Nothing)
                    Dim OriginalRule As String = opt.Rule
                    ' The search ignores case because both the rule and the find text are
                    ' lowercased, and the result stays lowercase until GetRuleString rebuilds it.
                    Dim NewRule As String = opt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                    ' A replacement that only changes letter case is not seen as a change.
                    ' Example: finding "garage" and replacing it with "GARAGE" leaves the
                    ' lowercased rule the same, so nothing is saved or reported.
                    If opt.Rule.ToLower <> NewRule.ToLower Then
                        ' The rewritten rule is parsed against the project XML and turned back
                        ' into a string before it is saved and reported.
                        opt.Rule = New OptRule(xstring, NewRule).GetRuleString()
                        ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalRule & "    New = " & opt.Rule)
                        Dim ErrorMsg As String = ""
                        ' An error from the save is added to the report instead of stopping the
                        ' run, so later options are still processed.
                        SaveObjectOption(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Property Options:")
                For Each opt In SolveTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, Nothing)
                    ' For condition-based kinds, every changed condition is reported, and the
                    ' option is saved once after all its conditions have been checked.
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        Dim ErrorMsg As String = ""
                        SavePropertyOption(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Text Options:")
                For Each opt In SolveTools.GetTextOptions(doc, Nothing)
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        Dim ErrorMsg As String = ""
                        SaveTextOption(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Transform Options:")
                For Each opt In SolveTools.GetTransformOptions(doc, Nothing)
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        Dim ErrorMsg As String = ""
                        SaveTransformOption(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Scope Box Options:")
                ' Scope boxes are reported by scope box id, and saving them also renames each
                ' scope box after its new rules through SaveScopeBoxOption.
                For Each opt In SolveTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
                    Dim sb = opt.ScopeBox
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.ScopeBox.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        Dim ErrorMsg As String = ""
                        SaveScopeBoxOption(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Global Parameter Options:")
                For Each opt In SolveTools.GetGlobalParameterOptions(doc)
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        ' The global parameter save signals failure by throwing, so it is caught
                        ' here to give the same report lines as the other kinds.
                        Try
                            SaveGlobalParameterOption(doc, opt)
                        Catch ex As Exception
                            ReportLines.Add("**ERROR**: " & ex.Message)
                            ReportLines.Add("")
                        End Try
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Exterior Auto Dimensions:")
                For Each opt In SolveTools.GetExtOpeningAutoDims(doc, Nothing)
                    Dim OptionCondChange As Boolean = False
                    For Each iopt In opt.Conditions
                        Dim OriginalIoptRule As String = iopt.Rule
                        Dim NewIoptRule As String = iopt.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                        If iopt.Rule.ToLower <> NewIoptRule.ToLower Then
                            OptionCondChange = True
                            iopt.Rule = New OptRule(xstring, NewIoptRule).GetRuleString()
                            ReportLines.Add(opt.Elem.Id.ToString & " : Old = " & OriginalIoptRule & "    New = " & iopt.Rule)
                        End If
                    Next
                    If OptionCondChange Then
                        Dim ErrorMsg As String = ""
                        SaveExtOpeningAutoDim(doc, opt, ErrorMsg)
                        If Not String.IsNullOrEmpty(ErrorMsg) Then
                            ReportLines.Add(ErrorMsg)
                            ReportLines.Add("")
                        End If
                    End If
                Next
                ReportLines.Add("")
                ReportLines.Add("Workset Options:")
                ' Workset models are read again from storage, and if any rule changed they are all
                ' saved together, since SaveWorksetOptions rewrites the whole list.
                Dim WorksetList As List(Of WorksetModel) = GetWorksets(doc)
                Dim WorksetChange As Boolean = False
                For Each wsm In WorksetList
                    Dim OriginalRule As String = wsm.Rule
                    Dim NewRule As String = wsm.Rule.ToLower.Replace(vFind.FindWhat.ToLower, vFind.ReplaceWith.ToLower)
                    If wsm.Rule.ToLower <> NewRule.ToLower Then
                        WorksetChange = True
                        wsm.Rule = New OptRule(xstring, NewRule).GetRuleString()
                        ReportLines.Add(wsm.Workset.Name & " : Old = " & OriginalRule & "    New = " & wsm.Rule)
                    End If
                Next
                If WorksetChange Then
                    Dim ErrorMsg As String = ""
                    SaveWorksetOptions(doc, WorksetList, ErrorMsg)
                    If Not String.IsNullOrEmpty(ErrorMsg) Then
                        ReportLines.Add(ErrorMsg)
                        ReportLines.Add("")
                    End If
                End If
                ' Assimilate merges the committed saves into one undoable step.
                trxGroup.Assimilate()
            End Using
            Try
                Dim fi As New FileInfo(doc.PathName)
                ' The report is named after the find and replace texts plus a timestamp and is
                ' placed in the model's folder. The time format uses hyphens because colons are
                ' not allowed in Windows file names.
                Dim FilePath As String = fi.DirectoryName & "\" & "Find and Replace Report (Find " & vFind.FindWhat & ", Replace " & vFind.ReplaceWith & ") " & Date.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                ' An existing report with the same name is left untouched, and the prompt below
                ' still opens that file.
                If Not File.Exists(FilePath) Then
                    Using sw As StreamWriter = File.CreateText(FilePath)
                        sw.WriteLine("User = " & Environment.UserName)
                        sw.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                        sw.WriteLine("Find what = " & vFind.FindWhat)
                        sw.WriteLine("Replace with = " & vFind.ReplaceWith)
                        sw.WriteLine()
                        For Each line As String In ReportLines
                            sw.WriteLine(line)
                        Next
                    End Using
                End If
                ' Process.Start opens the report with whatever program the system associates with
                ' text files.
                If System.Windows.MessageBox.Show("Find and Replace complete. Would you like to view the report?", "LotSpec", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
                    System.Diagnostics.Process.Start(FilePath)
                End If
            Catch ex As Exception
                ' Any failure while writing or opening the report is shown in a message box; by
                ' this point the rule changes are already committed.
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
End Module
