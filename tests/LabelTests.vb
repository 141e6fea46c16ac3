Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Revit
Imports LotSpec.Revit.Commands
Imports LotSpec.Revit.Models

''' <summary>The Label panel's commands, run through Execute as Revit calls them, in the active view.</summary>
Public Class LabelTests
    Inherits ModelTest

    ''' <summary>
    ''' The plan is added in a field initializer, so it exists before the constructor makes it the
    ''' active view.
    ''' </summary>
    Private ReadOnly plan As ViewPlan = Add(New ViewPlan())
    ''' <summary>
    ''' The order of these schemas matches the order of the add/delete command pairs below, so
    ''' labelSchemas(i) is the kind that pair i makes.
    ''' </summary>
    Private ReadOnly labelSchemas As Schema() = {MySchemas.ObjectOptionLabelSchema, MySchemas.PropertyOptionLabelSchema, MySchemas.TextOptionLabelSchema,
        MySchemas.TransformOptionLabelSchema, MySchemas.ExtOpeningAutoDimLabelSchema, MySchemas.ScopeBoxOptionLabelSchema}

    ''' <summary>What labels need: an active plan and the document's default text note type.</summary>
    Public Sub New()
        ' Transform and text labels use Chr(&H95), which needs the Windows ANSI code page Revit runs with.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        doc.ActiveView = plan
        Dim tt = Add(New TextNoteType())
        Edit(Sub() doc.SetDefaultElementTypeId(ElementTypeGroup.TextNoteType, tt.Id))
    End Sub

    ''' <summary>The labels (elements tagged with a label schema) in v, by kind.</summary>
    Private Function Labels(v As View) As ILookup(Of Schema, Element)
        ' Each element in v is paired with every label schema it holds a valid entity for, then
        ' grouped by schema. Elements with no such entity drop out.
        Return New FilteredElementCollector(doc, v.Id).SelectMany(Function(e) labelSchemas.Where(Function(s) e.GetEntity(s).IsValid).Select(Function(s) (s, e))).
            ToLookup(Function(x) x.s, Function(x) x.e)
    End Function

    Private Function Note(labels As ILookup(Of Schema, Element), s As Schema) As TextNote
        ' The test fails unless that kind has exactly one text note; other elements of the kind,
        ' such as the scope box arc, are ignored.
        Return Assert.Single(labels(s).OfType(Of TextNote))
    End Function

    <Fact>
    Public Sub LabelsOfEachKindComeOnAndGoOffInTheActiveView()
        ' Object: two walls close together share one label.
        Tagged("A1", AddBox(BuiltInCategory.OST_Walls, 0, 0, 2, 2), AddBox(BuiltInCategory.OST_Walls, 3, 0, 5, 2))

        ' This wall gets Comments and Base Constraint parameters. Condition 0 sets Comments to
        ' Brick when A2 holds.
        Dim wall = AddBox(BuiltInCategory.OST_Walls, 20, 0, 22, 2)
        Dim comment = wall.AddParameter("Comments", StorageType.String, "", Comments)
        Dim level = wall.AddParameter("Base Constraint", StorageType.ElementId, ElementId.InvalidElementId, CType(-1001107, BuiltInParameter))
        Dim po As New PropertyOpt(wall)
        po.Conditions(0).Rule = "A2"
        po.Conditions(0).ParameterId = comment.Id
        po.Conditions(0).OptValue = "Brick"
        ' A target deleted after saving is shown as missing.
        Dim gone = Add(New Level())
        ' The second condition, under G2, points Base Constraint at a level that is deleted below.
        po.Conditions.Add(New PropertyOptCond(po, "G2") With {.ParameterId = level.Id, .ElementId = gone.Id})
        po.PrepareForEdit(doc)
        po.Elems.Add(wall)
        ProjectTools.SavePropertyOptions(doc, po)
        Edit(Sub() doc.Delete(gone.Id))

        ' The text note is owned by the plan, and its label is later expected to be owned by the
        ' plan as well.
        Dim tn = Add(New TextNote With {.Text = "Garage", .OwnerViewId = plan.Id, .Box = New BoundingBoxXYZ With {.Min = New XYZ(40, 0, 0), .Max = New XYZ(41, 1, 0)}})
        Dim topt As New TextOpt(tn)
        topt.Conditions(0).Rule = "G2"
        topt.Conditions(0).Prefix = "2-Car "
        topt.Elems.Add(tn)
        ProjectTools.SaveTextOptions(doc, topt)

        Dim moved = AddBox(BuiltInCategory.OST_Walls, 60, 0, 62, 2)
        Dim tro As New TransformOpt With {.Elem = moved}
        tro.Conditions(0).Rule = "G3"
        tro.Conditions(0).Translate = True
        ' The element moves 24 in X when G3 holds.
        tro.Conditions(0).X = 24
        tro.Elems.Add(moved)
        ProjectTools.SaveTransformOptions(doc, tro)

        Dim door = AddBox(BuiltInCategory.OST_Doors, 80, 0, 81, 1)
        Dim eoad As New ExtOpeningAutoDim With {.Elem = door}
        ' The condition names the plan, and the plan's name appears in the label text.
        eoad.Conditions(0).ViewId = plan.Id
        eoad.Conditions(0).Rule = "A1"
        eoad.Conditions(0).IsFront = True
        eoad.Conditions(0).DimCenter = True
        eoad.PrepareForEdit(doc)
        eoad.Elems.Add(door)
        ProjectTools.SaveExtOpeningAutoDims(doc, eoad)

        ' Scope box: a move from one plane crossing to another is drawn as an arc in the label line style.
        Dim box = AddBox(BuiltInCategory.OST_VolumeOfInterest, 0, -50, 100, -10)
        box.AddParameter("Name", StorageType.String, "Scope Box 1", ScopeBoxName)
        Dim sbo As New ScopeBoxOpt With {.ScopeBox = box}
        With sbo.Conditions(0)
            .Rule = "A2"
            ' The from-planes cross at (10, -20) and the to-planes at (30, -20). These two
            ' crossings are the arc ends checked below.
            .FromPlane1 = AddPlane(10, -60, 10, 0)
            .FromPlane2 = AddPlane(0, -20, 100, -20)
            .ToPlane1 = AddPlane(30, -60, 30, 0)
            .ToPlane2 = .FromPlane2
        End With
        Dim err As String = Nothing
        ' err is expected to come back Nothing when the option is accepted.
        ProjectTools.SaveScopeBoxOption(doc, sbo, err)
        Assert.Null(err)
        Dim lineStyle = Add(New GraphicsStyle With {.Name = "LotSpec Labels"})
        ' The line style is stored as a project setting, which the scope box arc is expected to
        ' use.
        SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema, lineStyle.Id)

        Dim commands As (add As IExternalCommand, delete As IExternalCommand)() = {
            (New AddObjectOptionLabels(), New DeleteObjectOptionLabels()), (New AddPropertyOptionLabels(), New DeletePropertyOptionLabels()),
            (New AddTextOptionLabels(), New DeleteTextOptionLabels()), (New AddTransformOptionLabels(), New DeleteTransformOptionLabels()),
            (New AddExtOpeningAutoDimLabels(), New DeleteExtOpeningAutoDimLabels()), (New AddScopeBoxOptionLabels(), New DeleteScopeBoxOptionLabels())}
        For i = 0 To commands.Length - 1
            ' Labelling again replaces the kind's labels.
            Assert.Equal(Result.Succeeded, Run(commands(i).add))
            Assert.Equal(Result.Succeeded, Run(commands(i).add))
            ' After two adds, the plan holds labels of this kind only.
            Assert.Equal({labelSchemas(i)}, Labels(plan).Select(Function(g) g.Key))
            Assert.Equal(Result.Succeeded, Run(commands(i).delete))
            Assert.Empty(Labels(plan))
        Next

        ' All kinds at once in a 3D view (scope boxes only in plans), then in the plan; off in the plan only.
        Dim v3d = Add(New View3D())
        doc.ActiveView = v3d
        Run(New AddAllOptionLabels())
        doc.ActiveView = plan
        Run(New AddAllOptionLabels())
        Dim l = Labels(plan)
        ' Count on the lookup counts kinds, so all six kinds must be present in the plan.
        Assert.Equal(labelSchemas.Length, l.Count)
        Dim objLabel = Note(l, MySchemas.ObjectOptionLabelSchema)
        Assert.Equal("Keep If A1", objLabel.Text)
        ' The two walls share one label with a leader to each. Each leader ends at the wall's
        ' largest X and Y, at mid height: (2, 2, 5) and (5, 2, 5) for boxes running from 0 to 10
        ' in Z.
        Assert.Equal({New XYZ(2, 2, 5).ToString, New XYZ(5, 2, 5).ToString}, objLabel.GetLeaders().Select(Function(ld) ld.End.ToString))
        ' Each condition gives an If line followed by its parameter line, joined by CRLF.
        Assert.Equal("If A2 Then" & vbCrLf & "Comments = Brick" & vbCrLf & "If G2 Then" & vbCrLf & "Base Constraint =  **MISSING TARGET FAMILY OR TYPE**",
                     Note(l, MySchemas.PropertyOptionLabelSchema).Text)
        Assert.StartsWith("If G2 Then" & vbCrLf, Note(l, MySchemas.TextOptionLabelSchema).Text)
        Assert.StartsWith("If G3 Then" & vbCrLf, Note(l, MySchemas.TransformOptionLabelSchema).Text)
        Assert.Equal("Dimension To CENTER @FRONT In " & plan.Name & " If A1", Note(l, MySchemas.ExtOpeningAutoDimLabelSchema).Text)
        Assert.All({objLabel, Note(l, MySchemas.TextOptionLabelSchema)}, Sub(n) Assert.Equal(plan.Id, n.OwnerViewId))
        ' The scope box label's text is just its rule.
        Assert.Equal("A2", Note(l, MySchemas.ScopeBoxOptionLabelSchema).Text)
        Dim arc = Assert.Single(l(MySchemas.ScopeBoxOptionLabelSchema).OfType(Of DetailArc))
        ' Assert.Same checks that the arc uses the very style element stored in the setting, not
        ' merely one with the same name.
        Assert.Same(lineStyle, arc.LineStyle)
        Assert.Equal({New XYZ(10, -20, 0).ToString, New XYZ(30, -20, 0).ToString}, {arc.GeometryCurve.GetEndPoint(0).ToString, arc.GeometryCurve.GetEndPoint(1).ToString})

        Run(New DeleteAllOptionLabels())
        Assert.Empty(Labels(plan))
        ' The labelled text note is drawn in the plan only.
        Assert.Equal({0, 1, 3, 4}.Select(Function(i) labelSchemas(i)), Labels(v3d).Select(Function(g) g.Key))
    End Sub

    <Fact>
    Public Sub ErrorLabelsMarkOnlyRulesWithUnknownCodes()
        ' A1 OR LOT uses only known codes, so it gets no error label.
        Tagged("A1 OR LOT", AddBox(BuiltInCategory.OST_Walls, 0, 0, 2, 2))
        Dim bad = AddBox(BuiltInCategory.OST_Walls, 50, 0, 52, 2)
        Tagged("A1 AND ZZ", bad)
        Assert.Equal(Result.Succeeded, Run(New AddErrorOptionLabels()))
        Dim label = Assert.IsType(Of TextNote)(Assert.Single(Labels(plan)(MySchemas.ObjectOptionLabelSchema)))
        Assert.Equal("Keep If A1 AND ZZ", label.Text)
        ' The single leader ends at (52, 2, 5), the bad wall's largest X and Y corner at mid
        ' height.
        Assert.Equal(New XYZ(52, 2, 5).ToString, Assert.Single(label.GetLeaders()).End.ToString)
        ' No other element in the plan carries any label schema.
        Assert.Single(Labels(plan))
    End Sub
End Class
