' Reads option data that the add-in stores as extensible storage entities on Revit elements and
' rebuilds it as the add-in's model objects, and runs an XRAY XML export. Each reader looks up a
' schema from MySchemas, checks that the element's entity for it is valid, and turns each
' sub-entity in its "Conditions" list into one condition object linked back to its parent. Batch
' property options are a list held on the project information element, and each one carries a
' nested property option and a list of filters. The XRAY export temporarily changes the XRAY
' database path and puts it back after the export finishes or fails.
Imports System.IO
Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Lighting
Imports LotSpec.Revit.Models
Imports LotSpec.Common.Models

Partial Public Module SolveTools

#Region "Options"

    ''' <summary>
    ''' Builds the opening auto-dimension options for an element from its stored conditions. If any
    ''' stored view id no longer resolves to a view, the partly filled result is dropped and
    ''' replaced by a fresh object that holds only the element.
    ''' </summary>
    Public Function GetExtOpeningAutoDim(doc As DB.Document, elem As DB.Element) As ExtOpeningAutoDim
        ' retrieve options saved to the project information
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.ExtOpeningAutoDimSchema ' save schema
        Dim eoad As New ExtOpeningAutoDim ' set new options
        eoad.Elem = elem

        Dim ent As DB.ExtensibleStorage.Entity ' set entity
        ' An invalid entity means nothing was saved on this element, so the returned object keeps
        ' whatever conditions its constructor gave it.
        If (elem.GetEntity(schema).IsValid) Then
            ' retrieve entity
            ent = elem.GetEntity(schema)
            eoad.Conditions = New ObjectModel.ObservableCollection(Of ExtOpeningAutoDimCond)
            For Each entCond As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                ' retrieve condition options
                Dim cnd As New ExtOpeningAutoDimCond(eoad, "")
                cnd.ViewId = entCond.Get(Of DB.ElementId)("View")
                ' GetElement returns Nothing for a deleted view, so reading Name throws, and that
                ' stops the whole read rather than skipping one condition.
                Try
                    cnd.ViewName = doc.GetElement(cnd.ViewId).Name
                Catch ex As Exception
                    eoad = Nothing
                    Exit For
                End Try
                cnd.IsFront = entCond.Get(Of Boolean)("IsFront")
                cnd.IsBack = entCond.Get(Of Boolean)("IsBack")
                cnd.IsLeft = entCond.Get(Of Boolean)("IsLeft")
                cnd.IsRight = entCond.Get(Of Boolean)("IsRight")
                cnd.DimLeft = entCond.Get(Of Boolean)("DimLeft")
                cnd.DimRight = entCond.Get(Of Boolean)("DimRight")
                cnd.DimCenter = entCond.Get(Of Boolean)("DimCenter")
                cnd.Rule = entCond.Get(Of String)("Rule")
                eoad.Conditions.Add(cnd)
            Next
        End If
        ' Also reached when the catch above cleared the object; the replacement is bound to the
        ' same element so callers can still save back to it.
        If eoad Is Nothing Then
            eoad = New ExtOpeningAutoDim()
            eoad.Elem = elem
        End If
        Return eoad
    End Function

    ''' <summary>
    ''' Rebuilds a property option from the element's stored conditions. With GetLoadingData set, it
    ''' also resolves the stored parameter and element ids into live objects and display text for
    ''' the editor.
    ''' </summary>
    Public Function GetPropertyOption(doc As DB.Document, elem As DB.Element, Optional GetLoadingData As Boolean = False) As PropertyOpt
        ' retrieve options saved to the project information
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.PropertyOptionSchema ' save schema
        Dim po As New PropertyOpt(elem) ' set new options

        Dim ent As DB.ExtensibleStorage.Entity ' set entity
        If (elem.GetEntity(schema).IsValid) Then
            ' retrieve entity
            ent = elem.GetEntity(schema)
            po.Conditions = New ObjectModel.ObservableCollection(Of PropertyOptCond)
            For Each entOpt As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                ' retrieve text option condition options
                Dim po_cond As New PropertyOptCond(po, "")
                po_cond.Rule = entOpt.Get(Of String)("Rule")
                po_cond.ParameterId = entOpt.Get(Of DB.ElementId)("ParameterId")
                ' InvalidElementId is the stored marker for "not set", and it becomes Nothing so
                ' later code can test for a missing value directly.
                If po_cond.ParameterId = DB.ElementId.InvalidElementId Then
                    po_cond.ParameterId = Nothing
                Else
                    If GetLoadingData Then
                        ' A built-in parameter's ElementId integer equals its BuiltInParameter
                        ' enum value, so the cast recovers the parameter from the stored id.
                        po_cond.InitialParameter = elem.Parameter(CType(po_cond.ParameterId.IntegerValue, DB.BuiltInParameter))
                    End If
                End If
                po_cond.ElementId = entOpt.Get(Of DB.ElementId)("AsElementId")
                If po_cond.ElementId = DB.ElementId.InvalidElementId Then
                    po_cond.ElementId = Nothing
                Else
                    If GetLoadingData Then
                        ' For an element type the display text is "FamilyName: Name", for example
                        ' family "Basic Wall" and type "Generic" give "Basic Wall: Generic". Other
                        ' elements use their Name, and an id that no longer resolves leaves the
                        ' text empty.
                        Dim ElemValue As DB.Element = doc.GetElement(po_cond.ElementId)
                        Dim ElType As DB.ElementType = TryCast(ElemValue, DB.ElementType)
                        If ElType IsNot Nothing Then
                            po_cond.InitialOptValue = ElType.FamilyName & ": " & ElType.Name
                        ElseIf ElemValue IsNot Nothing Then
                            po_cond.InitialOptValue = ElemValue.Name
                        End If
                    End If
                End If
                po_cond.OptValue = entOpt.Get(Of String)("AsString")
                ' If no display text came from an element, the stored string value is shown
                ' instead.
                If String.IsNullOrEmpty(po_cond.InitialOptValue) Then
                    po_cond.InitialOptValue = po_cond.OptValue
                End If
                po.Conditions.Add(po_cond)
            Next
        End If
        Return po
    End Function

    ''' <summary>
    ''' Collects every text note that has stored text options, across the whole document or, when a
    ''' view is given, only the elements the collector finds in that view.
    ''' </summary>
    Public Function GetTextOptions(doc As DB.Document, Optional v As DB.View = Nothing) As List(Of TextOpt)
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.TextOptionSchema() 'set schema
        Dim tOptions As New List(Of TextOpt)
        Dim coll As DB.FilteredElementCollector
        If v Is Nothing Then
            coll = New DB.FilteredElementCollector(doc)
        Else
            coll = New DB.FilteredElementCollector(doc, v.Id)
        End If
        coll.OfCategory(DB.BuiltInCategory.OST_TextNotes) 'use OfCategory
        ' The schema test here means GetTextOption always takes its valid-entity branch for these
        ' elements, so each result has a freshly built Conditions collection.
        Dim elements = coll.Where(Function(e) e.GetEntity(schema).IsValid())
        For Each elem In elements
            Dim [to] As TextOpt = GetTextOption(doc, elem) ' retrieve textoption, ignore empty
            ' Text notes whose stored condition list is empty are left out of the result.
            If [to].Conditions.Count > 0 Then tOptions.Add([to])
        Next
        Return tOptions
    End Function

    ''' <summary>
    ''' Rebuilds the prefix, text, suffix and replace flag of each stored text condition for one
    ''' text note.
    ''' </summary>
    Public Function GetTextOption(doc As DB.Document, elem As DB.Element) As TextOpt
        ' retrieve options saved to the textform
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.TextOptionSchema ' save schema
        Dim [to] As New TextOpt(elem) ' set new options

        Dim ent As DB.ExtensibleStorage.Entity ' set entity
        If (elem.GetEntity(schema).IsValid) Then
            ' retrieve entity
            ent = elem.GetEntity(schema)
            [to].Conditions = New ObjectModel.ObservableCollection(Of TextOptCond)
            For Each entOpt As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                ' retrieve text option condition options
                Dim to_cond As New TextOptCond([to], "")
                to_cond.Rule = entOpt.Get(Of String)("Rule")
                to_cond.Prefix = entOpt.Get(Of String)("Prefix")
                to_cond.Text = entOpt.Get(Of String)("Text")
                to_cond.Suffix = entOpt.Get(Of String)("Suffix")
                to_cond.ReplaceText = entOpt.Get(Of Boolean)("ReplaceText")
                [to].Conditions.Add(to_cond)
            Next
        End If
        Return [to]
    End Function

    ''' <summary>
    ''' Walks the global parameters in the order the GlobalParametersManager reports and keeps only
    ''' those with at least one stored condition.
    ''' </summary>
    Public Function GetGlobalParameterOptions(doc As DB.Document) As List(Of GlobalParameterOpt)
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.GlobalParameterOptionSchema 'set schema
        ' get the list of global parameters
        Dim gpOptions As New List(Of GlobalParameterOpt)
        For Each gpElId In DB.GlobalParametersManager.GetGlobalParametersOrdered(doc)
            Dim go As GlobalParameterOpt = GetGlobalParameterOption(doc, doc.GetElement(gpElId))
            If go.Conditions.Count > 0 Then gpOptions.Add(go)
        Next
        Return gpOptions
    End Function

    Public Function GetGlobalParameterOption(doc As DB.Document, elem As DB.Element) As GlobalParameterOpt
        ' retrieve options saved to the global parameter
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.GlobalParameterOptionSchema ' save schema
        Dim go As New GlobalParameterOpt(elem) ' set new options

        Dim ent As DB.ExtensibleStorage.Entity ' set entity
        If (elem.GetEntity(schema).IsValid) Then
            ' retrieve entity
            ent = elem.GetEntity(schema)
            ' Unlike the other readers, no new Conditions collection is created here, so
            ' conditions are appended to the one the object already holds.
            For Each entOpt As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                ' retrieve global parameter option condition options
                Dim go_cond As New GlobalParameterOptCond(go, "")
                go_cond.Rule = entOpt.Get(Of String)("Rule")
                go_cond.OptValue = entOpt.Get(Of String)("ValueAsString")
                go.Conditions.Add(go_cond)
            Next
        End If
        Return go
    End Function

    ''' <summary>
    ''' Reads every batch property option from the list stored on the project information element,
    ''' in stored order.
    ''' </summary>
    Public Function GetBatchPropertyOptions(doc As DB.Document) As List(Of BatchPropertyOpt)
        ' get options list
        Dim boList As New List(Of BatchPropertyOpt)

        ' get schema
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.BatchPropertyOptionsSchema()

        ' get singleton element
        Dim coll As New DB.FilteredElementCollector(doc)
        coll.OfCategory(DB.BuiltInCategory.OST_ProjectInformation)
        ' The project information element is taken as the first one the collector returns.
        Dim elem As DB.Element = coll.ElementAtOrDefault(0)

        ' get data storage element
        Dim ent As DB.ExtensibleStorage.Entity = elem.GetEntity(schema)
        If ent.IsValid Then
            For Each entOpt As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Options")
                boList.Add(GetBatchPropertyOption(doc, entOpt))
            Next
        End If
        Return boList
    End Function
    ''' <summary>
    ''' Finds a single batch property option by its GUID, scanning the same stored list, and returns
    ''' Nothing when no entry matches.
    ''' </summary>
    Public Function GetBatchPropertyOption(doc As DB.Document, _guid As Guid) As BatchPropertyOpt
        ' get schema
        Dim schema As DB.ExtensibleStorage.Schema = MySchemas.BatchPropertyOptionsSchema()

        ' get singleton element
        Dim coll As New DB.FilteredElementCollector(doc)
        coll.OfCategory(DB.BuiltInCategory.OST_ProjectInformation)
        Dim elem As DB.Element = coll.ElementAtOrDefault(0)

        ' get data storage element
        Dim ent As DB.ExtensibleStorage.Entity = elem.GetEntity(schema)
        If ent.IsValid Then
            For Each entOpt As DB.ExtensibleStorage.Entity In ent.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Options")
                ' The first entry with a matching GUID wins, so if a GUID appears twice the later
                ' entries are ignored.
                If entOpt.Get(Of Guid)("GUID") = _guid Then
                    Return GetBatchPropertyOption(doc, entOpt)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Turns one stored batch option entity into a BatchPropertyOpt, with its nested property
    ''' option and its filters.
    ''' </summary>
    Public Function GetBatchPropertyOption(doc As DB.Document, entBatchPropertyOpt As DB.ExtensibleStorage.Entity) As BatchPropertyOpt
        Dim batchPropertyOption As New BatchPropertyOpt
        batchPropertyOption.Id = entBatchPropertyOpt.Get(Of Guid)("GUID")
        batchPropertyOption.Name = entBatchPropertyOpt.Get(Of String)("Name")
        batchPropertyOption.CategoryId = entBatchPropertyOpt.Get(Of DB.ElementId)("Category")
        batchPropertyOption.IsDisabled = entBatchPropertyOpt.Get(Of Boolean)("IsDisabled")
        '' get property option
        Dim propOpt As New PropertyOpt(Nothing)
        Dim propElem As DB.Element = Nothing
        Dim coll As New DB.FilteredElementCollector(doc)
        ' The first non-type element of the stored category becomes the option's element. When the
        ' category has no instances, the element stays Nothing.
        Dim elList As List(Of DB.Element) = coll.OfCategoryId(batchPropertyOption.CategoryId).WhereElementIsNotElementType().ToElements
        If elList.Count > 0 Then
            ' set property option element
            propOpt.Elem = elList(0)
        End If
        ' A missing nested entity leaves the property option with no rebuilt conditions.
        If entBatchPropertyOpt.Get(Of DB.ExtensibleStorage.Entity)("PropertyOption").IsValid() Then
            Dim entOpt As DB.ExtensibleStorage.Entity = entBatchPropertyOpt.Get(Of DB.ExtensibleStorage.Entity)("PropertyOption")
            ' retrieve entity
            propOpt.Conditions = New ObjectModel.ObservableCollection(Of PropertyOptCond)
            For Each entCond As DB.ExtensibleStorage.Entity In entOpt.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                Dim po_cond As New PropertyOptCond(propOpt, "")
                po_cond.Rule = entCond.Get(Of String)("Rule")
                po_cond.ParameterId = entCond.Get(Of DB.ElementId)("ParameterId")
                If po_cond.ParameterId = DB.ElementId.InvalidElementId Then
                    po_cond.ParameterId = Nothing
                End If
                po_cond.ElementId = entCond.Get(Of DB.ElementId)("AsElementId")
                If po_cond.ElementId = DB.ElementId.InvalidElementId Then
                    po_cond.ElementId = Nothing
                End If
                po_cond.OptValue = entCond.Get(Of String)("AsString")
                ' No element names are looked up here, unlike in GetPropertyOption, so the initial
                ' display value is always the stored string.
                If String.IsNullOrEmpty(po_cond.InitialOptValue) Then
                    po_cond.InitialOptValue = po_cond.OptValue
                End If
                propOpt.Conditions.Add(po_cond)
            Next
        End If
        batchPropertyOption.PropertyOpt = propOpt
        ' get filters
        Dim filtersList As New List(Of BatchPropertyOptFilter)
        ' Entries may have no stored filter list, and then the option gets an empty filter
        ' collection.
        Dim entFilters As Collections.Generic.IList(Of DB.ExtensibleStorage.Entity) = entBatchPropertyOpt.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Filters")
        If entFilters IsNot Nothing Then
            For Each entFilter As DB.ExtensibleStorage.Entity In entFilters
                Dim bpFilter As New BatchPropertyOptFilter(batchPropertyOption)
                ' IsLoading is set while the filter's conditions are filled. It is cleared only
                ' after the filter has been added to the list.
                bpFilter.IsLoading = True
                '' get filters conditions
                bpFilter.Conditions = New ObjectModel.ObservableCollection(Of BatchPropertyOptFilterCond)
                For Each entCond As DB.ExtensibleStorage.Entity In entFilter.Get(Of Collections.Generic.IList(Of DB.ExtensibleStorage.Entity))("Conditions")
                    Dim bpFilterCond As New BatchPropertyOptFilterCond(bpFilter)
                    bpFilterCond.ParameterId = entCond.Get(Of DB.ElementId)("ParameterId")
                    bpFilterCond.IsEqual = entCond.Get(Of Boolean)("IsEqual")
                    ' As with property conditions, InvalidElementId marks an unset parameter or
                    ' value and becomes Nothing.
                    If bpFilterCond.ParameterId = DB.ElementId.InvalidElementId Then
                        bpFilterCond.ParameterId = Nothing
                    End If
                    bpFilterCond.ElementId = entCond.Get(Of DB.ElementId)("AsElementId")
                    If bpFilterCond.ElementId = DB.ElementId.InvalidElementId Then
                        bpFilterCond.ElementId = Nothing
                    End If
                    bpFilterCond.OptValue = entCond.Get(Of String)("AsString")
                    If String.IsNullOrEmpty(bpFilterCond.InitialOptValue) Then
                        bpFilterCond.InitialOptValue = bpFilterCond.OptValue
                    End If
                    bpFilter.Conditions.Add(bpFilterCond)
                Next
                filtersList.Add(bpFilter)
                bpFilter.IsLoading = False
            Next
        End If
        ' The filters are gathered in a plain list first and wrapped in one observable collection
        ' at the end, so the collection is built in a single step.
        batchPropertyOption.Filters = New ObjectModel.ObservableCollection(Of BatchPropertyOptFilter)(filtersList)
        Return batchPropertyOption
    End Function


    ''' <summary>
    ''' Exports the document through the XRAY scanning API to an XML file, using the project's own
    ''' XRAY database if one is set. It does nothing when XRAY is not installed and throws when the
    ''' house code or name is missing.
    ''' </summary>
    Sub XrayCollect(doc As DB.Document, xmlStreamPath As String, ost As OptSet, ps As ProjectSettings)
        If SettingTools.IsXrayInstalled Then
            ' set possible custom xray database
            Dim defaultdb As String = CGVisions.Revit.XRAY.API.Utils.getDatabasePath()
            ' An empty or malformed database path makes FileInfo throw, and that error is ignored,
            ' so the default database stays in use.
            Try
                Dim dbinfo As New FileInfo(ps.XrayDatabase)
                If dbinfo.Exists Then
                    CGVisions.Revit.XRAY.API.Utils.setDatabasePath(ps.XrayDatabase)
                End If
            Catch ex As Exception

            End Try

            ' get housecodes
            Dim houseCode As String = ""
            Dim houseName As String = ""
            ' Failures reading the house code or name are ignored, and they then count as not set.
            Try
                houseCode = ProjectTools.GetXrayHouseCode(doc)
                houseName = ProjectTools.GetXrayHouseName(doc)
            Catch ex As Exception

            End Try
            ' Both values must be non-empty before any file is written.
            If Not String.IsNullOrEmpty(houseCode) AndAlso Not String.IsNullOrEmpty(houseName) Then
                Try
                    Dim uIdoc As New UI.UIDocument(doc)
                    Dim uiApp As UI.UIApplication = uIdoc.Application
                    Dim collectAsXml As New CGVisions.Revit.XRAY.API.ScanningEngine.ElementCollector()
                    ' output XML, closed when the collection ends or throws
                    Using xmlStream As New IO.FileStream(xmlStreamPath, IO.FileMode.Create)
                        ' Without an option set, the pipeline XML collector runs with no
                        ' configuration. With an option set, an as-built configuration is built
                        ' from it.
                        If ost Is Nothing Then
                            collectAsXml.Collect_AsBIMPipelineXML(doc, xmlStream, CGVisions.Revit.XRAY.API.ScanningEngine.ElementCollector.OptionSupport.None, True, False)
                        Else
                            Dim config As New CGVisions.Revit.XRAY.API.Models.Configuration
                            config.name = ost.Name
                            config.options = New List(Of CGVisions.Revit.XRAY.API.Models.OptionInformation)
                            ' Each selected option becomes one XRAY option entry, with its code
                            ' kept and its name used as the description.
                            For Each os As OptSel In ost.OptSels
                                Dim o As New CGVisions.Revit.XRAY.API.Models.OptionInformation
                                o.code = os.Code
                                o.description = os.Name
                                config.options.Add(o)
                            Next
                            collectAsXml.Collect_AsBuilt_AsXML(doc, xmlStream, CGVisions.Revit.XRAY.API.ScanningEngine.ElementCollector.OptionSupport.None, config)
                        End If
                    End Using

                Catch ex As Exception
                    ' The database path is restored before the exception is rethrown, so a failed
                    ' export does not leave the custom database active.
                    CGVisions.Revit.XRAY.API.Utils.setDatabasePath(defaultdb)
                    Throw ex
                End Try
                CGVisions.Revit.XRAY.API.Utils.setDatabasePath(defaultdb)
            Else
                Throw New Exception("Pipeline House Code and/or Name is not set in project information.")
            End If
        End If
    End Sub

#End Region

End Module
