Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Partial Public Module SolveTools

    Public Sub AddIntAutoDims(ByVal doc As Document)

        'look up the default family/type for dimensions
        Dim id As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimInteriorTypeSchema())
        ' When the project setting is absent, the document's default linear dimension type is
        ' used.
        If id Is Nothing Then id = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        Dim autoDimTypeInt As Autodesk.Revit.DB.DimensionType = doc.GetElement(id)

        'grab the schemas
        Dim solveViewSchema = MySchemas.SolveViewSchema()
        Dim sd = MySchemas.IntAutoDimLineSchema()

        'loop through all views
        Dim views = From vp As Autodesk.Revit.DB.ViewPlan In New FilteredElementCollector(doc).OfClass(GetType(Autodesk.Revit.DB.ViewPlan))
                    Where vp.IsTemplate = False AndAlso
                    vp.Name.StartsWith("3.")

        For Each view As Autodesk.Revit.DB.ViewPlan In views

            'now gather the objects we need ... 
            'we need detail lines in rooms and in a view with a dim ref name template enabled
            Dim lineFilter As New FilteredElementCollector(doc, view.Id)
            lineFilter.OfCategory(BuiltInCategory.OST_Lines).OfType(Of DetailLine)()
            Dim objects = (From dl In lineFilter
                           Where dl.GetEntitySchemaGuids().Contains(sd.GUID)
                           Select dl).ToList

            ' Views with no marked lines are left untouched, and their view range is never
            ' changed.
            If objects.Count < 1 Then Continue For

            Dim uidoc As UIDocument = New UIDocument(doc)

            Dim avm As New ViewModel(view)
            avm.GetAutoDimSettings(doc)
            ' A type set on the view takes priority, and the project or default type is only a
            ' fallback.
            If avm.AutoDimInteriorType Is Nothing Then avm.AutoDimInteriorType = autoDimTypeInt
            Dim interiorWalls As New List(Of WallModel)

            'set the view range so it cuts the walls correctly
            Dim vr As PlanViewRange = view.GetViewRange()
            ' These values must be read before SetViewRange, because vr is the same object that
            ' gets modified and later restored.
            Dim cut As ElementId = vr.GetLevelId(PlanViewPlane.CutPlane)
            Dim bot As ElementId = vr.GetLevelId(PlanViewPlane.BottomClipPlane)
            Dim cutOff As Double = vr.GetOffset(PlanViewPlane.CutPlane)
            Dim botOff As Double = vr.GetOffset(PlanViewPlane.BottomClipPlane)

            Using tx As New Transaction(doc, "Set View Range")
                tx.Start()
                ' The cut and bottom planes are both placed at the view's level with zero offset,
                ' so walls are cut at the level.
                vr.SetLevelId(PlanViewPlane.CutPlane, view.GenLevel.Id)
                vr.SetLevelId(PlanViewPlane.BottomClipPlane, view.GenLevel.Id)
                vr.SetOffset(PlanViewPlane.CutPlane, 0.0)
                vr.SetOffset(PlanViewPlane.BottomClipPlane, 0.0)
                view.SetViewRange(vr)
                tx.Commit()
            End Using

            Using tx As New Transaction(doc, "Add interior auto dims")
                tx.Start()

                'get list of interior walls in the view
                Dim filter As New FilteredElementCollector(doc, view.Id)
                filter.OfCategory(BuiltInCategory.OST_Walls)
                For Each x As Autodesk.Revit.DB.Element In filter
                    If TypeOf x Is Wall Then
                        ' Walls with no bounding box in this view are not collected.
                        Dim bb As Autodesk.Revit.DB.BoundingBoxXYZ = x.BoundingBox(view)
                        If bb Is Nothing Then Continue For
                        interiorWalls.Add(New WallModel(CType(x, Autodesk.Revit.DB.Wall)))
                    End If
                Next

                'now, let's get to work
                For Each el As Autodesk.Revit.DB.Element In objects

                    Try

                        ' The collector above holds every element in the lines category, so this
                        ' check keeps only detail lines.
                        If Not TypeOf el Is Autodesk.Revit.DB.DetailLine Then Continue For
                        Dim dimLine As DetailLine = el

                        'get the dim ref line (detail line)
                        Dim es = dimLine.GetEntity(sd)
                        Dim dimRefLineId As ElementId = es.Get(Of ElementId)("DimLine")
                        ' A stored id that is zero or negative falls back to the marker line
                        ' itself, so the marker then also serves as the reference line.
                        If Not dimRefLineId.IntegerValue > 0 Then dimRefLineId = dimLine.Id
                        Dim dimRefLine As DetailLine = doc.GetElement(dimRefLineId)

                        'is the dim ref line vert or horizontal or ???
                        Dim p1 As XYZ = dimLine.GeometryCurve.GetEndPoint(0)
                        Dim p2 As XYZ = dimLine.GeometryCurve.GetEndPoint(1)
                        Dim vert As Boolean = False
                        Dim horz As Boolean = False
                        ' Equal Y at both ends sets vert, and equal X sets horz. A marker that is
                        ' neither is skipped, so only axis-aligned markers are dimensioned.
                        If New XYZ(0, p1.Y, 0).IsAlmostEqualTo(New XYZ(0, p2.Y, 0)) Then
                            vert = True
                        ElseIf New XYZ(p1.X, 0, 0).IsAlmostEqualTo(New XYZ(p2.X, 0, 0)) Then
                            horz = True
                        Else
                            Continue For
                        End If

                        'get the length of the ref line ... this is how wide the dim line needs to be
                        Dim dimLineWidth As Line = Autodesk.Revit.DB.Line.CreateBound(dimRefLine.GeometryCurve.GetEndPoint(0), dimRefLine.GeometryCurve.GetEndPoint(1))

                        'get list of walls that intersect with this dim line
                        Dim vertWalls As New List(Of WallModel)
                        If vert Then
                            ' Only walls running the same way as the marker are kept as
                            ' candidates.
                            vertWalls = interiorWalls.FindAll(Function(wm) wm.IsVert = True)
                        ElseIf horz Then
                            vertWalls = interiorWalls.FindAll(Function(wm) wm.IsHorz = True)
                        End If

                        'for this vert line, we need to gather all of the faces
                        'for each wall we need a face on the left, a face on right, the wall center line and the right wall thickness, plus display options
                        Dim allFaces As New List(Of WallFaceModel)
                        Dim intWalls As New List(Of WallModel)

                        For Each wm As WallModel In vertWalls

                            'check this end point against the vert dimension reference line
                            Try
                                Dim wallPt1 As XYZ = wm.curve.GetEndPoint(0)
                                Dim wallPt2 As XYZ = wm.curve.GetEndPoint(1)

                                ' Wall end points are moved to the marker's elevation, so the
                                ' curve intersection below compares the two lines in plan only.
                                Dim checkPt1 As XYZ = New XYZ(wallPt1.X, wallPt1.Y, p1.Z)
                                Dim checkPt2 As XYZ = New XYZ(wallPt2.X, wallPt2.Y, p1.Z)
                                Dim checkLine As Line = Autodesk.Revit.DB.Line.CreateBound(checkPt1, checkPt2)
                                Dim ir As New IntersectionResultArray
                                Dim ret As SetComparisonResult = dimRefLine.GeometryCurve.Intersect(checkLine, ir)

                                ' A wall is collected only when it meets the reference line, and
                                ' each collected wall adds exactly two faces, interior then
                                ' exterior.
                                If ret <> SetComparisonResult.Disjoint Then

                                    ' If a wall has no side faces, rl1(0) throws and the catch
                                    ' below skips that wall.
                                    Dim rl1 As IList(Of Reference) = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Interior)
                                    Dim rl2 As IList(Of Reference) = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Exterior)
                                    allFaces.Add(New WallFaceModel(doc, rl1(0), Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId & ":-9999:3")))
                                    allFaces.Add(New WallFaceModel(doc, rl2(0), Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId & ":-9999:2")))

                                    intWalls.Add(wm)

                                End If

                            Catch ex As Exception
                                'eat the error for now, its cad links
                            End Try

                        Next

                        'if the wall crosses over the line, remove it - no dim ... this may need to be coded better ... what to do about multiple column faces?
                        'it also may need to be moved to the wall level so the don't cross in section view, etc
                        If dimLine.Id.IntegerValue <> dimRefLine.Id.IntegerValue Then
                            ' Walls already taken in the first pass are removed so they are not
                            ' tested or added twice.
                            For Each wm As WallModel In intWalls
                                vertWalls.Remove(wm)
                            Next
                            For Each wm As WallModel In vertWalls

                                'check this end point against the vert dimension reference line
                                Try
                                    Dim wallPt1 As XYZ = wm.curve.GetEndPoint(0)
                                    Dim wallPt2 As XYZ = wm.curve.GetEndPoint(1)

                                    Dim checkPt1 As XYZ = New XYZ(wallPt1.X, wallPt1.Y, p1.Z)
                                    Dim checkPt2 As XYZ = New XYZ(wallPt2.X, wallPt2.Y, p1.Z)
                                    Dim checkLine As Line = Autodesk.Revit.DB.Line.CreateBound(checkPt1, checkPt2)
                                    Dim ir As New IntersectionResultArray
                                    Dim ret As SetComparisonResult = dimLine.GeometryCurve.Intersect(checkLine, ir)

                                    If ret <> SetComparisonResult.Disjoint Then

                                        Dim rl1 As IList(Of Reference) = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Interior)
                                        Dim rl2 As IList(Of Reference) = HostObjectUtils.GetSideFaces(wm.wall, ShellLayerType.Exterior)

                                        Dim face1 As Face = TryCast(doc.GetElement(rl1(0)).GetGeometryObjectFromReference(rl1(0)), Face)
                                        Dim face2 As Face = TryCast(doc.GetElement(rl2(0)).GetGeometryObjectFromReference(rl2(0)), Face)

                                        Dim pto1, pto2 As XYZ
                                        If vert Then
                                            pto1 = New XYZ(face1.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).X, 0, 0)
                                            pto2 = New XYZ(face2.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).X, 0, 0)
                                        Else
                                            pto1 = New XYZ(0, face1.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).Y, 0)
                                            pto2 = New XYZ(0, face2.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).Y, 0)
                                        End If

                                        ' A wall is skipped if either of its face positions along
                                        ' the axis matches, within tolerance, a face already
                                        ' collected.
                                        Dim contains As Boolean = False
                                        For Each wfm As WallFaceModel In allFaces
                                            Dim pt As XYZ
                                            If vert Then
                                                pt = New XYZ(wfm.face.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).X, 0, 0)
                                            Else
                                                pt = New XYZ(0, wfm.face.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).Y, 0)
                                            End If
                                            If pto1.IsAlmostEqualTo(pt) OrElse pto2.IsAlmostEqualTo(pt) Then
                                                contains = True
                                                Exit For
                                            End If
                                        Next

                                        If contains = False Then
                                            allFaces.Add(New WallFaceModel(doc, rl1(0), Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId & ":-9999:3")))
                                            allFaces.Add(New WallFaceModel(doc, rl2(0), Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId & ":-9999:2")))
                                        End If

                                    End If

                                Catch ex As Exception
                                    'eat the error for now, its cad links
                                End Try

                            Next
                        End If

                        'sort all faces by the proper x or y point
                        If allFaces.Count < 4 Then Continue For

                        Dim sortedFaces As New List(Of WallFaceModel)
                        If vert Then
                            ' The sort key is the start point of the face's first edge loop, read
                            ' along the axis the dimension measures. The pairing below depends on
                            ' this ordering.
                            sortedFaces = allFaces.OrderBy(Function(wfm) wfm.face.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).X).ToList
                        ElseIf horz Then
                            sortedFaces = allFaces.OrderBy(Function(wfm) wfm.face.EdgeLoops(0)(0).AsCurve().GetEndPoint(0).Y).ToList
                        End If

                        'loop through the faces, create the dimension
                        For i As Integer = 1 To sortedFaces.Count - 2 Step 2

                            'get the faces and the wall ... 
                            Dim refArr As New ReferenceArray
                            refArr.Append(sortedFaces(i).refCore)
                            refArr.Append(sortedFaces(i + 1).refCore)

                            doc.Create.NewDimension(view, dimLineWidth, refArr, avm.AutoDimInteriorType)

                        Next

                        'remove the dim line and dim ref line
                        Try
                            ' The marker lines are deleted in the same transaction that creates
                            ' the dimensions.
                            doc.Delete(dimLine.Id)
                            doc.Delete(dimRefLine.Id)
                        Catch ex As Exception
                            'eat the error for now, its cad links
                        End Try

                    Catch ex As Exception
                        ' eat the error ... probably some other type of detail line
                    End Try

                Next

                ' Errors inside the loop are caught per marker, so one failing marker does not
                ' stop the commit for the rest.
                tx.Commit()

            End Using

            ' The view range is restored in its own transaction, using the values saved before the
            ' change.
            Using tx As New Transaction(doc, "Set View Range")
                tx.Start()
                vr.SetLevelId(PlanViewPlane.CutPlane, cut)
                vr.SetLevelId(PlanViewPlane.BottomClipPlane, bot)
                vr.SetOffset(PlanViewPlane.CutPlane, cutOff)
                vr.SetOffset(PlanViewPlane.BottomClipPlane, botOff)
                view.SetViewRange(vr)
                tx.Commit()
            End Using

        Next

    End Sub

End Module
