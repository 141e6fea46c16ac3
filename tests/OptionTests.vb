Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common
Imports LotSpec.Revit
Imports LotSpec.Revit.Models

''' <summary>
''' Options saved as the option windows' handlers save them (ProjectTools) and read back as the
''' windows, the browser and the solver read them (SolveTools), on models in memory.
''' </summary>
Public Class OptionTests
    Inherits ModelTest

    ''' <summary>
    ''' The Pick helper finds a property by comparing its id's IntegerValue with one of these
    ''' constants, so the parameter added to an element and the later Pick must use the same
    ''' constant or First finds nothing and throws.
    ''' </summary>
    Private Const RoomBounding As BuiltInParameter = CType(-1001109, BuiltInParameter)
    Private Const FrameMaterial As BuiltInParameter = CType(-1001306, BuiltInParameter)

    ''' <summary>
    ''' Gives the element a writable "Comments" string parameter with the given value, then hands it
    ''' to Add and returns Add's result. Property options and batch filters in these tests pick that
    ''' parameter by the Comments id.
    ''' </summary>
    Private Function Commented(e As Element, value As String) As Element
        e.AddParameter("Comments", StorageType.String, value, Comments)
        Return Add(e)
    End Function

    ''' <summary>
    ''' Each door gets its own location point along X, so doors made by separate calls stand at
    ''' different places. The doors category is set after construction because the tests group and
    ''' filter by category.
    ''' </summary>
    Private Function AddDoor(x As Double) As Element
        Dim d As New FamilyInstance With {.Location = New LocationPoint(New XYZ(x, 0, 0))}
        d.SetCategory(BuiltInCategory.OST_Doors)
        Return Add(d)
    End Function

    ''' <summary>Chooses the parameter for c as the edit windows do; the caller sets the value.</summary>
    Private Shared Sub Pick(c As ParameterValueCond, props As List(Of PropertyModel), bip As BuiltInParameter)
        ' Properties is filled only by PrepareForEdit, so every caller prepares the option first.
        ' If no property carries the id, First throws InvalidOperationException rather than
        ' returning Nothing.
        c.SelProperty = props.First(Function(p) p.Parameter.Id.IntegerValue = bip)
        ' ParameterId is kept in step with SelProperty because the read-back assertions compare
        ' the stored ParameterId, not the selected property.
        c.ParameterId = c.SelProperty.Parameter.Id
    End Sub

    <Fact>
    Public Sub ObjectOptionIsSavedOnEachElementAndRemovedByAnEmptyRule()
        ' Neither wall has an object option yet, so GetDistinctObjectOptions must put both into a
        ' single group.
        Dim walls As New List(Of Element) From {Add(New Wall()), Add(New Wall())}
        ' The command groups the selection; two walls without options share one.
        Dim opt = ProjectTools.GetDistinctObjectOptions(walls).Single()
        ' The padding is deliberate: every read-back expects "A1 AND NOT G2", so the save trims
        ' the rule.
        opt.Rule = " A1 AND NOT G2 "
        ' One save call covers every element in the group, and the read-back returns one option
        ' per wall.
        ProjectTools.SaveObjectOptions(doc, opt)
        Assert.Equal({"A1 AND NOT G2", "A1 AND NOT G2"}, SolveTools.GetObjectOptions(doc).Select(Function(o) o.Rule))
        ' The options come back in the walls' order, each tied to its element.
        Assert.Equal(walls, SolveTools.GetObjectOptions(doc).Select(Function(o) o.Elem))
        ' Reading a single element gives the same trimmed rule as the bulk read.
        Assert.Equal("A1 AND NOT G2", SolveTools.GetObjectOption(walls(1)).Rule)

        ' Saving an empty rule is how an option is removed.
        opt.Rule = ""
        ProjectTools.SaveObjectOptions(doc, opt)
        Assert.Empty(SolveTools.GetObjectOptions(doc))
        ' The stored entity itself is gone from the wall, not merely skipped by the reader.
        Assert.False(walls(0).GetEntity(MySchemas.ObjectOptionSchema).IsValid)
    End Sub

    <Fact>
    Public Sub DistinctOptionsGroupElementsThatStoreTheSameOption()
        ' Four walls with an empty Comments value; the range index is unused and only sets the
        ' count.
        Dim walls = Enumerable.Range(0, 4).Select(Function(i) Commented(New Wall(), "")).ToList
        ' walls(0) and walls(2) share rule A1, walls(1) gets A2, and walls(3) is left without any
        ' option.
        For Each o In {New ObjectOpt With {.Rule = "A1", .Elems = New ObservableCollection(Of Element)({walls(0), walls(2)})},
                       New ObjectOpt With {.Rule = "A2", .Elems = New ObservableCollection(Of Element)({walls(1)})}}
            ProjectTools.SaveObjectOptions(doc, o)
        Next
        ' The expected groups are A1, then A2, then an empty-rule group holding the element that
        ' was never given an option.
        Dim groups = ProjectTools.GetDistinctObjectOptions(walls)
        Assert.Equal({"A1", "A2", ""}, groups.Select(Function(g) g.Rule))
        Assert.Equal({walls(0), walls(2)}, groups(0).Elems)
        ' walls(3) alone forms the empty-rule group; walls(1) sits in the A2 group.
        Assert.Equal({walls(3)}, groups(2).Elems)

        ' Property options are shared within one category only: the same condition on a wall
        ' and on a door gives two groups.
        Dim door = Commented(New FamilyInstance(), "")
        ' A FamilyInstance has no category until SetCategory is called, and category is what
        ' splits the property groups below.
        door.SetCategory(BuiltInCategory.OST_Doors)
        For Each e In {walls(0), walls(2), door}
            ' Each element is saved through its own PropertyOpt, so any sharing comes from
            ' grouping identical stored conditions, not from one shared object.
            Dim po As New PropertyOpt(e) With {.Elems = New ObservableCollection(Of Element)({e})}
            ' PrepareForEdit must run before Pick because it fills Properties.
            po.PrepareForEdit(doc)
            po.Conditions(0).Rule = "A1"
            Pick(po.Conditions(0), po.Properties, Comments)
            po.Conditions(0).OptValue = "Big lot"
            ProjectTools.SavePropertyOptions(doc, po)
        Next
        ' Worked example: walls(0) and walls(2) hold the same condition in one category and form a
        ' group of 2. The door holds it in another category and stands alone (1), and walls(1) has
        ' no property option (1). Hence the counts 2, 1, 1.
        Dim propGroups = ProjectTools.GetDistinctPropertyOptions(doc, {walls(0), door, walls(2), walls(1)}.ToList)
        Assert.Equal({2, 1, 1}, propGroups.Select(Function(g) g.Elems.Count))
    End Sub

    <Fact>
    Public Sub PropertyTextAndTransformOptionsAreReadBackWithTheirConditions()
        ' The quote inside the type name checks that InitialOptValue keeps it unchanged as "Basic
        ' Wall: Generic 8"", that is, family name, a colon and a space, then type name.
        Dim wallType = Add(New ElementType With {.FamilyName = "Basic Wall", .Name = "Generic 8"""})
        Dim wall = New Wall()
        ' The four parameters cover four kinds of value: string, yes/no integer, enumerated
        ' integer and a read-only element id. Read-only "Type" can still be a condition target.
        wall.AddParameter("Comments", StorageType.String, "", Comments)
        wall.AddParameter("Room Bounding", StorageType.Integer, 0, RoomBounding, ParameterType.YesNo)
        wall.AddParameter("Location Line", StorageType.Integer, 0, BuiltInParameter.WALL_KEY_REF_PARAM)
        wall.AddParameter("Type", StorageType.ElementId, ElementId.InvalidElementId, BuiltInParameter.ELEM_FAMILY_AND_TYPE_PARAM, isReadOnly:=True)
        Add(wall)

        ' One condition per kind of value, as the property window fills them.
        Dim po = ProjectTools.GetDistinctPropertyOptions(doc, New List(Of Element) From {wall}).Single()
        ' PrepareForEdit fills Properties and the one default condition; three more are added so
        ' there is one condition per parameter.
        po.PrepareForEdit(doc)
        For i = 1 To 3
            ' New conditions start with an empty rule, and each rule is set below.
            po.Conditions.Add(New PropertyOptCond(po, ""))
        Next
        Dim c = po.Conditions
        c(0).Rule = "A1" : Pick(c(0), po.Properties, Comments) : c(0).OptValue = "Big lot"
        ' The yes/no value is read back as the text "1", not as a Boolean.
        c(1).Rule = "A2" : Pick(c(1), po.Properties, RoomBounding) : c(1).YesNoValue = True
        c(2).Rule = "G2" : Pick(c(2), po.Properties, BuiltInParameter.WALL_KEY_REF_PARAM)
        ' The enum value is chosen by its name. It comes back as number text in OptValue, and
        ' PrepareForEdit turns it into the named value again.
        c(2).SelEnumValue = c(2).SelProperty.EnumValues.Single(Function(ev) ev.Name = "FinishFaceExterior")
        ' "G3 " is trimmed on save like object rules. For an element-id condition the id goes in
        ' ElementId, and OptValue stays empty.
        c(3).Rule = "G3 " : Pick(c(3), po.Properties, BuiltInParameter.ELEM_FAMILY_AND_TYPE_PARAM) : c(3).ElementId = wallType.Id
        ProjectTools.SavePropertyOptions(doc, po)

        Dim read = SolveTools.GetPropertyOption(doc, wall, True)
        Assert.Equal({"A1", "A2", "G2", "G3"}, read.Conditions.Select(Function(x) x.Rule))
        Assert.Equal(c.Select(Function(x) x.ParameterId), read.Conditions.Select(Function(x) x.ParameterId))
        ' Worked values: string "Big lot", yes "1", enum "2", and "" for the element-id condition,
        ' whose value lives in ElementId instead.
        Assert.Equal({"Big lot", "1", "2", ""}, read.Conditions.Select(Function(x) x.OptValue))
        Assert.Equal(wallType.Id, read.Conditions(3).ElementId)
        ' The display text is built from the referenced type's family and type names while that
        ' type exists.
        Assert.Equal("Basic Wall: Generic 8""", read.Conditions(3).InitialOptValue)
        ' The window shows the stored values again.
        read.PrepareForEdit(doc)
        ' The round trip from "1" back to True is done by PrepareForEdit, not by the reader.
        Assert.True(read.Conditions(1).YesNoValue)
        Assert.Equal("FinishFaceExterior", read.Conditions(2).SelEnumValue.Name)
        ' A deleted target shows the stored value.
        Edit(Sub() doc.Delete(wallType.Id))
        ' Read again after the deletion, so the display text reflects the current model rather
        ' than a cached name.
        Assert.Equal("", SolveTools.GetPropertyOption(doc, wall, True).Conditions(3).InitialOptValue)

        ' TextOpt's constructor already supplies Conditions(0), which is filled in rather than
        ' added.
        Dim note = Add(New TextNote())
        Dim txt As New TextOpt(note) With {.Elems = New ObservableCollection(Of Element)({note})}
        txt.Conditions(0).Rule = "A1"
        txt.Conditions(0).Prefix = "Lot "
        ' The second condition sets ReplaceText, so the note's own text is replaced, not wrapped.
        txt.Conditions.Add(New TextOptCond(txt, "A2") With {.Text = "Corner", .Suffix = " *", .ReplaceText = True})
        ProjectTools.SaveTextOptions(doc, txt)
        ' Single: only the one note carries a text option.
        Dim readTxt = SolveTools.GetTextOptions(doc).Single()
        Assert.Same(note, readTxt.Elem)
        ' The format is Rule|Prefix|Text&Suffix|ReplaceText. The first condition has no text or
        ' suffix, giving "A1|Lot ||False", and the second gives "A2||Corner *|True".
        Assert.Equal({"A1|Lot ||False", "A2||Corner *|True"},
                     readTxt.Conditions.Select(Function(x) x.Rule & "|" & x.Prefix & "|" & x.Text & x.Suffix & "|" & x.ReplaceText))

        ' Offsets are inches and the angle degrees; a rotation needs both planes or is dropped.
        Dim planes = Enumerable.Range(0, 3).Select(Function(i) CType(Add(New ReferencePlane()), ReferencePlane)).ToList
        ' Both Elem and Elems point at the wall, so the option is saved on that element.
        Dim tro As New TransformOpt With {.Elem = wall, .Elems = New ObservableCollection(Of Element)({wall})}
        With tro.Conditions(0)
            ' Z is never set and reads back as 0. Y's tiny excess is gone after the round trip, so
            ' stored offsets are rounded.
            .Rule = "A1" : .Translate = True : .X = 12 : .Y = 6.0000004 : .Copy = True
            .Rotate = True : .RotatePlane1 = planes(0) : .RotatePlane2 = planes(1) : .RotateAngle = 90
            .Mirror = True : .MirrorPlane = planes(2)
        End With
        ' This condition has only one rotation plane, and on read-back all three transform flags
        ' are false because it set no other kind.
        tro.Conditions.Add(New TransformOptCond(tro, "A2") With {.Rotate = True, .RotatePlane1 = planes(0), .RotateAngle = 45})
        ProjectTools.SaveTransformOptions(doc, tro)
        Dim t = SolveTools.GetTransformOption(doc, wall).Conditions
        Assert.Equal({"A1", "A2"}, t.Select(Function(x) x.Rule))
        Assert.Equal({12.0, 6.0, 0.0}, {t(0).X, t(0).Y, t(0).Z})
        ' The angle is compared to six decimal places, allowing for a small round-trip error.
        Assert.Equal(90, t(0).RotateAngle, 6)
        ' The *Set flags come from the planes read back, not from the saved flags.
        Assert.True(t(0).RotatePlanesSet AndAlso t(0).MirrorPlaneSet AndAlso t(0).Copy)
        ' Each plane id resolves back to the same reference-plane element.
        Assert.Equal({planes(0), planes(1), planes(2)}, {t(0).RotatePlane1, t(0).RotatePlane2, t(0).MirrorPlane})
        Assert.False(t(1).Rotate OrElse t(1).Mirror OrElse t(1).Translate)
    End Sub

    <Fact>
    Public Sub ScopeBoxAndExteriorOpeningOptionsAreReadBackWithTheirConditions()
        ' A scope box from (0,0) to (20,20); its name parameter is added so the save can rename
        ' it.
        Dim box = AddBox(BuiltInCategory.OST_VolumeOfInterest, 0, 0, 20, 20)
        box.AddParameter("Name", StorageType.String, "Scope Box 1", ScopeBoxName)
        ' A second scope-box element already named "A1 OR A2" forces the saved box to take the "
        ' (1)" suffix.
        Add(New Element With {.Name = "A1 OR A2"}).SetCategory(BuiltInCategory.OST_VolumeOfInterest)
        ' Worked crossing: planes(0) (y=0) and planes(1) (x=0) meet at (0,0), the from point.
        ' planes(2) (y=5) and planes(3) (x=10) meet at (10,5), the to point asserted below.
        Dim ends = {(0, 0, 10, 0), (0, 0, 0, 10), (0, 5, 10, 5), (10, 0, 10, 10)}
        Dim planes = ends.Select(Function(p) AddPlane(p.Item1, p.Item2, p.Item3, p.Item4)).ToList
        ' The ScopeBoxOpt starts with one condition, which is filled in place.
        Dim sbo As New ScopeBoxOpt With {.ScopeBox = box}
        With sbo.Conditions(0)
            .Rule = "A1" : .FromPlane1 = planes(0) : .FromPlane2 = planes(1) : .ToPlane1 = planes(2) : .ToPlane2 = planes(3)
        End With
        ' The second condition has a rule but no planes, and reads back with neither plane pair
        ' set.
        sbo.Conditions.Add(New ScopeBoxOptCond(sbo, "A2"))
        Dim err = ""
        ' Any error text comes back through err; an empty string means the option was saved.
        ProjectTools.SaveScopeBoxOption(doc, sbo, err)
        Assert.Equal("", err)
        ' The box is named after its rules; another box has that name already.
        Assert.Equal("A1 OR A2 (1)", box.get_Parameter(ScopeBoxName).AsString())
        ' xyzFrom and xyzTo below are the computed crossings of each plane pair.
        Dim sb = SolveTools.GetScopeBoxOptionForEdit(doc, box).Conditions
        Assert.Equal({"A1", "A2"}, sb.Select(Function(x) x.Rule))
        Assert.True(sb(0).FromPlanesSet AndAlso sb(0).ToPlanesSet)
        Assert.True(sb(0).xyzFrom.IsAlmostEqualTo(XYZ.Zero) AndAlso sb(0).xyzTo.IsAlmostEqualTo(New XYZ(10, 5, 0)))
        Assert.False(sb(1).FromPlanesSet OrElse sb(1).ToPlanesSet)
        ' A reference plane is not a scope box with an option, so the edit reader gives Nothing.
        Assert.Null(SolveTools.GetScopeBoxOptionForEdit(doc, planes(0)))

        ' The view's name is what the condition reports as ViewName.
        Dim plan = Add(New ViewPlan With {.Name = "Level 1"})
        Dim doors = New List(Of Element) From {AddDoor(0), AddDoor(5)}
        ' Two doors with no stored auto-dimension form one group, which Single checks.
        Dim eoad = ProjectTools.GetDistinctExtOpeningAutoDims(doc, doors).Single()
        With eoad.Conditions(0)
            ' Only Front, Left and Center are set; Back and Right stay False, as the joined string
            ' shows.
            .Rule = "A1" : .ViewId = plan.Id : .IsFront = True : .DimLeft = True : .DimCenter = True
        End With
        ' The window picks ViewId; SelView follows it before the handler saves.
        eoad.PrepareForEdit(doc)
        ' One save writes the condition to both doors, and the read-back returns one item per door
        ' in door order.
        ProjectTools.SaveExtOpeningAutoDims(doc, eoad)
        Dim dims = SolveTools.GetExtOpeningAutoDims(doc)
        Assert.Equal(doors, dims.Select(Function(d) d.Elem))
        Dim cond = dims(1).Conditions.Single()
        ' Worked string: rule A1, view "Level 1", IsFront True, IsBack False, DimLeft True,
        ' DimRight False, DimCenter True.
        Assert.Equal("A1|Level 1|True|False|True|False|True", String.Join("|", cond.Rule, cond.ViewName, cond.IsFront, cond.IsBack, cond.DimLeft, cond.DimRight, cond.DimCenter))
        ' IsValid holds while the referenced view exists.
        Assert.True(dims(1).IsValid)
        ' Once the view is gone the opening's conditions are dropped.
        Edit(Sub() doc.Delete(plan.Id))
        ' doors(0) is checked here although dims(1) was the one read earlier, so the view check
        ' applies on every read.
        Assert.False(SolveTools.GetExtOpeningAutoDim(doc, doors(0)).IsValid)
    End Sub

    <Fact>
    Public Sub RuleErrorCountCountsUnknownCodesAndMissingParameters()
        Dim walls As New List(Of Element) From {Add(New Wall()), Add(New Wall())}
        ' B7 is not an option code; LOT is, so "A1 OR LOT" adds no error.
        ProjectTools.SaveObjectOptions(doc, New ObjectOpt With {.Rule = "A1 OR LOT", .Elems = New ObservableCollection(Of Element)({walls(0)})})
        ProjectTools.SaveObjectOptions(doc, New ObjectOpt With {.Rule = "A1 OR B7", .Elems = New ObservableCollection(Of Element)({walls(1)})})
        ' Doors of two families share one property option, but only the first has the parameter.
        Dim doors As New List(Of Element) From {AddDoor(0), AddDoor(5)}
        ' Only doors(0) gets Frame Material, so only doors(1) counts as a missing parameter.
        doors(0).AddParameter("Frame Material", StorageType.String, "", FrameMaterial)
        Dim po = ProjectTools.GetDistinctPropertyOptions(doc, doors).Single()
        po.PrepareForEdit(doc)
        po.Conditions(0).Rule = "G2"
        Pick(po.Conditions(0), po.Properties, FrameMaterial)
        po.Conditions(0).OptValue = "Oak"
        ProjectTools.SavePropertyOptions(doc, po)
        ' An opening auto-dimension condition needs no rule; an unknown code is still an error.
        Dim plan = Add(New ViewPlan With {.Name = "Level 1"})
        ' A third door, so the opening group is separate from the property-option doors.
        Dim eoad = ProjectTools.GetDistinctExtOpeningAutoDims(doc, {AddDoor(10)}.ToList()).Single()
        eoad.Conditions(0).ViewId = plan.Id
        ' B9 is unknown; the first condition's empty rule adds nothing.
        eoad.Conditions.Add(New ExtOpeningAutoDimCond(eoad, "B9") With {.ViewId = plan.Id})
        ' PrepareForEdit runs before the save so SelView follows ViewId.
        eoad.PrepareForEdit(doc)
        ProjectTools.SaveExtOpeningAutoDims(doc, eoad)
        ' Worked count: B7, doors(1) lacking Frame Material, and B9 make 3.
        Assert.Equal(3, ProjectTools.GetOptionRuleErrorCount(doc, lspec))
    End Sub

    <Fact>
    Public Sub ProjectSettingsAreSavedAndReadBack()
        Dim plan = Add(New ViewPlan With {.Name = "Level 1"})
        ' The element-id setting stores the plan's id on the project.
        SettingTools.SaveElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema, plan.Id)
        ' The folder text is stored as given, backslash included.
        SettingTools.SaveGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema, "Lots\Plan 1")
        ' A solved copy keeps the options and their groups' codes, so rules naming a group hold.
        SettingTools.SaveSolvedProjectOptions(doc, LotSpecXml.GetOptSels(lspec, True).Where(Function(o) o.Code = "A1" OrElse o.Code = "G2").ToList)
        ' Each setting is read back by the same schema it was saved with.
        Assert.Equal(plan.Id, SettingTools.GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema))
        ' A schema that was never saved reads back as Nothing.
        Assert.Null(SettingTools.GetElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema))
        Assert.Equal("Lots\Plan 1", SettingTools.GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema))
        ' Two picked options give four codes: the picked codes first, then the two group codes.
        Assert.Equal({"A1", "G2", "LOT", "GAR"}, SettingTools.GetSolvedProjectOptions(doc))

        ' No id, an empty text and no options remove the settings.
        SettingTools.SaveElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema, ElementId.InvalidElementId)
        ' Empty text removes the folder setting rather than storing "".
        SettingTools.SaveGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema, "")
        ' Nothing removes the solved options.
        SettingTools.SaveSolvedProjectOptions(doc, Nothing)
        ' After the three removals no entity is left on ProjectInformation, so each removal
        ' deletes its entity.
        Assert.Empty(doc.ProjectInformation.GetEntitySchemaGuids())
        ' Removed solved options read back as Nothing, not as an empty list.
        Assert.Null(SettingTools.GetSolvedProjectOptions(doc))
    End Sub

    <Fact>
    Public Sub BatchPropertyOptionAppliesToFilteredElementsWithItsExceptions()
        ' The walls' Comments are X, Y, X, so a "not Y" filter keeps walls(0) and walls(2).
        Dim walls = {"X", "Y", "X"}.Select(Function(v) Commented(New Wall(), v)).ToList
        ' The door has no Comments parameter and reaches the option only through the include list
        ' below.
        Dim door = AddDoor(0)
        ' As the Batch Option Browser adds one: a sample element, a condition and filters.
        Dim bpo As New BatchPropertyOpt With {.Id = Guid.NewGuid, .Name = "Not Y", .IsDisabled = True, .PropertyOpt = New PropertyOpt(walls(1))}
        bpo.PropertyOpt.PrepareForEdit(doc)
        bpo.PropertyOpt.Conditions(0).Rule = "A1"
        Pick(bpo.PropertyOpt.Conditions(0), bpo.PropertyOpt.Properties, Comments)
        bpo.PropertyOpt.Conditions(0).OptValue = "Batch"
        Dim f As New BatchPropertyOptFilter(bpo)
        ' The filter passes elements whose Comments value is not "Y".
        f.Conditions.Add(New BatchPropertyOptFilterCond(f) With {.ParameterId = New ElementId(Comments), .OptValue = "Y", .IsEqual = False})
        bpo.Filters.Add(f)
        ' A filter with no conditions, which the save leaves out.
        bpo.Filters.Add(New BatchPropertyOptFilter(bpo))
        bpo.PrepareForEdit(doc)
        Dim handler As New BatchOptionBrowserHandler()
        ' AddPropertyOption is non-public and is reached by reflection inside Edit. If it is
        ' renamed, GetMethod returns Nothing and Invoke fails with a NullReferenceException.
        Edit(Sub() GetType(BatchOptionBrowserHandler).GetMethod("AddPropertyOption", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(handler, {doc, bpo}))

        Dim stored = SolveTools.GetBatchPropertyOptions(doc).Single()
        ' The stored category is the walls category, taken from the sample element.
        Assert.Equal(bpo.Id.ToString & "|Not Y|True|" & CInt(BuiltInCategory.OST_Walls), String.Join("|", stored.Id, stored.Name, stored.IsDisabled, stored.CategoryId.IntegerValue))
        Assert.Same(walls(0), stored.PropertyOpt.Elem)
        Dim pc = stored.PropertyOpt.Conditions.Single()
        ' The ParameterId is the integer id of the Comments parameter chosen by Pick.
        Assert.Equal("A1|-1010106|Batch", String.Join("|", pc.Rule, pc.ParameterId.IntegerValue, pc.OptValue))
        ' The empty filter is not stored.
        Dim fc = stored.Filters.Single().Conditions.Single()
        Assert.Equal("-1010106|Y|False", String.Join("|", fc.ParameterId.IntegerValue, fc.OptValue, fc.IsEqual))

        ' The door includes the option (after another one), the third wall excludes it.
        Edit(Sub()
                 ' Each list puts an unrelated GUID before the option's id, so matching must
                 ' search the whole list rather than take its first entry.
                 For Each ex In {(door, MySchemas.IncludeBatchOptionsSchema), (walls(2), MySchemas.ExcludeBatchOptionsSchema)}
                     Dim ent As New Entity(ex.Item2)
                     ent.Set(Of IList(Of Guid))("GUIDS", New List(Of Guid) From {Guid.NewGuid, bpo.Id})
                     ex.Item1.SetEntity(ent)
                 Next
             End Sub)
        ' With False, AffectedElems holds only the filter's matches (walls 0 and 2); the include
        ' and exclude lists are reported separately.
        stored.GetAffectedElements(doc, False)
        Assert.Equal({walls(0), walls(2)}, stored.AffectedElems)
        Assert.Equal({door}, stored.IncludedElems)
        Assert.Equal({walls(2)}, stored.ExcludedElems)
        stored.GetAffectedElements(doc, True)
        ' With True, the excluded walls(2) leaves and the included door joins: {walls(0), door}.
        Assert.Equal({walls(0), door}, stored.AffectedElems)
    End Sub
End Class
