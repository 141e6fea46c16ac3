Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Revit
Imports LotSpec.Revit.Commands

''' <summary>The ribbon commands that open no window, run through Execute on a model in memory.</summary>
Public Class CommandTests
    Inherits ModelTest

    <Fact>
    Public Sub SelectObjectsByScopeBoxSelectsWhatLiesInsideTheBox()
        ' A plan view is added first. The box covers X and Y from 0 to 10. The first wall (2 to 4)
        ' lies wholly inside it, and the second wall (8 to 12) runs past its edge, so the second
        ' wall must not be picked up.
        Add(New ViewPlan())
        Dim box = AddBox(BuiltInCategory.OST_VolumeOfInterest, 0, 0, 10, 10)
        Dim inside = AddBox(BuiltInCategory.OST_Walls, 2, 2, 4, 4)
        AddBox(BuiltInCategory.OST_Walls, 8, 8, 12, 12)
        ' The wall is refused by the scope box filter, so the pick goes on to the box.
        sel.QueuedPicks.Enqueue(inside)
        sel.QueuedPicks.Enqueue(box)
        ' The run must succeed and leave exactly the inside wall selected: neither the box that
        ' was picked nor the wall that overruns it.
        Assert.Equal(Result.Succeeded, Run(New SelectObjectsByScopeBox()))
        Assert.Equal({inside.Id}, sel.GetElementIds())

        ' A selected scope box needs no pick; with none selected a cancelled pick cancels.
        sel.SetElementIds({box.Id})
        ' Both queued picks were used by the first run, so this success shows that the selected
        ' box was used without asking for a pick.
        Assert.Equal(Result.Succeeded, Run(New SelectObjectsByScopeBox()))
        Assert.Equal({inside.Id}, sel.GetElementIds())
        ' Only a wall is selected, so the command has to ask for a scope box, and the expected
        ' Cancelled comes from that pick.
        sel.SetElementIds({inside.Id})
        Assert.Equal(Result.Cancelled, Run(New SelectObjectsByScopeBox()))
    End Sub

    <Fact>
    Public Sub SetRefPlaneScopeBoxSetsTheSelectedPlanesScopeBox()
        Dim box = AddBox(BuiltInCategory.OST_VolumeOfInterest, 0, 0, 10, 10)
        ' The three reference planes each start with a Scope Box parameter holding the invalid id,
        ' so none of them has a box yet.
        Dim planes = Enumerable.Range(0, 3).Select(
            Function(i)
                Dim rp As New ReferencePlane()
                rp.AddParameter("Scope Box", StorageType.ElementId, ElementId.InvalidElementId, PlaneScopeBox)
                Return Add(rp)
            End Function).ToList()
        ' The selection mixes two planes with the box itself, and the box is also queued as the
        ' pick. The expected result shows the box is passed over as a target and only the planes
        ' take its id.
        sel.SetElementIds({planes(0).Id, box.Id, planes(1).Id})
        sel.QueuedPicks.Enqueue(box)
        Assert.Equal(Result.Succeeded, Run(New SetRefPlaneScopeBox()))
        ' The planes are found again through the document by their stored scope box. This checks
        ' that the parameter was written on exactly planes 0 and 1.
        Assert.Equal({planes(0).Id, planes(1).Id}, SolveTools.GetScopeBoxPlanes(doc, box.Id).Select(Function(e) e.Id))

        ' Cancelling the scope box pick changes no plane.
        sel.SetElementIds({planes(2).Id})
        ' No pick is queued this time. The count staying at 2 shows that planes(2) kept its
        ' invalid id.
        Assert.Equal(Result.Cancelled, Run(New SetRefPlaneScopeBox()))
        Assert.Equal(2, SolveTools.GetScopeBoxPlanes(doc, box.Id).Count)
    End Sub

    <Fact>
    Public Sub DisableAnalyticalModelsClearsEveryEnabledModel()
        ' Each tuple is (parameter value, read-only). The three cases are enabled and writable,
        ' enabled but read-only, and already off.
        Dim models = {(1, False), (1, True), (0, False)}.Select(
            Function(m)
                Dim e As New Element()
                e.AddParameter("Enable Analytical Model", StorageType.Integer, m.Item1, BuiltInParameter.STRUCTURAL_ANALYTICAL_MODEL, ParameterType.YesNo, isReadOnly:=m.Item2)
                Return Add(e)
            End Function).ToList()
        Assert.Equal(Result.Succeeded, Run(New DisableAnalyticalModels()))
        ' The expected values are 0, 1 and 0: the writable enabled model is cleared, the read-only
        ' one keeps 1, and the one already off stays 0.
        Assert.Equal({0, 1, 0}, models.Select(Function(e) e.get_Parameter(BuiltInParameter.STRUCTURAL_ANALYTICAL_MODEL).AsInteger()))
    End Sub

    <Fact>
    Public Sub SelectNotAssociatedSelectsFamiliesAndLinesOffTheirWorkPlane()
        ' The cases are a family instance off its plane, a line off its plane, a family instance
        ' on a level, and a wall off its plane.
        Dim elems As Element() = {New FamilyInstance(), New CurveElement(), New FamilyInstance(), New Wall()}
        Dim planes = {"<not associated>", "<not associated>", "Level : Level 1", "<not associated>"}
        For i = 0 To elems.Length - 1
            elems(i).AddParameter("Work Plane", StorageType.String, planes(i), BuiltInParameter.SKETCH_PLANE_PARAM, isReadOnly:=True)
            Add(elems(i))
        Next
        Assert.Equal(Result.Succeeded, Run(New SelectNotAssociated()))
        ' Only the first two are expected. The third names a level as its work plane, and the wall
        ' is neither a family instance nor a curve element, even though it reads as not
        ' associated.
        Assert.Equal({elems(0).Id, elems(1).Id}, sel.GetElementIds())
    End Sub

    <Fact>
    Public Sub InsertSolvedDWGLinksMakesOneViewPerExportedDrawing()
        ' Option sets S1 and S2 (lotspec.xml); only S1 has an exported drawing.
        Dim setDir = Path.Combine(dir, LotSpecDefaults.OptionSetsCategory, "S1")
        ' The set folder sits under the option-sets category folder inside the project folder,
        ' beside the lotspec.xml that ModelTest writes.
        Directory.CreateDirectory(setDir)
        ' The drawing only has to exist; its contents are empty.
        File.WriteAllText(Path.Combine(setDir, "A101-Plan-S1.dwg"), "")
        ' The sidecar xml shares the drawing's base name. It carries the source view's id, name
        ' and scale, which the drafting view takes over.
        Dim exported = <ExportedView ViewId="42" ViewName="Plan" ViewScale="48"/>
        exported.Save(Path.Combine(setDir, "A101-Plan-S1.xml"))
        ' A drafting view family type is added so the model has a drafting type for the new view.
        Add(New ViewFamilyType With {.ViewFamily = ViewFamily.Drafting})

        Assert.Equal(Result.Succeeded, Run(New InsertSolvedDWGLinks()))
        ' A drawing that is linked already is not linked again.
        Assert.Equal(Result.Succeeded, Run(New InsertSolvedDWGLinks()))
        ' After two runs there is still exactly one link, tied to set S1 and to the view name from
        ' the sidecar.
        Dim link = Assert.Single(ProjectTools.GetCADLinks(doc))
        Assert.Equal(("S1", "Plan"), (link.OptionSet.Code, link.ViewName))
        Dim v = Assert.Single(New FilteredElementCollector(doc).OfClass(GetType(ViewDrafting)).Cast(Of View))
        ' The one drafting view is named after the drawing's base name, takes scale 48, and stores
        ' source view id 42 in its master-set entity.
        Assert.Equal(("A101-Plan-S1", 48, 42), (v.Name, v.Scale, v.GetEntity(MySchemas.MasterSetViewSchema).Get(Of Integer)("SourceViewId")))
        ' Quick Sheets and Purge Unused know the view's set from its link.
        Assert.Equal("S1", MasterSetTools.GetMasterSetCode(doc, v))
    End Sub

    <Fact>
    Public Sub CreateSolvedRevitLinkViewsShowsOneSolvedSetPerCopy()
        ' The active plan is named Level 1, and each copy's name is built from it.
        Dim plan = Add(New ViewPlan())
        Edit(Sub() plan.Name = "Level 1")
        doc.ActiveView = plan
        ' Three links are made. Two have link types carrying a master-set entity with codes STD
        ' and BIG, and the third link's type has no entity.
        Dim instances = {"STD", "BIG", ""}.Select(
            Function(code)
                Dim inst As RevitLinkInstance = Nothing
                Edit(Sub()
                         ' Each link type points at a file named after its code in the temp
                         ' folder, so the three paths differ.
                         Dim lt = doc.GetElement(RevitLinkType.Create(doc, ModelPathUtils.ConvertUserVisiblePathToModelPath(Path.Combine(dir, code & "x.rvt")), New RevitLinkOptions(True)).ElementId)
                         If code <> "" Then
                             Dim ent As New Entity(MySchemas.MasterSetDataSchema)
                             ent.Set(Of String)("OptionSetCode", code)
                             ent.Set(Of String)("SourceViewName", "")
                             lt.SetEntity(ent)
                         End If
                         ' The instance is created in the same transaction, after its type has its
                         ' entity.
                         inst = RevitLinkInstance.Create(doc, lt.Id)
                     End Sub)
                Return inst
            End Function).ToList()

        Assert.Equal(Result.Succeeded, Run(New CreateSolvedRevitLinkViews()))
        ' Copies made before are kept and not made again.
        Assert.Equal(Result.Succeeded, Run(New CreateSolvedRevitLinkViews()))
        ' The copies are every plan except Level 1, sorted by name, so copies(0) is the BIG copy
        ' and copies(1) the STD copy.
        Dim copies = New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).Cast(Of View).Where(Function(c) c.Id <> plan.Id).OrderBy(Function(c) c.Name).ToList()
        Assert.Equal({"Level 1 - BIG", "Level 1 - STD"}, copies.Select(Function(c) c.Name))
        ' In each copy, only the other set's link is hidden; the untagged link stays visible in
        ' both. For example, in the BIG copy only the STD instance is hidden.
        Assert.Equal({True, False, False}, instances.Select(Function(i) i.IsHidden(copies(0))))
        Assert.Equal({False, True, False}, instances.Select(Function(i) i.IsHidden(copies(1))))
        ' Every copy records Level 1's element id as its source view.
        Assert.All(copies, Sub(c) Assert.Equal(plan.Id.IntegerValue, c.GetEntity(MySchemas.MasterSetViewSchema).Get(Of Integer)("SourceViewId")))
    End Sub
End Class
