Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Macros
Imports Autodesk.Revit.UI
Imports Dynamo.Applications
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit
Imports LotSpec.Revit.Models

''' <summary>SolveTools.SolveProject, step by step, on small models built through the stand-in.</summary>
Public Class SolveTests
    Inherits ModelTest

    ''' <summary>
    ''' Assigned once in the constructor; the tests name it, make it active and rule it out through
    ''' it.
    ''' </summary>
    Private ReadOnly plan As ViewPlan

    ''' <summary>Every model has an active plan, the primary solve view, as a solved copy has.</summary>
    Public Sub New()
        StartApp()
        ' The rename is done inside Edit, like other model changes after Add.
        plan = Add(New ViewPlan())
        Edit(Sub() plan.Name = "Level 1")
        doc.ActiveView = plan
        ' Saving the plan as the primary solve view gives the solve a view to keep.
        SettingTools.SaveElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema, plan.Id)
    End Sub

    Private Sub Solve(ParamArray codes As String())
        ' Both flags are off here; the tests that need the mirror step or solve routines call
        ' SolveProject with one of them True.
        SolveTools.SolveProject(doc, lspec, Picks(codes), False, False)
    End Sub

    Private Function Picks(ParamArray codes As String()) As List(Of OptSel)
        ' Codes missing from lotspec.xml are silently dropped, and the order follows the XML, not
        ' the arguments.
        Return LotSpecXml.GetOptSels(lspec, True).Where(Function(o) codes.Contains(o.Code)).ToList()
    End Function

    <Fact>
    Public Sub ObjectOptionsDeleteWhatTheSelectionRulesOut()
        Dim kept = Tagged("A1", New Wall())
        Dim gone = Tagged("A2", New Wall())
        Dim pinned = Tagged("A2", New Wall())
        ' The pinned A2 wall survives the solve although its rule fails.
        Edit(Sub() pinned.Pinned = True)
        ' The GAR level is ruled out, and the plan whose Associated Level is "Garage" goes with
        ' it, though it carries no rule itself.
        Dim lvl = Tagged("GAR", New Level())
        Edit(Sub() lvl.Name = "Garage")
        Dim lvlPlan = Add(New ViewPlan())
        lvlPlan.AddParameter("Associated Level", StorageType.String, "Garage", BuiltInParameter.VIEW_ASSOCIATED_LEVEL_NAME)

        Solve("A1")

        ' Worked: kept (A1) stays, gone (A2) is deleted, pinned stays, the level and its plan are
        ' deleted, and the primary plan stays.
        Assert.Equal({True, False, True, False, False, True}, {kept, gone, pinned, lvl, lvlPlan, plan}.Select(Function(e) e.IsValidObject))
        ' Deleting these elements records no failure messages.
        Assert.Empty(ExtApp.thisApp.sl.LotSpecFailureMessages)
    End Sub

    <Fact>
    Public Sub PropertyOptionsSetTheValueOfTheConditionThatHolds()
        ' A project whose only property options are on groups gets them solved too.
        Dim grp As New Group()
        ' The parameter returned by AddParameter is kept so its value can be read after solving.
        Dim comment = grp.AddParameter("Comments", StorageType.String, "", Comments)
        Add(grp)
        SaveProperty(grp, comment.Id, ("A1", "Left garage"))
        ' SolvePropertyOptions is called directly, inside Edit for its transaction, on a model
        ' whose only option sits on a group.
        Edit(Sub() SolveTools.SolvePropertyOptions(doc, Picks("A1")))
        Assert.Equal("Left garage", comment.AsString())

        Dim wall As New Wall()
        ' 3.0 is in feet. The length unit lets feet-and-inch text be parsed.
        Dim height = wall.AddParameter("Base Offset", StorageType.Double, 3.0, CType(-1001107, BuiltInParameter), unit:=UnitType.UT_Length)
        Add(wall)
        ' Worked: A2's "10'" does not hold; A1's "@2' 6"" does, and 3.0 + 2.5 gives the asserted
        ' 5.5, so the @ form adds to the current value.
        SaveProperty(wall, height.Id, ("A2", "10'"), ("A1", "@2' 6"""))
        Solve("A1")

        Assert.Equal(5.5, height.AsDouble())
        ' The property option entity is gone from the wall after the solve.
        Assert.False(wall.GetEntity(MySchemas.PropertyOptionSchema).IsValid())
    End Sub

    ''' <summary>
    ''' Builds a PropertyOpt for one element and saves it in a single step, bypassing the edit
    ''' window.
    ''' </summary>
    Private Sub SaveProperty(e As Element, paramId As ElementId, ParamArray conds As (Rule As String, Value As String)())
        Dim opt As New PropertyOpt(e)
        opt.Elems.Add(e)
        ' The constructor supplies a default condition, which is cleared so only the given
        ' conditions are saved.
        opt.Conditions.Clear()
        For Each c In conds
            ' ParameterId is set directly instead of through Pick, so the option can be built
            ' before Properties exists.
            opt.Conditions.Add(New PropertyOptCond(opt, c.Rule) With {.ParameterId = paramId, .OptValue = c.Value})
        Next
        ' PrepareForEdit still runs before the save, as the window's handler does.
        opt.PrepareForEdit(doc)
        ProjectTools.SavePropertyOptions(doc, opt)
    End Sub

    <Fact>
    Public Sub BatchPropertyOptionsSetTheFilteredWallsWithTheirExceptions()
        ' The same GUID ties the stored option to the include and exclude lists.
        Dim id = Guid.NewGuid()
        Dim mark = CType(-1001203, BuiltInParameter)
        ' Comments ext, int, ext, ext; Mark starts empty and is what the solve writes.
        Dim walls = {"ext", "int", "ext", "ext"}.Select(
            Function(c)
                Dim w As New Wall()
                w.AddParameter("Comments", StorageType.String, c, Comments)
                w.AddParameter("Mark", StorageType.String, "", mark)
                Return Add(w)
            End Function).ToList()
        ' An included wall without the parameter is passed over.
        Dim unmarked = Add(New Wall())
        ' Builds a condition entity straight from the schema fields, without going through the
        ' window models.
        Dim cond = Function(rule As String, value As String)
                       Dim e As New Entity(MySchemas.PropertyOptionConditionSchema)
                       e.Set("Rule", rule) : e.Set("ParameterId", New ElementId(mark)) : e.Set("AsString", value)
                       Return e
                   End Function
        Dim filterCond As New Entity(MySchemas.BatchPropertyOptionFilterConditionSchema)
        ' The filter passes walls whose Comments equal "ext".
        filterCond.Set("ParameterId", New ElementId(Comments)) : filterCond.Set("IsEqual", True) : filterCond.Set("AsString", "ext")
        Dim filter As New Entity(MySchemas.BatchPropertyOptionFilterSchema)
        filter.Set("Conditions", Entities(filterCond))
        Dim propOpt As New Entity(MySchemas.PropertyOptionSchema)
        ' With A1 picked, A2 fails and A1 holds, so Y is the value written.
        propOpt.Set("Conditions", Entities(cond("A2", "X"), cond("A1", "Y")))
        Dim opt As New Entity(MySchemas.BatchPropertyOptionSchema)
        opt.Set("GUID", id) : opt.Set("Name", "Marks") : opt.Set("Category", New ElementId(BuiltInCategory.OST_Walls))
        opt.Set("PropertyOption", propOpt) : opt.Set("Filters", Entities(filter))
        Dim opts As New Entity(MySchemas.BatchPropertyOptionsSchema)
        opts.Set("Options", Entities(opt))
        ' Builds an include or exclude entity holding only this option's GUID.
        Dim guids = Function(schema As Schema)
                        Dim e As New Entity(schema)
                        e.Set(Of IList(Of Guid))("GUIDS", {id}.ToList())
                        Return e
                    End Function
        Edit(Sub()
                 ' The whole option set is stored on ProjectInformation, where the solve reads
                 ' batch options.
                 doc.ProjectInformation.SetEntity(opts)
                 ' walls(1) is "int" and fails the filter but is included; walls(2) passes but is
                 ' excluded.
                 walls(1).SetEntity(guids(MySchemas.IncludeBatchOptionsSchema))
                 unmarked.SetEntity(guids(MySchemas.IncludeBatchOptionsSchema))
                 walls(2).SetEntity(guids(MySchemas.ExcludeBatchOptionsSchema))
             End Sub)

        Solve("A1")

        ' Worked: wall 0 passes the filter (Y), wall 1 is included (Y), wall 2 is excluded
        ' (empty), and wall 3 passes (Y).
        Assert.Equal({"Y", "Y", "", "Y"}, walls.Select(Function(w) w.get_Parameter(mark).AsString()))
        ' The included wall without Mark is skipped without any failure message.
        Assert.Empty(ExtApp.thisApp.sl.LotSpecFailureMessages)
    End Sub

    ''' <summary>
    ''' Entity.Set on array fields takes an IList(Of Entity); this turns the ParamArray into one.
    ''' </summary>
    Private Shared Function Entities(ParamArray es As Entity()) As IList(Of Entity)
        Return es.ToList()
    End Function

    <Fact>
    Public Sub TextOptionsWritePrefixTextAndSuffix()
        ' The padded text checks trimming: "2-Car " + "Garage" + " (A1)" gives the expected
        ' result.
        Dim note = Add(New TextNote With {.Text = " Garage "})
        Dim kept = Add(New TextNote With {.Text = "Porch"})
        Dim opt As New TextOpt(note)
        opt.Elems.Add(note)
        ' kept is also in this option, but the later save of replace on kept wins, which is why
        ' kept reads "Deck!".
        opt.Elems.Add(kept)
        opt.Conditions.Clear()
        opt.Conditions.Add(New TextOptCond(opt, "A2") With {.Prefix = "3-Car "})
        ' LOT holds with only A1 picked, so this condition applies and A2's does not.
        opt.Conditions.Add(New TextOptCond(opt, "LOT") With {.Prefix = "2-Car ", .Suffix = " (A1)"})
        ProjectTools.SaveTextOptions(doc, opt)
        Dim replace As New TextOpt(kept)
        replace.Elems.Add(kept)
        ' Conditions(0) is replaced in place rather than cleared and re-added.
        replace.Conditions(0) = New TextOptCond(replace, "A1") With {.ReplaceText = True, .Text = "Deck", .Suffix = "!"}
        ProjectTools.SaveTextOptions(doc, replace)

        Solve("A1")

        Assert.Equal({"2-Car Garage (A1)", "Deck!"}, {note.Text, kept.Text})
    End Sub

    <Fact>
    Public Sub TransformOptionsMoveRotateAndMirrorByTheConditionThatHolds()
        ' Each call adds a new instance at (1,0,0).
        Dim pt = Function() Add(New FamilyInstance With {.Location = New LocationPoint(New XYZ(1, 0, 0))})
        Dim moved = pt(), turned = pt(), mirrored = pt()
        ' alongX is y=0, alongY is x=0, and atX5 is the vertical line x=5.
        Dim alongX = AddPlane(0, 0, 1, 0), alongY = AddPlane(0, 0, 0, 1), atX5 = AddPlane(5, 0, 5, 1)
        ' Worked: A1 holds, so the move is Y = 12 inches = 1 foot, and (1,0,0) becomes (1,1,0).
        SaveTransform(moved, New TransformOptCond(Nothing, "A2") With {.Translate = True, .X = 24},
                             New TransformOptCond(Nothing, "A1") With {.Translate = True, .Y = 12})
        ' Worked: 90° about the crossing of alongX and alongY at the origin takes (1,0) to (0,1).
        SaveTransform(turned, New TransformOptCond(Nothing, "A1") With {.Rotate = True, .RotateAngle = 90, .RotatePlane1 = alongX, .RotatePlane2 = alongY})
        ' Worked: with Copy the original stays at (1,0,0), and the mirror about x=5 places the
        ' copy at 5 + (5 − 1) = 9.
        SaveTransform(mirrored, New TransformOptCond(Nothing, "A1") With {.Mirror = True, .MirrorPlane = atX5, .Copy = True})
        ' The ids are taken before solving so the one new instance, the mirrored copy, can be
        ' found.
        Dim before = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).ToElementIds()

        Solve("A1")

        Dim at = Function(e As Element) CType(e.Location, LocationPoint).Point
        Assert.True(at(moved).IsAlmostEqualTo(New XYZ(1, 1, 0)))
        Assert.True(at(turned).IsAlmostEqualTo(New XYZ(0, 1, 0)))
        Assert.True(at(mirrored).IsAlmostEqualTo(New XYZ(1, 0, 0)))
        ' Single asserts that exactly one instance was added.
        Dim copy = New FilteredElementCollector(doc).OfClass(GetType(FamilyInstance)).Single(Function(e) Not before.Contains(e.Id))
        Assert.True(at(copy).IsAlmostEqualTo(New XYZ(9, 0, 0)))
    End Sub

    Private Sub SaveTransform(e As Element, ParamArray conds As TransformOptCond())
        ' The default condition is cleared, and the conditions are added as given with a Nothing
        ' parent.
        Dim opt As New TransformOpt()
        opt.Elems.Add(e)
        opt.Conditions.Clear()
        For Each c In conds
            opt.Conditions.Add(c)
        Next
        ProjectTools.SaveTransformOptions(doc, opt)
    End Sub

    <Fact>
    Public Sub ScopeBoxesEmptyWhenFalseAndMoveFromTheirFromToTheirToPlanesWhenTrue()
        ' falseBox (A2) does not hold and is emptied; trueBox (A1) holds and moves by (40,5) −
        ' (20,0) = (20,5).
        Dim falseBox = ScopeBox(0, 0, 10, 10, "A2", (0, 0), (5, 5))
        Dim trueBox = ScopeBox(20, 0, 30, 10, "A1", (20, 0), (40, 5))
        ' Inside falseBox, so it is deleted.
        Dim emptied = AddBox(BuiltInCategory.OST_Walls, 2, 2, 4, 4)
        ' In neither box, so it survives.
        Dim outside = AddBox(BuiltInCategory.OST_Walls, 12, 2, 14, 4)
        ' Inside trueBox; its min (22,2) plus (20,5) gives the asserted (42,7).
        Dim moving = AddBox(BuiltInCategory.OST_Walls, 22, 2, 24, 4)
        ' The planes are collected before solving because the solve deletes them; 2 boxes × 2
        ' points × 2 planes gives 8.
        Dim planes = {falseBox, trueBox}.SelectMany(Function(b) SolveTools.GetScopeBoxPlanes(doc, b.Id)).ToList()

        Solve("A1")

        ' Both scope boxes are deleted along with the emptied element.
        Assert.Equal({False, False, False, True}, {falseBox, trueBox, emptied, outside}.Select(Function(e) e.IsValidObject))
        Assert.Equal(8, planes.Count)
        Assert.All(planes, Sub(p) Assert.False(p.IsValidObject))
        Assert.True(moving.Box.Min.IsAlmostEqualTo(New XYZ(42, 7, 0)))
    End Sub

    ''' <summary>A scope box with one condition; from and to are where its two plane pairs cross.</summary>
    Private Function ScopeBox(x0 As Double, y0 As Double, x1 As Double, y1 As Double, rule As String,
                              from As (X As Double, Y As Double), [to] As (X As Double, Y As Double)) As Element
        Dim box = AddBox(BuiltInCategory.OST_VolumeOfInterest, x0, y0, x1, y1)
        box.AddParameter("Name", StorageType.String, "Scope Box", ScopeBoxName)
        Dim opt As New ScopeBoxOpt With {.ScopeBox = box}
        Dim cond = opt.Conditions(0)
        cond.Rule = rule
        ' Two planes cross at the point, one along X and one along Y. Each names the box through
        ' PlaneScopeBox, so the box's planes can be found again.
        Dim crossing = Function(pt As (X As Double, Y As Double))
                           Return {XYZ.BasisX, XYZ.BasisY}.Select(
                               Function(d)
                                   Dim rp = AddPlane(pt.X, pt.Y, pt.X + d.X, pt.Y + d.Y)
                                   rp.AddParameter("Scope Box", StorageType.ElementId, box.Id, PlaneScopeBox)
                                   Return rp
                               End Function).ToList()
                       End Function
        Dim f = crossing(from), t = crossing([to])
        cond.FromPlane1 = f(0) : cond.FromPlane2 = f(1) : cond.ToPlane1 = t(0) : cond.ToPlane2 = t(1)
        ' Any error text comes back through err; an empty string means the save succeeded.
        Dim err As String = ""
        ProjectTools.SaveScopeBoxOption(doc, opt, err)
        Assert.Equal("", err)
        Return box
    End Function

    <Fact>
    Public Sub WorksetsAndGlobalParametersFollowTheirRules()
        ' The central path is set before the worksets are created.
        doc.CentralPath = Path.Combine(dir, "Central.rvt")
        Dim garage As Workset = Nothing, lot As Workset = Nothing
        Edit(Sub()
                 ' The workset names are free text; the rules G3 and LOT are given separately to
                 ' SaveWorksetOptions.
                 garage = Workset.Create(doc, "Garage G3")
                 lot = Workset.Create(doc, "Lot")
             End Sub)
        Dim err As String = ""
        ' err is not checked here.
        ProjectTools.SaveWorksetOptions(doc, {New WorksetModel(doc, garage) With {.Rule = "G3"}, New WorksetModel(doc, lot) With {.Rule = "LOT"}}.ToList, err)
        ' onGarage sits on the G3 workset, which is not picked, and is deleted; onLot's LOT holds
        ' with A1, so it stays.
        Dim onGarage = Add(New Wall With {.WorksetId = garage.Id})
        Dim onLot = Add(New Wall With {.WorksetId = lot.Id})
        Dim gp = Add(New GlobalParameter())
        ' The value is set inside Edit, like other model changes.
        Edit(Sub() gp.SetValue(New DoubleParameterValue(1)))
        Dim opt As New GlobalParameterOpt(gp)
        ' Worked: A2 fails and A1 holds, giving 3.5. LOT also holds but comes later, so the first
        ' condition that holds wins.
        opt.Conditions.Add(New GlobalParameterOptCond(opt, "A2") With {.OptValue = "2"})
        opt.Conditions.Add(New GlobalParameterOptCond(opt, "A1") With {.OptValue = "3.5"})
        opt.Conditions.Add(New GlobalParameterOptCond(opt, "LOT") With {.OptValue = "4"})
        ProjectTools.SaveGlobalParameterOption(doc, opt)

        Solve("A1")

        Assert.Equal({False, True}, {onGarage.IsValidObject, onLot.IsValidObject})
        Assert.Equal(3.5, CType(gp.GetValue(), DoubleParameterValue).Value)
    End Sub

    <Fact>
    Public Sub AutoDimensionMarkersOfASolveViewBecomeDimensionStrings()
        ' Both plans get the same standard-id parameter, so both are handled alike apart from
        ' their markers.
        plan.AddParameter(MySchemas.DocumentModelDimensionsProjectStandardIdParameter, StorageType.String, "1")
        Dim family = Add(New Family With {.Name = "AutoDim(LotSpec)"})
        ' isWall 1 makes a wall marker (Wall=1, Opening=0); isWall 0 makes an opening marker.
        Dim marker = Function(isWall As Integer)
                         Dim t = New AnnotationSymbolType With {.Family = family}
                         t.AddParameter("Opening", StorageType.Integer, 1 - isWall)
                         t.AddParameter("Wall", StorageType.Integer, isWall)
                         Return Add(t)
                     End Function
        Dim wallType = marker(1), openingType = marker(0)
        Dim dimType = Add(New DimensionType())
        Edit(Sub()
                 ' The SolveViewSchema entity marks plan as a solve view, and the default linear
                 ' dimension type supplies the type for new strings.
                 plan.SetEntity(New Entity(MySchemas.SolveViewSchema))
                 doc.SetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType, dimType.Id)
             End Sub)
        ' A second plan whose wall markers share one X gets no strings, and stops no other plan's.
        Dim plan2 = Add(New ViewPlan())
        plan2.AddParameter(MySchemas.DocumentModelDimensionsProjectStandardIdParameter, StorageType.String, "1")
        Edit(Sub() plan2.SetEntity(New Entity(MySchemas.SolveViewSchema)))
        ' Plan: walls at x 0, 10 and 20 with an opening at 4. plan2: walls at (0,0) and (0,1),
        ' which share one X, with an opening at 4.
        For Each m In {(plan, 0, 0, wallType), (plan, 4, 0, openingType), (plan, 10, 0, wallType), (plan, 20, 0, wallType),
                       (plan2, 0, 0, wallType), (plan2, 0, 1, wallType), (plan2, 4, 0, openingType)}
            Dim s As New AnnotationSymbol With {.Location = New LocationPoint(New XYZ(m.Item2, m.Item3, 0)), .OwnerViewId = m.Item1.Id}
            s.ChangeTypeId(m.Item4.Id)
            For Each side In {"Front", "Back", "Left", "Right"}
                ' Only Front is on for every marker.
                s.AddParameter(side, StorageType.Integer, If(side = "Front", 1, 0))
            Next
            Add(s)
        Next

        Solve("A1")

        ' Every marker is deleted, including plan2's, though plan2 gets no strings.
        Assert.Empty(New FilteredElementCollector(doc).OfClass(GetType(AnnotationSymbol)))
        Dim dims = New FilteredElementCollector(doc).OfClass(GetType(Dimension)).Cast(Of Dimension).ToList()
        ' Three dimensions in all, with 3, 2 and 3 references; per the comment above, none come
        ' from plan2.
        Assert.Equal({3, 2, 3}, dims.Select(Function(d) d.References.Size))
        Assert.Empty(ExtApp.thisApp.sl.LotSpecFailureMessages)
    End Sub

    <Fact>
    Public Sub SolveClearsLabelsAndMasterSetViewsMakesOptionSheetsAndMirrors()
        ' The expected positions swap the two boxes: 0..2 ends at min 8 and 8..10 ends at min 0.
        Dim left = AddBox(BuiltInCategory.OST_Walls, 0, 0, 2, 1)
        Dim right = AddBox(BuiltInCategory.OST_Walls, 8, 0, 10, 1)
        ' "NOT MIRROR" fails once mirroring is on, so the wall is deleted.
        Dim unmirrored = Tagged("NOT MIRROR", New Wall())
        ' Marked with ObjectOptionLabelSchema, so the solve deletes it, as it does the master-set
        ' view.
        Dim label = Add(New TextNote With {.OwnerViewId = plan.Id})
        Dim masterSetView = Add(New ViewPlan())
        Edit(Sub()
                 label.SetEntity(New Entity(MySchemas.ObjectOptionLabelSchema))
                 masterSetView.SetEntity(New Entity(MySchemas.MasterSetViewSchema))
             End Sub)

        ' The first flag is True, unlike the Solve helper.
        SolveTools.SolveProject(doc, lspec, Picks("A1", "G2"), True, False)

        Assert.False(label.IsValidObject OrElse masterSetView.IsValidObject)
        Assert.True(left.Box.Min.IsAlmostEqualTo(New XYZ(8, 0, 0)))
        Assert.True(right.Box.Min.IsAlmostEqualTo(New XYZ(0, 0, 0)))
        Assert.False(unmirrored.IsValidObject)
        Dim sheets = New FilteredElementCollector(doc).OfClass(GetType(ViewSheet)).Cast(Of ViewSheet)
        ' There is one sheet per option in lotspec.xml, numbered by code, including the options
        ' that were not picked.
        Assert.Equal({"A1 Lot A1", "A2 Lot A2", "G2 Garage 2", "G3 Garage 3"}, sheets.Select(Function(v) v.SheetNumber & " " & v.Name))
    End Sub

    <Fact>
    Public Sub WithNoViewLeftTheSolveStopsBeforeDeletingAnything()
        Dim ruledOut = Tagged("A2", New Wall())
        ' Tagging the only plan A2 leaves no view once A1 is picked.
        Tagged("A2", plan)
        ' Revit shows "Cannot solve"; here that WPF message box cannot load, which ends the solve at the same place.
        Dim ex = Assert.Throws(Of FileNotFoundException)(Sub() Solve("A1"))
        Assert.Contains("PresentationFramework", ex.Message)
        ' Nothing was deleted, no solved options were stored, and no sheets were made.
        Assert.True(ruledOut.IsValidObject)
        Assert.Null(SettingTools.GetSolvedProjectOptions(doc))
        Assert.Empty(New FilteredElementCollector(doc).OfClass(GetType(ViewSheet)))
    End Sub

    <Fact>
    Public Sub RoutinesRunInTheirPhasesAndFailingStepsAreLoggedWhileTheSolveGoesOn()
        Directory.CreateDirectory(Path.Combine(dir, "scripts"))
        ' The script only needs to exist; its content is "{}".
        File.WriteAllText(Path.Combine(dir, "scripts", "walls.dyn"), "{}")
        Dim x = XDocument.Load(lspec)
        ' PreSolve runs by SortOrder: script 1, then macro 2, then the missing script 3. The two
        ' PreMirror macros are gated by LOT and A2, and PostMirror names a module that does not
        ' exist.
        x.Root.Add(<SolveRoutines>
                       <SolveRoutine Phase="PreSolve" SortOrder="2" Type="DocumentMacro" Path="LotSpec/Pre"/>
                       <SolveRoutine Phase="PreSolve" SortOrder="1" Type="DynamoScript" Path="scripts/walls.dyn" IsRelativePath="true"/>
                       <SolveRoutine Phase="PreSolve" SortOrder="3" Type="DynamoScript" Path="missing.dyn" IsRelativePath="true"/>
                       <SolveRoutine Phase="PostSolve_PreMirror" Type="ApplicationMacro" Path="LotSpec/Post" Rule="LOT"/>
                       <SolveRoutine Phase="PostSolve_PreMirror" Type="DocumentMacro" Path="LotSpec/Never" Rule="A2"/>
                       <SolveRoutine Phase="PostSolve_PostMirror" Type="DocumentMacro" Path="NoModule"/>
                   </SolveRoutines>)
        ' Saved back so that SolveProject reads the routines from the file.
        x.Save(lspec)
        Dim ruledOut = Tagged("A2", New Wall())
        Dim ran As New List(Of String)
        ' The marker records whether the A2 wall still existed when the macro ran: "+" before the
        ' deletion, "-" after.
        Dim record = Function(name As String) New Action(Sub() ran.Add(name & If(ruledOut.IsValidObject, "+", "-")))
        ' Post is an application macro and the others are document macros, so both managers are
        ' covered.
        MacroManager.GetMacroManager(doc.Application).AddModule("LotSpec").AddMacro("Post", record("Post"))
        Dim docMacros = MacroManager.GetMacroManager(doc).AddModule("LotSpec")
        docMacros.AddMacro("Pre", record("Pre"))
        docMacros.AddMacro("Never", record("Never"))
        ' A sheet numbered like an option stops only that option's sheet.
        Edit(Sub() ViewSheet.Create(doc, ElementId.InvalidElementId).SheetNumber = "G2")

        ' The second flag is True, so the routines run.
        SolveTools.SolveProject(doc, lspec, Picks("A1"), False, True)

        ' Worked: Pre ran before deletion (+), and Post ran after it (-) because LOT holds. Never
        ' is gated by A2 and does not run, and NoModule fails.
        Assert.Equal({"Pre+", "Post-"}, ran)
        ' Only the existing script ran; missing.dyn failed before running.
        Assert.Equal({Path.Combine(dir, "scripts", "walls.dyn")}, DynamoRevit.RevitDynamoModel.Runs)
        Dim sheets = New FilteredElementCollector(doc).OfClass(GetType(ViewSheet)).Cast(Of ViewSheet).Select(Function(v) v.SheetNumber)
        ' The pre-existing G2 sheet comes first, and the solve adds A1, A2 and G3 but not G2.
        Assert.Equal({"G2", "A1", "A2", "G3"}, sheets)
        ' Each message is cut at " : ", so only its first part is compared.
        Assert.Equal({"Error executing post-solve Dynamo Solve Routine '" & Path.Combine(dir, "missing.dyn") & "'",
                      "Unable to create Option Selection Sheet: G2",
                      "Error executing post-solve Macro Solve Routine 'NoModule'"},
                     ExtApp.thisApp.sl.LotSpecFailureMessages.Select(Function(m) m.Message.Split(" : ")(0)))
        ' The logged routine and sheet errors leave the solve marked as failed.
        Assert.True(ExtApp.thisApp.sl.Failed)
        ' A failing Dynamo routine marks the solve failed too.
        ExtApp.thisApp.sl.Failed = False
        ' Runs only the PreSolve phase again, where missing.dyn fails.
        SolveTools.ExecuteSolveRoutines(doc, New FileInfo(lspec), Picks("A1"), SettingTools.GetSolveRoutines(lspec), RevitSolveRoutine.SolveRoutinePhase.PreSolve)
        Assert.True(ExtApp.thisApp.sl.Failed)
    End Sub

    <Fact>
    Public Sub SolveMultipleProjectsSolvesEachFileIntoItsOwnCopyAndGoesOnPastAFailure()
        ' a1 and a2 are saved into LotA; onlyB is added later, so only LotB holds it.
        Dim a1 = Tagged("A1", New Wall()), a2 = Tagged("A2", New Wall())
        doc.SaveAs(Path.Combine(dir, "LotA.rvt"), New SaveAsOptions())
        Dim onlyB = Tagged("NOT A1", New Wall())
        doc.SaveAs(Path.Combine(dir, "LotB.rvt"), New SaveAsOptions())
        Dim progress As New List(Of String)
        ' "Gone" has no file, so its record fails and the run continues to LotB.
        Dim records = RunHandler(New SolveHandler With {.request = SolveRequest.SolveMultipleProjects, .OptSels = Picks("A2"),
            .Progress = AddressOf progress.Add,
            .ProjectFiles = {"LotA", "Gone", "LotB"}.Select(Function(n) New ProjectFile("", n, "", "", n)).ToList()})

        Assert.Equal({"Solved", "Errors", "Solved"}, records.Select(Function(r) r.Status))
        ' Solved copies go to a SOLVED folder as name-SOLVED.rvt; the progress line is indented
        ' four spaces.
        Assert.Contains(progress, Function(l) l.StartsWith("    Error solving '" & Path.Combine(dir, "SOLVED", "Gone-SOLVED.rvt")))
        Dim kept = Function(name As String) New Element() {a1, a2, onlyB}.Select(Function(e) Solved(Path.Combine(dir, "SOLVED", name & "-SOLVED.rvt"), e))
        ' LotA with A2: a1 is deleted, a2 is kept, and onlyB was never in the file.
        Assert.Equal({False, True, False}, kept("LotA"))
        ' LotB: a1 is deleted, a2 is kept, and onlyB's "NOT A1" holds.
        Assert.Equal({False, True, True}, kept("LotB"))
    End Sub

    <Fact>
    Public Sub SolveOptionSetsSolvesAndExportsOneCopyPerOptionSet()
        Dim a2 = Tagged("A2", New Wall()), notA2 = Tagged("NOT A2", New Wall())
        Dim export = Add(New ViewPlan())
        ' The sheet number and view name form the export file name "A101-Plan-<set>.dwg".
        export.AddParameter("Sheet Number", StorageType.String, "A101", BuiltInParameter.VIEWER_SHEET_NUMBER)
        Edit(Sub()
                 export.Name = "Plan"
                 Dim ent As New Entity(MySchemas.ExportViewOptionSetsSchema)
                 ent.Set(Of IList(Of String))("OptionSets", {"S1", "S2"}.ToList())
                 export.SetEntity(ent)
             End Sub)
        ' Saved so the handler can open the project from disk.
        doc.Save()
        Dim records = RunHandler(New SolveHandler With {.request = SolveRequest.SolveOptionSets, .OptSets = LotSpecXml.GetOptSets(lspec),
            .ProjectFiles = {New ProjectFile("Master.rvt", "Master", "", "", "1")}.ToList()})

        Assert.Equal({"Solved", "Solved"}, records.Select(Function(r) r.Status))
        ' S1 keeps only notA2 and S2 keeps only a2, so A2 is picked in S2 and not in S1.
        For Each s In {(Code:="S1", Kept:={False, True}), (Code:="S2", Kept:={True, False})}
            Dim setDir = Path.Combine(dir, LotSpecDefaults.OptionSetsCategory, s.Code)
            Assert.Equal(s.Kept, {a2, notA2}.Select(Function(e) Solved(Path.Combine(setDir, "Master-" & s.Code & ".rvt"), e)))
            Assert.True(File.Exists(Path.Combine(setDir, "A101-Plan-" & s.Code & ".dwg")))
        Next
    End Sub

    <Fact>
    Public Sub SolveHandlerDeletesWarningsWithoutResolutionsOnlyWithTheProjectSetting()
        AttachCheckWarnings()
        Dim x = XDocument.Load(lspec)
        ' A single post-solve routine whose macro posts a warning.
        x.Root.Add(<SolveRoutines><SolveRoutine Phase="PostSolve_PreMirror" Type="DocumentMacro" Path="LotSpec/Warn"/></SolveRoutines>)
        x.Save(lspec)
        Dim warn = New Autodesk.Revit.DB.FailureMessage(New FailureDefinitionId(Guid.Empty), FailureSeverity.Warning, "Walls overlap.")
        ' The warning is posted inside Edit, as a transaction requires.
        MacroManager.GetMacroManager(doc).AddModule("LotSpec").AddMacro("Warn", Sub() Edit(Sub() doc.PostFailure(warn)))
        doc.Save()
        ' The setting is written to lotspec.xml before each run: True first, then False.
        For Each ignore In {True, False}
            LotSpecXml.SaveProjectSettings(lspec, New ProjectSettings With {.IgnoreWarningsWithoutResolutions = ignore})
            RunHandler(New SolveHandler With {.request = SolveRequest.SolveProject, .SolveFilePath = doc.PathName, .OptSels = Picks("A1"), .ExecRoutines = True})
            ' The app-level flag is back to False after each run, whatever the setting was.
            Assert.False(ExtApp.thisApp.IgnoreWarningsWithoutResolutions)
        Next
        ' Deleted in the first run, kept in the second.
        Assert.Equal({warn}, doc.GetWarnings())
    End Sub

    <Fact>
    Public Sub ASolveRunWithAnUnreadableLotSpecXmlEndsWithAnErrorRecord()
        ' The file is overwritten with content that is not XML.
        File.WriteAllText(lspec, "not xml")
        Dim records = RunHandler(New SolveHandler With {.request = SolveRequest.SolveOptionSets,
            .ProjectFiles = {New ProjectFile("Master.rvt", "Master", "", "", "1")}.ToList()})

        ' The single record carries the error instead of the run throwing.
        Assert.Equal("Errors", records.Single().Status)
        Assert.StartsWith("Error solving: ", records.Single().Log.LotSpecFailureMessages.Single().Message)
        Assert.Null(ExtApp.thisApp.sl)
    End Sub

    ''' <summary>Runs h on this project's lotspec.xml as Revit's idle event does; gives the records it finishes with.</summary>
    Private Function RunHandler(h As SolveHandler) As List(Of SolveRecord)
        Dim records As List(Of SolveRecord) = Nothing
        ' The handler reads this project's lotspec.xml.
        h.lspecFile = lspec
        ' Finished hands over the records; if it is never called, the function returns Nothing.
        h.Finished = Sub(r) records = r
        ' Execute runs to completion before returning, so records is set by the time it is read.
        h.Execute(New UIApplication(doc))
        Return records
    End Function

    ''' <summary>Whether the solved copy at file still holds e.</summary>
    Private Function Solved(file As String, e As Element) As Boolean
        ' UniqueId survives into the solved copy, so a lookup that finds nothing means the solve
        ' deleted the element.
        Return doc.Application.OpenDocumentFile(file).GetElement(e.UniqueId) IsNot Nothing
    End Function
End Class
