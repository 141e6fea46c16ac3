' Exports views and sheets to DWG with a parameter XML beside each drawing, and applies stored
' option rules to the model by deleting, transforming and re-parameterising elements.
' ExportProjectViews exports each matching view, records the DWG paths it wrote, reloads CAD links
' to those paths in open documents from the spec file's folder, then deletes PCP files.
' SolveObjectOptions removes elements whose rule fails against the selected options,
' SolveTransformOptions rotates, mirrors or moves elements whose rule passes, and
' SolvePropertyOptions writes parameter values from passing rules. Failures go into the shared
' failure message list on ExtApp.thisApp.sl and do not stop the remaining elements.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports System.IO

Partial Public Module SolveTools

#Region "SolveTools"
    '
    ' Export project views
    '
    Private Sub ExportProjectViews(lspecfile As String, doc As Document, ost As OptSet, ExportViews As List(Of LotSpec.Revit.Models.ViewModel), Mirror As Boolean, pf As LotSpec.Revit.Models.ProjectFile)
        Dim ps As ProjectSettings = LotSpecXml.GetProjectSettings(lspecfile)
        Dim projectfile As New FileInfo(doc.PathName)

        ' A stored DWG export setting replaces the whole options object, so the paper-space line
        ' scaling set next applies only when no setting is stored.
        Dim exportsettingid As ElementId = GetElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema)
        Dim options As New DWGExportOptions
        options.LineScaling = LineScaling.PaperSpace

        If exportsettingid IsNot Nothing Then
            options = DWGExportOptions.GetPredefinedOptions(doc, doc.GetElement(exportsettingid).Name)
        End If

        Dim LinkedDwgFiles As New List(Of FileModel)

        Dim schema As Schema = MySchemas.ExportViewSchema

        ' Sheets are in the collection too because ViewSheet derives from View, so the cast below
        ' accepts both.
        Dim ecf1 As New FilteredElementCollector(doc)
        Dim evf1 As New List(Of ElementFilter)
        evf1.Add(New ElementCategoryFilter(BuiltInCategory.OST_Views))
        evf1.Add(New ElementCategoryFilter(BuiltInCategory.OST_Sheets))
        Dim lof1 As New LogicalOrFilter(evf1)
        ecf1.WherePasses(lof1)

        For Each v As View In From vw As View In (From ev As Element In ecf1 Select CType(ev, View)) Where Not (vw Is Nothing)
            ' An empty ExportViews list means every view and sheet is a candidate; otherwise only
            ' views whose id appears in the list are exported.
            If ExportViews.Count > 0 Then
                Dim vm = From ev As LotSpec.Revit.Models.ViewModel In ExportViews Where ev.ViewId = v.Id.IntegerValue
                If vm.Count < 1 Then
                    Continue For
                End If
            End If
            ' With an option set, a view is exported only if its ExportViewOptionSets entity lists
            ' that set's code; views without the entity are skipped.
            If Not ost Is Nothing Then
                Dim entity1 As Entity = v.GetEntity(MySchemas.ExportViewOptionSetsSchema)
                If entity1.IsValid Then
                    Dim oplist = entity1.Get(Of IList(Of String))("OptionSets")
                    If oplist.Where(Function(o) o = ost.Code).Count < 1 Then
                        Continue For
                    End If
                Else
                    Continue For
                End If
            End If
            Dim IdList As New List(Of ElementId) From {v.Id}
            ' Drawing name is sheet number, a dash, then the view name, plus a suffix: the solved
            ' extension with no option set, otherwise the code. For example sheet A101, view Plan,
            ' code OS1 and Mirror gives "A101-Plan-M-OS1".
            Dim dwgname As String = v.get_Parameter(BuiltInParameter.VIEWER_SHEET_NUMBER).AsString & "-" & v.Name
            If ost Is Nothing Then
                dwgname &= LotSpecDefaults.SolvedExtension
            Else
                If Mirror = True Then
                    dwgname &= "-M-" & ost.Code
                Else
                    dwgname &= "-" & ost.Code
                End If
            End If
            ' A failure in the export or the XML step marks the run failed and logs the message,
            ' and the loop moves on to the next view.
            Try
                doc.Export(projectfile.DirectoryName, dwgname, IdList, options)
                '
                ' Export parameters
                '
                Dim exportxml As New XDocument
                exportxml = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                Dim xeexportview As New XElement("ExportedView")
                xeexportview.Add(New XAttribute("ProjectFileName", pf.FileName))
                xeexportview.Add(New XAttribute("DrawingFileName", dwgname))
                xeexportview.Add(New XAttribute("ViewId", v.Id.IntegerValue))
                xeexportview.Add(New XAttribute("ViewName", v.Name))
                xeexportview.Add(New XAttribute("ViewType", v.ViewType))
                xeexportview.Add(New XAttribute("ViewScale", v.Scale))
                ' Parameters stored as ElementId are left out; each other parameter gets all three
                ' readings (double, integer, string) whatever its storage type.
                For Each p As Parameter In v.GetOrderedParameters
                    If p.StorageType = StorageType.ElementId Then Continue For
                    Dim xparameter As New XElement("Parameter")
                    xparameter.Add(New XAttribute("Id", p.Id.IntegerValue))
                    xparameter.Add(New XAttribute("Name", p.Definition.Name))
                    xparameter.Add(New XAttribute("StorageType", p.StorageType))
                    xparameter.Add(New XAttribute("AsDouble", p.AsDouble))
                    xparameter.Add(New XAttribute("AsInteger", p.AsInteger))
                    Dim stringvalue As String = p.AsString
                    ' XAttribute rejects a null value, so a missing string becomes empty.
                    If String.IsNullOrEmpty(stringvalue) Then stringvalue = ""
                    xparameter.Add(New XAttribute("AsString", stringvalue))
                    xeexportview.Add(xparameter)
                Next
                exportxml.Add(xeexportview)
                ' The XML gets the same base name as the DWG, so each drawing has its parameter
                ' file beside it in the project folder.
                exportxml.Save(projectfile.DirectoryName & "\" & dwgname & ".xml")
                '
                ' End Export parameters
                '
                If Not ost Is Nothing Then
                    Dim fmdwg As New FileModel
                    fmdwg.FilePath = projectfile.DirectoryName & "\" & dwgname & ".dwg"
                    LinkedDwgFiles.Add(fmdwg)
                End If
            Catch ex As Exception
                ExtApp.thisApp.sl.Failed = True
                ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error exporting view DWG : " & ex.Message))
            End Try
        Next

        Dim pstartfile As New FileInfo(lspecfile)

        ' Only open documents saved in the same folder as the spec file are updated; the folder
        ' names are compared without regard to case.
        For Each openDoc As Document In doc.Application.Documents
            Try

                Dim docfile As New FileInfo(openDoc.PathName)
                If pstartfile.DirectoryName.ToLower = docfile.DirectoryName.ToLower Then
                    ' All reloads in one document are committed together in a single transaction.
                    Using t = New Transaction(openDoc, "Reload Option Set CAD Links")
                        t.Start()
                        Dim cf As New FilteredElementCollector(openDoc)
                        cf.OfClass(GetType(CADLinkType))
                        For Each cfile As CADLinkType In cf
                            If cfile.IsExternalFileReference() = False Then
                                Continue For
                            End If
                            For Each lufile As FileModel In LinkedDwgFiles
                                ' A link is reloaded when its absolute path, as a user-visible
                                ' string, exactly equals a DWG path written above; the first match
                                ' is enough.
                                If ModelPathUtils.ConvertModelPathToUserVisiblePath(cfile.GetExternalFileReference.GetAbsolutePath()) = lufile.FilePath Then
                                    cfile.Reload()
                                    Exit For
                                End If
                            Next
                        Next
                        t.Commit()
                    End Using
                End If
            Catch ex As Exception
            End Try
        Next

        ' Every file matching *.PCP in the project folder is deleted after export.
        Dim fPCP() As FileInfo = projectfile.Directory.GetFiles("*.PCP")
        For Each f As FileInfo In fPCP
            f.Delete()
        Next

    End Sub

    '
    ' Solve object options
    ' 
    Public Sub SolveObjectOptions(doc As Document, OptSels As List(Of OptSel))

        ' Without a primary solve view setting the method does nothing.
        Dim pvsid As ElementId = GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema)
        If pvsid Is Nothing Then Return

        Dim pvs As View = doc.GetElement(pvsid)

        Dim deletelist As ICollection(Of ElementId) = New List(Of ElementId)
        Dim levellist As ICollection(Of ElementId) = New List(Of ElementId)
        ' An option whose rule fails against the selections is removed, unless its element is
        ' pinned or nested in a super component. Levels are held back so their views can be
        ' removed first.
        For Each objOpt As ObjectOpt In GetObjectOptions(doc, Nothing)
            If OptionRule.SolveRule(OptSels, objOpt.Rule) = False Then
                If objOpt.Elem.Pinned = False Then
                    If GetSuperComponent(objOpt.Elem) Is Nothing Then
                        If TypeOf objOpt.Elem Is Level Then
                            levellist.Add(objOpt.Elem.Id)
                        Else
                            deletelist.Add(objOpt.Elem.Id)
                        End If
                    End If
                End If
            End If
        Next

        ' All non-level elements are deleted in one call.
        If deletelist.Count > 0 Then
            doc.Delete(deletelist)
        End If

        If levellist.Count > 0 Then
            For Each lvlid As ElementId In levellist
                If ElementId.InvalidElementId = lvlid Then
                    Continue For
                End If
                Dim lvl As Level = doc.GetElement(lvlid)
                ' Views are tied to a level by matching the associated level name parameter to the
                ' level's name, not by id.
                Dim ecf As New FilteredElementCollector(doc)
                ecf.OfCategory(BuiltInCategory.OST_Views).WhereElementIsNotElementType()
                Dim IdList As ICollection(Of ElementId) = New List(Of ElementId)
                For Each e As Element In ecf.ToElements
                    Dim p As Parameter = e.get_Parameter(BuiltInParameter.VIEW_ASSOCIATED_LEVEL_NAME)
                    If p Is Nothing Then Continue For
                    If p.AsString = lvl.Name Then
                        IdList.Add(e.Id)
                    End If
                Next
                ' One try surrounds the whole view loop, so the first failed delete skips the
                ' remaining views of that level, but the level delete is still attempted.
                Try
                    If IdList.Count > 0 Then
                        For Each vid As ElementId In IdList
                            ' The active view is never deleted, so a level shown in the active
                            ' view may still fail to delete below.
                            If doc.ActiveView.Id = vid Then
                                Continue For
                            End If
                            doc.Delete(vid)
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' A level that cannot be deleted is left in place without a message.
                Try
                    doc.Delete(lvlid)
                Catch ex As Exception
                End Try
            Next
        End If

    End Sub

    '
    ' Solve transform options
    ' 
    Public Sub SolveTransformOptions(doc As Document, OptSels As List(Of OptSel))

        ' Only the first condition whose rule passes is applied to an element (see the Exit For
        ' below); later conditions are not evaluated.
        For Each tro As TransformOpt In GetTransformOptions(doc, Nothing)
            For Each troc As TransformOptCond In tro.Conditions
                If OptionRule.SolveRule(OptSels, troc.Rule) = True Then
                    ' Pinned or nested elements are skipped. Their state does not change between
                    ' conditions, so such an element gets no transform at all.
                    If tro.Elem.Pinned = True OrElse GetSuperComponent(tro.Elem) IsNot Nothing Then
                        Continue For
                    End If

                    Dim ido As New List(Of ElementId) From {tro.Elem.Id}

                    ' Rotation needs a non-zero angle and two reference planes whose lines
                    ' intersect; the axis is vertical through that point.
                    If troc.Rotate AndAlso troc.RotateAngle <> 0 AndAlso troc.RotatePlane1 IsNot Nothing AndAlso troc.RotatePlane2 IsNot Nothing Then
                        Dim aline1 = GetLineFromRefPlane(troc.RotatePlane1)
                        Dim aline2 = GetLineFromRefPlane(troc.RotatePlane2)
                        Dim intersect As XYZ = GetIntersect(aline1, aline2)
                        If intersect IsNot Nothing Then
                            ' With Copy set, the element is first copied in place and the copy is
                            ' rotated. Copy is then cleared so the mirror and move below act on
                            ' that copy instead of copying again.
                            If troc.Copy = True Then
                                ido = ElementTransformUtils.CopyElements(doc, ido, New XYZ(0, 0, 0))
                                troc.Copy = False
                            End If
                            Dim axis As Line = Line.CreateUnbound(intersect, New XYZ(0, 0, 1))
                            ' The angle is stored in degrees; for example 90 becomes 90 / 180 * π
                            ' = π/2 radians.
                            ElementTransformUtils.RotateElements(doc, ido, axis, troc.RotateAngle / 180 * Math.PI)
                        End If
                    End If

                    If troc.Mirror AndAlso troc.MirrorPlane IsNot Nothing Then
                        If troc.Copy = True Then
                            ' A mirror-copy returns the new element ids, so later steps work on
                            ' the mirrored copies.
                            ido = ElementTransformUtils.MirrorElements(doc, ido, troc.MirrorPlane.GetPlane, troc.Copy)
                            troc.Copy = False
                        Else
                            ElementTransformUtils.MirrorElements(doc, ido, troc.MirrorPlane.GetPlane, troc.Copy)
                        End If
                    End If

                    If troc.Translate = True Then
                        If troc.X <> 0.0 OrElse troc.Y <> 0.0 OrElse troc.Z <> 0.0 Then
                            ' Offsets are divided by 12, which treats them as inches in Revit's
                            ' internal feet; for example X = 24 moves 2 feet.
                            Dim vect2 As New XYZ(troc.X / 12, troc.Y / 12, troc.Z / 12)
                            If troc.Copy = True Then
                                ' If Copy is still set here, copies are made at the offset, but
                                ' their ids are not kept.
                                ElementTransformUtils.CopyElements(doc, ido, vect2)
                            Else
                                ElementTransformUtils.MoveElements(doc, ido, vect2)
                            End If
                        End If
                    End If
                    Exit For
                End If
            Next
        Next
    End Sub

    '
    ' Solve conditional property options
    '
    Public Sub SolvePropertyOptions(doc As Document, OptSels As List(Of OptSel))

        Dim popt_schema As Schema = MySchemas.PropertyOptionSchema
        ' Non-group elements are handled first, then group elements, alternating until a group
        ' pass finds nothing.
        Dim options_collect_mode As PropertyOptionCollectMode = PropertyOptionCollectMode.ExcludeGroups

        ' Passes alternate between non-group and group-only collection. The loop ends at the first
        ' group-only pass that returns no options.
        While 1 = 1
            Dim property_options As List(Of PropertyOpt) = GetPropertyOptions(doc, options_collect_mode, Nothing)
            If property_options.Count < 1 AndAlso options_collect_mode = PropertyOptionCollectMode.GroupsOnly Then Exit While
            For Each op As PropertyOpt In property_options
                If Not op.Elem.IsValidObject Then
                    Continue For
                End If
                Try
                    Dim popt_entity As Entity = op.Elem.GetEntity(popt_schema)
                    If popt_entity.IsValid Then
                        ' The stored option entity is removed before its conditions run, so the
                        ' options are used up even if a condition fails.
                        op.Elem.DeleteEntity(popt_schema)
                    End If
                    ' Every passing condition is applied in order, so when two set the same
                    ' parameter the later one wins; this differs from transforms, where only the
                    ' first passing condition applies.
                    For Each op_cond As PropertyOptCond In op.Conditions
                        If OptionRule.SolveRule(OptSels, op_cond.Rule) = True Then
                            If Not op_cond.ParameterId Is Nothing AndAlso Not op_cond.ParameterId = ElementId.InvalidElementId Then
                                ' The parameter id is cast to BuiltInParameter, so only built-in
                                ' parameters can be targeted.
                                Dim p As Parameter = op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter))
                                If Not p Is Nothing Then
                                    ' A read-only parameter skips only this condition; later
                                    ' conditions on the element still run.
                                    If p.IsReadOnly Then
                                        Continue For
                                    End If
                                    If p.StorageType = StorageType.ElementId Then
                                        If Not op_cond.ElementId Is Nothing AndAlso Not op_cond.ElementId = ElementId.InvalidElementId Then
                                            op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).Set(op_cond.ElementId)
                                        Else
                                            ' A missing target id is logged but does not mark the
                                            ' run failed.
                                            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage("", "Error solving property option for Element with Id = " & op.Elem.Id.IntegerValue & " : Missing target Family or Type."))
                                        End If
                                    ElseIf p.StorageType = StorageType.Integer Then
                                        ' The option value is parsed as an integer; "3" sets 3,
                                        ' and text that is not a number throws and is logged
                                        ' below.
                                        op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).Set(Convert.ToInt32(op_cond.OptValue))
                                    ElseIf p.StorageType = StorageType.Double Then
                                        ' A leading "@" marks a relative change. The text after it
                                        ' is parsed by SetValueString in display units, read back
                                        ' in internal units, and added to the original; for
                                        ' example original 10 and "@2" in the same units give 12.
                                        If op_cond.OptValue.Substring(0, 1) = "@" Then
                                            Dim orig_value As Double = op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).AsDouble
                                            op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).SetValueString(op_cond.OptValue.Substring(1))
                                            Dim mod_value As Double = op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).AsDouble
                                            Dim final_value As Double = orig_value + mod_value
                                            op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).Set(final_value)
                                        Else
                                            ' Without "@" the value is parsed as display text in
                                            ' the project's units.
                                            op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).SetValueString(op_cond.OptValue)
                                        End If
                                    ElseIf p.StorageType = StorageType.String Then
                                        ' View and level names are set through the Name property;
                                        ' other string parameters are written directly.
                                        If TypeOf op.Elem Is View AndAlso p.Id.IntegerValue = BuiltInParameter.VIEW_NAME Then
                                            Dim v As View = TryCast(op.Elem, View)
                                            v.Name = op_cond.OptValue
                                        ElseIf TypeOf op.Elem Is Level And p.Id.IntegerValue = BuiltInParameter.DATUM_TEXT Then
                                            Dim lvl As Level = TryCast(op.Elem, Level)
                                            lvl.Name = op_cond.OptValue
                                        Else
                                            op.Elem.get_Parameter(CType(op_cond.ParameterId.IntegerValue, BuiltInParameter)).Set(op_cond.OptValue)
                                        End If
                                    End If
                                Else
                                    ' Both a null parameter and a missing or invalid parameter id
                                    ' log the same "Missing target property" message.
                                    ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage("", "Error solving property option for Element with Id = " & op.Elem.Id.IntegerValue & " : Missing target property."))
                                End If
                            Else
                                ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage("", "Error solving property option for Element with Id = " & op.Elem.Id.IntegerValue & " : Missing target property."))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' An exception stops the remaining conditions for this element only; the next
                    ' element is still processed.
                    ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error solving property option for Element with Id = " & op.Elem.Id.IntegerValue & " : " & ex.Message))
                End Try
            Next
            ' The mode switches after every pass, so the loop keeps running while group passes
            ' find options.
            If options_collect_mode = PropertyOptionCollectMode.ExcludeGroups Then
                options_collect_mode = PropertyOptionCollectMode.GroupsOnly
            Else
                options_collect_mode = PropertyOptionCollectMode.ExcludeGroups
            End If
        End While

    End Sub

#End Region


End Module
