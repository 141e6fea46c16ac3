Option Explicit On

Imports Autodesk.Revit.DB
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Enums
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Enums
Imports System.Windows
Imports LotSpec.Revit.Parameters
Imports LotSpec.Common.Utils
Imports LotSpec.Common.Schemas

Partial Public Module SolveTools

#Region "Private Methods"

    ''' <summary>
    ''' For each plan view that has the project standard id parameter and the "Solve Details"
    ''' flag set, this reads the AutoDim marker symbols, deletes them, and then draws opening,
    ''' wall-by-wall and overall strings on each side that has at least two wall markers. It
    ''' deletes and creates elements, so it must run inside an open transaction.
    ''' </summary>
    Private Sub AddExtAutoDims(doc As Document, OptSels As List(Of OptSel))

        ' The project-level wall dimension type is resolved once, before the view loop, and is
        ' used for every view whose own setting is empty.
        Dim AutoDimWallTypeElemId As ElementId = GetElemIdProjectSetting(doc, MySchemas.AutoDimWallTypeSchema)
        ' With no project setting, the document's default linear dimension type is used. The
        ' opening type falls back the same way.
        If AutoDimWallTypeElemId Is Nothing Then AutoDimWallTypeElemId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        ' GetElement returns an Element, and this assignment narrows it to DimensionType, so the
        ' setting or default is expected to point at a dimension type element.
        Dim WallDimensionType As DimensionType = doc.GetElement(AutoDimWallTypeElemId)
        ' The opening type is resolved the same way but on its own, so walls and openings can use
        ' different dimension types, or both can fall back to the same default.
        Dim AutoDimOpeningTypeElemId As ElementId = GetElemIdProjectSetting(doc, MySchemas.AutoDimOpeningTypeSchema)
        If AutoDimOpeningTypeElemId Is Nothing Then AutoDimOpeningTypeElemId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        Dim OpeningDimensionType As DimensionType = doc.GetElement(AutoDimOpeningTypeElemId)
        ' The style is resolved once and applied to every wall tick and opening tick in every
        ' view, so all ticks from one run share it.
        Dim TickMarkLineStyle As GraphicsStyle = Nothing
        Dim TickMarkLineStyleElemId As ElementId = GetElemIdProjectSetting(doc, MySchemas.AutoDimTickMarkLineStyleSchema)
        ' With no tick style setting, the ticks keep the default detail line style.
        If Not TickMarkLineStyleElemId Is Nothing Then TickMarkLineStyle = doc.GetElement(TickMarkLineStyleElemId)

        ' Project spacing is read once and used for any view whose ViewModel reports no spacing of
        ' its own. Its Offset and Spacing values are divided by 12 further down, so they hold
        ' inches.
        Dim ProjectAutoDimSpacing As Models.AutoDimSpacing = GetProjectAutoDimSpacing(doc)

        ' A view takes part only when its entity for this schema is valid. Views without it are
        ' never touched, so their markers stay in place.
        Dim aec_MySchema = MySchemas.SolveViewSchema
        ' Views come from the whole document, not the active view. Both Where clauses must pass,
        ' so a plan view without the project standard id parameter is skipped even if it has the
        ' schema entity.
        For Each vp As ViewPlan In (New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).Select(Function(e As Element) DirectCast(e, ViewPlan)).
            Where(Function(v As ViewPlan) Not v.LookupParameter(MySchemas.DocumentModelDimensionsProjectStandardIdParameter) Is Nothing).
            Where(Function(v As ViewPlan) v.GetEntity(aec_MySchema).IsValid())
                                 )

            ' GetAutoDimSettings must run before the three fallbacks below, because they only fill
            ' the properties it leaves as Nothing.
            Dim vwm As New ViewModel(vp)
            vwm.GetAutoDimSettings(doc)
            ' A view setting wins, then the project setting, then the default type.
            If vwm.AutoDimWallType Is Nothing Then vwm.AutoDimWallType = WallDimensionType
            If vwm.AutoDimOpeningType Is Nothing Then vwm.AutoDimOpeningType = OpeningDimensionType
            If vwm.AutoDimSpacing Is Nothing Then vwm.AutoDimSpacing = ProjectAutoDimSpacing

            ' Holds one AutoDimModel per accepted marker. The list is rebuilt for each view, so
            ' markers never carry over from one view to the next.
            Dim adms As New List(Of AutoDimModel)
            ' Passing the view id limits the collector to elements visible in this view, so
            ' markers in other views are neither read nor deleted here.
            Dim fec As New FilteredElementCollector(doc, vp.Id)
            ' OfCategory and OfClass both narrow the same collector, so only generic annotation
            ' family instances remain.
            fec.OfCategory(BuiltInCategory.OST_GenericAnnotation)
            fec.OfClass(GetType(FamilyInstance))
            ' Only instances whose family is named exactly "AutoDim(LotSpec)" count as
            ' markers.
            Dim AnnoSymlQry As IEnumerable(Of AnnotationSymbol) = fec.Select(Function(AnnoSym As Element) DirectCast(AnnoSym, AnnotationSymbol)).
            Where(Function(AnnoSym As AnnotationSymbol) AnnoSym.AnnotationSymbolType.Family.Name = "AutoDim(LotSpec)")
            ' Ids are gathered first and deleted in one call after the loop, so the collector is
            ' not changed while it is being enumerated.
            Dim AutoDimAnnoSymIdsToDelete As New List(Of ElementId)
            For Each AnnoSym As AnnotationSymbol In AnnoSymlQry
                ' Every marker is queued for deletion before its flags are checked. Markers
                ' that are skipped below are still removed and produce no model.
                AutoDimAnnoSymIdsToDelete.Add(AnnoSym.Id)
                ' Opening and Wall are type parameters, while Front, Back, Left and Right are
                ' instance parameters. A marker needs at least one of each group set to take
                ' part.
                Dim paOpeningSide As Parameter = AnnoSym.AnnotationSymbolType.LookupParameter("Opening")
                ' A family that lacks either the Opening or the Wall type parameter has no role to
                ' read, so its markers are skipped.
                Dim paWallSide As Parameter = AnnoSym.AnnotationSymbolType.LookupParameter("Wall")
                If paOpeningSide Is Nothing OrElse paWallSide Is Nothing Then Continue For
                ' Example: Opening 0 and Wall 0 sum to 0, so the marker is skipped. Opening 1 and
                ' Wall 0 sum to 1, so it goes on.
                If (paOpeningSide.AsInteger + paWallSide.AsInteger) <= 0 Then Continue For
                Dim paFront As Parameter = AnnoSym.LookupParameter("Front")
                Dim paBack As Parameter = AnnoSym.LookupParameter("Back")
                Dim paLeft As Parameter = AnnoSym.LookupParameter("Left")
                Dim paRight As Parameter = AnnoSym.LookupParameter("Right")
                ' All four side parameters must exist on the instance. If any one is missing, the
                ' marker is skipped even when the other three are set.
                If paFront Is Nothing OrElse paBack Is Nothing OrElse paLeft Is Nothing OrElse paRight Is Nothing Then Continue For
                ' Example: Front 1 with Back, Left and Right at 0 sums to 1, so the marker is kept
                ' for the front side only.
                If (paFront.AsInteger + paBack.AsInteger + paLeft.AsInteger + paRight.AsInteger) <= 0 Then Continue For

                ' The position is copied into the model here. The symbol is deleted before any
                ' dimension is drawn, and it is not read again.
                Dim AnnoSymLp As LocationPoint = AnnoSym.Location
                ' The Location is taken as a LocationPoint. The point's Z is kept and later
                ' becomes the Z of the tick lines drawn from it.
                Dim AnnoSymPoint As XYZ = AnnoSymLp.Point

                ' Any nonzero value counts as set. One marker can be both wall and opening and
                ' on several sides, so it can land in several side lists.
                adms.Add(New AutoDimModel(paOpeningSide.AsInteger <> 0, paWallSide.AsInteger <> 0, paFront.AsInteger <> 0, paBack.AsInteger <> 0, paLeft.AsInteger <> 0, paRight.AsInteger <> 0, AnnoSymPoint))
            Next
            ' Deletion happens before any tick or dimension is created. Every marker in the view
            ' is removed, whether or not it produced a model.
            doc.Delete(AutoDimAnnoSymIdsToDelete)

            'Create Dimensions

            Dim FrontWallExtOpeningAdms As New List(Of ExtOpeningAutoDimCond)
            ' Each side list holds at most one condition per exterior opening, filled below from
            ' the condition's Compass value.
            Dim BackWallExtOpeningAdms As New List(Of ExtOpeningAutoDimCond)
            Dim LeftWallExtOpeningAdms As New List(Of ExtOpeningAutoDimCond)
            Dim RightWallExtOpeningAdms As New List(Of ExtOpeningAutoDimCond)

            ' Each item is checked with IsValid first, and an invalid one adds nothing to any
            ' side.
            For Each extAutoDim As ExtOpeningAutoDim In GetExtOpeningAutoDims(doc, vp)
                ' For each side only the first matching condition of an opening is kept. One
                ' opening can feed all four side lists.
                If Not extAutoDim.IsValid Then Continue For
                Dim selectedCond As List(Of ExtOpeningAutoDimCond) = Nothing
                ' Example: conditions WallFront, WallFront, WallLeft put the first WallFront
                ' condition in the front list and the WallLeft one in the left list. Back and
                ' right get none.
                selectedCond = extAutoDim.Conditions.Where(Function(x) x.Compass = ExtPosition.WallFront).ToList
                If selectedCond.Count > 0 Then FrontWallExtOpeningAdms.Add(selectedCond(0))
                selectedCond = extAutoDim.Conditions.Where(Function(x) x.Compass = ExtPosition.WallBack).ToList
                If selectedCond.Count > 0 Then BackWallExtOpeningAdms.Add(selectedCond(0))
                selectedCond = extAutoDim.Conditions.Where(Function(x) x.Compass = ExtPosition.WallLeft).ToList
                If selectedCond.Count > 0 Then LeftWallExtOpeningAdms.Add(selectedCond(0))
                selectedCond = extAutoDim.Conditions.Where(Function(x) x.Compass = ExtPosition.WallRight).ToList
                If selectedCond.Count > 0 Then RightWallExtOpeningAdms.Add(selectedCond(0))
            Next

            ' Tick lengths are in feet: 0.02 ft is 0.24 in. lineLayer1 is for opening ticks
            ' and lineLayer2 for wall ticks.
            Dim lineLayer1 As Double = 0.02
            ' Both tick lengths are equal, so opening ticks and wall ticks on one side end at the
            ' same distance from their markers.
            Dim lineLayer2 As Double = 0.02

            'Front
            Dim FrontWallAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsWall And adm.IsFront Order By Math.Round(adm.xyz.X, 6) Ascending, adm.xyz.Y).ToList
            ' Markers are sorted by X rounded to six places, then by Y. Among markers sharing an
            ' X, the lowest one, nearest the front strings, comes first and keeps the tick. With
            ' fewer than two wall markers the whole front side is skipped, openings included.
            If FrontWallAdms.Count > 1 Then
                ' Opening markers are sorted by X, so their ticks are created, and later appended
                ' within a bay, from low X to high X.
                Dim FrontOpeningAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsOpening And adm.IsFront Order By adm.xyz.X).ToList
                ' Spacing settings are in inches and model units are feet, so 18 becomes 1.5.
                Dim DimOffset As Double = vwm.AutoDimSpacing.FrontOffset / 12
                Dim DimSpacing As Double = vwm.AutoDimSpacing.FrontSpacing / 12
                ' Up to three strings sit outside the wall. DimLine1 holds openings, DimLine2
                ' wall by wall, DimLine3 overall. Rows that are not needed shift toward the
                ' wall. Example: offset 24 in, spacing 12 in, openings present, more than two
                ' wall markers gives 2, 3 and 4 ft. With no openings and two markers, only the
                ' overall string is drawn, at 2 ft.
                Dim DimLine1, DimLine2, DimLine3 As Double
                If FrontOpeningAdms.Count > 0 Or FrontWallExtOpeningAdms.Count > 0 Then
                    DimLine1 = DimOffset
                    ' DimLine2 is set only when there are more than two wall markers. Otherwise it
                    ' stays 0, and the wall-by-wall string that would use it is not drawn.
                    If FrontWallAdms.Count > 2 Then
                        DimLine2 = DimLine1 + DimSpacing
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimLine1 + DimSpacing
                    End If
                Else
                    If FrontWallAdms.Count > 2 Then
                        DimLine2 = DimOffset
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimOffset
                    End If
                End If
                ' Holds one tick reference per distinct X, in marker order. The same array feeds
                ' the wall-by-wall string, the ends of the overall string and the bay walk.
                Dim FrontWallRefAry1 As New ReferenceArray
                For Each FrontWallAdm As AutoDimModel In FrontWallAdms
                    Dim p As XYZ = FrontWallAdm.xyz
                    ' Ticks run 0.02 ft in +Y from the marker, away from the strings drawn
                    ' below the wall.
                    Dim p1 As New XYZ(p.X, p.Y + lineLayer2, p.Z)
                    ' Rows are sorted by X, so equal-X markers are adjacent and only the last
                    ' tick has to be compared.
                    If FrontWallRefAry1.Size > 0 Then
                        ' Only references are stored, so the last tick is read back through its
                        ' reference to get its X.
                        Dim dc1 As DetailCurve = doc.GetElement(FrontWallRefAry1(FrontWallRefAry1.Size - 1))
                        'If we already made this curve then the  distance from the last end point to the new end point in the x direction should be very small.
                        Dim xyz1 As New XYZ(dc1.GeometryCurve.GetEndPoint(0).X, 0, 0)
                        Dim xyz2 As New XYZ(p.X, 0, 0)
                        ' Example: markers at X 5.0, Y 0 and X 5.0, Y 0.4 leave one tick, at Y 0.
                        ' The second is skipped, so the string gets no zero-length segment.
                        If xyz1.IsAlmostEqualTo(xyz2) Then Continue For
                    End If
                    ' The tick runs from the marker point to p1. It is a short line whose job is
                    ' to give the dimension a reference at the marker's X.
                    Dim l1 As Line = Line.CreateBound(p, p1)
                    ' NewDetailCurve draws a view-specific line in this plan. Its geometry
                    ' reference is what the dimensions attach to.
                    Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, l1)
                    If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                    FrontWallRefAry1.Append(dc.GeometryCurve.Reference)
                Next
                ' The row extent comes from the first and last sorted markers, and a skipped
                ' duplicate shares its X with the tick that was kept.
                Dim FrontWallRowStartX As Double = FrontWallAdms(0).xyz.X
                ' Skipped markers share an X with a kept tick, so these two X values match the
                ' first and last ticks in the array.
                Dim FrontWallRowEndX As Double = FrontWallAdms(FrontWallAdms.Count - 1).xyz.X
                ' The baseline is the lowest Y among wall markers, front opening markers and
                ' front exterior openings. Every string is measured from it, so all of them
                ' clear every marker. Example: walls at Y 0 and 0.5, an opening at -0.3 and a
                ' 2 ft offset put the opening string at Y -2.3.
                Dim FrontWallY As Double = (From adm As AutoDimModel In FrontWallAdms Order By adm.xyz.Y).ElementAtOrDefault(0).xyz.Y
                ' Opening markers lower the baseline only when they sit below every wall marker.
                If FrontOpeningAdms.Count > 0 Then
                    Dim FrontOpeningWallY As Double = (From adm As AutoDimModel In FrontOpeningAdms Order By adm.xyz.Y).ElementAtOrDefault(0).xyz.Y
                    If FrontOpeningWallY < FrontWallY Then FrontWallY = FrontOpeningWallY
                End If
                If FrontWallExtOpeningAdms.Count > 0 Then
                    For Each extCond As ExtOpeningAutoDimCond In FrontWallExtOpeningAdms
                        ' The exterior opening element's Location is read as a LocationPoint, and
                        ' only its Y is used here.
                        Dim lp As LocationPoint = extCond.ExtOpeningAutoDim.Elem.Location
                        ' An exterior opening's location point can push the baseline further
                        ' out than any marker.
                        If lp.Point.Y < FrontWallY Then FrontWallY = lp.Point.Y
                    Next
                End If
                ' The row must be longer than ShortCurveTolerance, because Line.CreateBound
                ' rejects a shorter line. Exactly two markers skip this string, since the
                ' overall string already covers it.
                If FrontWallAdms.Count <> 2 AndAlso FrontWallRowEndX - FrontWallRowStartX > doc.Application.ShortCurveTolerance Then
                    ' The line runs the full row, from first to last marker X, at DimLine2 below
                    ' the baseline. Its position and direction place the string, while the
                    ' references set the witness points.
                    Dim FrontWallPnt2 As New XYZ(FrontWallRowStartX, FrontWallY - DimLine2, 0)
                    Dim FrontWallPnt3 As New XYZ(FrontWallRowEndX, FrontWallY - DimLine2, 0)
                    Dim FrontWallLn1 As Line = Line.CreateBound(FrontWallPnt2, FrontWallPnt3)
                    ' Every wall tick reference goes into this string. Example: ticks at X 0, 12
                    ' and 30 give segments of 12 and 18 ft.
                    doc.Create.NewDimension(vp, FrontWallLn1, FrontWallRefAry1, vwm.AutoDimWallType)
                End If
                ' The overall string uses only the first and last ticks of the row.
                Dim FrontWallRefAry2 As New ReferenceArray
                ' FrontWallRefAry1 is never empty here. The row has at least two markers, and the
                ' first marker always gets a tick because the array is empty when it is reached.
                FrontWallRefAry2.Append(FrontWallRefAry1(0))
                FrontWallRefAry2.Append(FrontWallRefAry1(FrontWallRefAry1.Size - 1))
                ' This string is also drawn when there are exactly two markers, which is why the
                ' wall-by-wall string skips that case. Example: ticks at X 0, 12 and 30 give one
                ' 30 ft segment.
                If FrontWallRowEndX - FrontWallRowStartX > doc.Application.ShortCurveTolerance Then
                    Dim FrontWallPnt4 As New XYZ(FrontWallRowStartX, FrontWallY - DimLine3, 0)
                    Dim FrontWallPnt5 As New XYZ(FrontWallRowEndX, FrontWallY - DimLine3, 0)
                    Dim FrontWallLn2 As Line = Line.CreateBound(FrontWallPnt4, FrontWallPnt5)
                    doc.Create.NewDimension(vp, FrontWallLn2, FrontWallRefAry2, vwm.AutoDimWallType)
                End If
                ' Size > 1 means at least two distinct wall ticks, the least needed to form one
                ' bay. It also keeps opRef1(i + 1) inside the list on the first pass.
                If (FrontOpeningAdms.Count > 0 Or FrontWallExtOpeningAdms.Count > 0) AndAlso FrontWallRefAry1.Size > 1 Then
                    ' The references are resolved back to DetailCurves so their start X can be
                    ' compared with the openings.
                    Dim RefMerge As New List(Of DetailCurve)
                    For Each Rf As Reference In FrontWallRefAry1
                        Dim dc As DetailCurve = doc.GetElement(Rf)
                        RefMerge.Add(dc)
                    Next
                    ' Sorting by start X puts the bay bounds in ascending order, so opRef1(i) and
                    ' opRef1(i + 1) are the two sides of bay i.
                    Dim opRef1 = (From crv As DetailCurve In RefMerge
                              Order By crv.GeometryCurve.GetEndPoint(0).X).ToList
                    ' Opening ticks are created for every front opening marker before the walk. A
                    ' tick that falls in no bay is still drawn but joins no string.
                    Dim RefMerge2 As New List(Of DetailCurve)
                    For Each FrontOpeningAdm As AutoDimModel In FrontOpeningAdms
                        Dim p As XYZ = FrontOpeningAdm.xyz
                        ' Opening ticks run +Y like the wall ticks and are lineLayer1 long.
                        Dim p1 As New XYZ(p.X, p.Y + lineLayer1, p.Z)
                        Dim dcLn As Line = Line.CreateBound(p, p1)
                        Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, dcLn)
                        If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                        RefMerge2.Add(dc)
                    Next
                    Dim opRef2 = (From crv As DetailCurve In RefMerge2
                            Order By crv.GeometryCurve.GetEndPoint(0).X).ToList
                    ' Walks the wall ticks pair by pair, one bay at a time. Every bay that has
                    ' opening ticks or exterior openings strictly inside it adds those
                    ' references, followed by the bay's far wall tick. The near wall tick goes
                    ' in only when the string is still empty, so neighbouring busy bays chain
                    ' into one string. Example: ticks at X = 0, 10, 20 with openings at 4 and
                    ' 14 give one string, 0-4-10-14-20.
                    Dim opRefAr1 As New List(Of ReferenceArray)
                    ' i is the index of the near tick of the bay under test. It only grows, so
                    ' each bay is tested once.
                    Dim i As Integer = 0
                    ' Trace with ticks at X 0, 10, 20, 30 and openings at 4 and 24: bay 0-10 gives
                    ' 0-4-10, and bay 10-20 is empty, so that string closes. The next outer pass
                    ' builds 20-24-30 and stops at the last tick, giving two strings.
                    Do
                        Dim refary As New ReferenceArray
                        ' opRef1(i + 1) needs at least two wall ticks. The loop stops once i
                        ' reaches the last tick, because a last tick has no bay after it.
                        Do
                            Dim crvSt As DetailCurve = opRef1(i)
                            Dim crvEn As DetailCurve = opRef1(i + 1)
                            ' The bounds are strict. An opening tick at the same X as a wall
                            ' tick belongs to neither bay and is left off the opening strings.
                            Dim crv1Lst As IEnumerable(Of DetailCurve) = RefMerge2.Where(Function(dc) dc.GeometryCurve.GetEndPoint(0).X > crvSt.GeometryCurve.GetEndPoint(0).X And dc.GeometryCurve.GetEndPoint(0).X < crvEn.GeometryCurve.GetEndPoint(0).X)
                            ' Exterior openings are placed in a bay by the X of their location
                            ' point, with the same strict bounds as the opening ticks.
                            Dim extOADs As New List(Of ExtOpeningAutoDimCond)
                            For Each extOAD As ExtOpeningAutoDimCond In FrontWallExtOpeningAdms
                                Dim lp As LocationPoint = extOAD.ExtOpeningAutoDim.Elem.Location
                                If lp.Point.X > crvSt.GeometryCurve.GetEndPoint(0).X And lp.Point.X < crvEn.GeometryCurve.GetEndPoint(0).X Then
                                    extOADs.Add(extOAD)
                                End If
                            Next
                            If crv1Lst.Count > 0 Or extOADs.Count > 0 Then
                                ' The near wall tick goes in only for the first busy bay of a
                                ' string. Later bays reuse the far tick that the previous bay
                                ' already appended.
                                If refary.Size < 1 Then refary.Append(crvSt.GeometryCurve.Reference)
                                ' crv1Lst is a lazy query over RefMerge2, so the ticks come in
                                ' creation order, which follows the X-sorted opening markers.
                                For Each dtCrv As DetailCurve In crv1Lst
                                    refary.Append(dtCrv.GeometryCurve.Reference)
                                Next
                                ' ComputeReferences is what gives the lines a Reference.
                                ' IncludeNonVisibleObjects also returns lines that are not
                                ' displayed. The view limits the geometry to what this plan
                                ' produces.
                                Dim opts As New Options
                                opts.IncludeNonVisibleObjects = True
                                opts.ComputeReferences = True
                                opts.View = vp
                                Dim rfLst As New List(Of Reference)
                                For Each extOAD As ExtOpeningAutoDimCond In extOADs
                                    Dim el As Element = extOAD.ExtOpeningAutoDim.Elem
                                    Dim stringSurfaceId As String = ""
                                    ' Takes the first line with a reference in the instance
                                    ' geometry and keeps the text before the first colon of
                                    ' its stable representation. The references built below
                                    ' reuse that token.
                                    For Each g As GeometryObject In el.Geometry(opts)
                                        Select Case True
                                            ' Only GeometryInstance objects are searched for the
                                            ' token, so lines lying directly in the element
                                            ' geometry are not used.
                                            Case TypeOf g Is GeometryInstance
                                                Dim gi As GeometryInstance = g
                                                For Each gii As GeometryObject In gi.GetInstanceGeometry
                                                    Select Case True
                                                        Case TypeOf gii Is Line
                                                            Dim l As Line = gii
                                                            If Not l.Reference Is Nothing Then
                                                                Dim s1 As String = l.Reference.ConvertToStableRepresentation(doc)
                                                                Dim p1 As Integer = s1.IndexOf(":")
                                                                stringSurfaceId = s1.Substring(0, p1)
                                                                ' Exit For leaves only the inner loop. A later
                                                                ' GeometryInstance in the outer loop can still
                                                                ' overwrite the token.
                                                                Exit For
                                                            End If
                                                    End Select
                                                Next
                                        End Select
                                    Next
                                    ' The element's UniqueId, the token and a trailing index
                                    ' build the reference: 1 for centre, 0 for left, 2 for
                                    ' right. They are appended centre, left, right for each
                                    ' opening. Each flag adds one reference to the string.
                                    If extOAD.DimCenter Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":1:SURFACE")
                                        ' Reference.ParseFromStableRepresentation turns the built
                                        ' string back into a Reference in this document, which is
                                        ' appended after any opening ticks of the bay.
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimLeft Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":0:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimRight Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":2:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                Next
                                ' The bay's far wall tick closes this part of the string, and
                                ' the next busy bay starts from it.
                                refary.Append(crvEn.GeometryCurve.Reference)
                                ' The far tick of this bay becomes the near tick of the next, so
                                ' consecutive busy bays share it without appending it twice.
                                i += 1
                                ' At the last tick there is no further bay, so the inner loop ends
                                ' and the outer check below ends the walk.
                                If i = opRef1.Count - 1 Then Exit Do
                            Else
                                ' An empty bay ends the current string. The outer loop then
                                ' starts a new one at the next bay, so the strings hold only
                                ' runs of bays that contain openings.
                                i += 1
                                If i = opRef1.Count - 1 Then Exit Do
                                Exit Do
                            End If
                        Loop
                        ' A string that never got past its first reference is dropped.
                        ' NewDimension needs at least two references.
                        If refary.Size > 1 Then opRefAr1.Add(refary)
                        ' The outer loop repeats only while a bay is left after i, and each pass
                        ' starts a fresh ReferenceArray.
                        If i = opRef1.Count - 1 Then Exit Do
                    Loop
                    ' Every opening string goes on the same line, the one nearest the wall
                    ' (DimLine1), one dimension per run of bays.
                    If FrontWallRowEndX - FrontWallRowStartX > doc.Application.ShortCurveTolerance Then
                        ' The same full-row line is used for every string, and each dimension
                        ' takes its witness points from its own references.
                        Dim p1 As New XYZ(FrontWallRowStartX, FrontWallY - DimLine1, 0)
                        Dim p2 As New XYZ(FrontWallRowEndX, FrontWallY - DimLine1, 0)
                        Dim l As Line = Line.CreateBound(p1, p2)
                        For Each refary1 As ReferenceArray In opRefAr1
                            ' Each run of busy bays becomes its own dimension in the opening type.
                            ' When opRefAr1 is empty, no opening dimension is created.
                            doc.Create.NewDimension(vp, l, refary1, vwm.AutoDimOpeningType)
                        Next
                    End If
                End If
            End If

            'Back
            Dim BackWallAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsWall And adm.IsBack Order By Math.Round(adm.xyz.X, 6) Ascending, -adm.xyz.Y).ToList
            ' Back wall markers sort by rounded X, then by descending Y. Among markers sharing an
            ' X, the highest one, nearest the back strings, keeps the tick. As on the front, at
            ' least two wall markers are needed.
            If BackWallAdms.Count > 1 Then
                ' Back opening markers are sorted by X and used for the row layout, the baseline
                ' and the opening ticks.
                Dim BackOpeningAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsOpening And adm.IsBack Order By adm.xyz.X).ToList
                ' The back offset and spacing come from their own settings and are converted from
                ' inches to feet, as on the front.
                Dim DimOffset As Double = vwm.AutoDimSpacing.BackOffset / 12
                Dim DimSpacing As Double = vwm.AutoDimSpacing.BackSpacing / 12
                Dim DimLine1, DimLine2, DimLine3 As Double
                ' Row layout follows the front. DimLine1 is used only with openings, DimLine2 only
                ' with more than two wall markers, and DimLine3 is always the last row.
                If BackOpeningAdms.Count > 0 Or BackWallExtOpeningAdms.Count > 0 Then
                    DimLine1 = DimOffset
                    If BackWallAdms.Count > 2 Then
                        DimLine2 = DimLine1 + DimSpacing
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimLine1 + DimSpacing
                    End If
                Else
                    If BackWallAdms.Count > 2 Then
                        DimLine2 = DimOffset
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimOffset
                    End If
                End If
                ' Holds ticks for distinct X values only, in marker order, as on the front.
                Dim BackWallRefAry1 As New ReferenceArray
                For Each BackWallAdm As AutoDimModel In BackWallAdms
                    Dim p As XYZ = BackWallAdm.xyz
                    ' The tick points -Y, away from the back strings.
                    Dim p1 As New XYZ(p.X, p.Y - lineLayer2, p.Z)
                    If BackWallRefAry1.Size > 0 Then
                        Dim dc1 As DetailCurve = doc.GetElement(BackWallRefAry1(BackWallRefAry1.Size - 1))
                        Dim xyz1 As New XYZ(dc1.GeometryCurve.GetEndPoint(0).X, 0, 0)
                        Dim xyz2 As New XYZ(p.X, 0, 0)
                        ' Duplicate X positions are checked against the last tick only. This works
                        ' because the markers are sorted by rounded X.
                        If xyz1.IsAlmostEqualTo(xyz2) Then Continue For
                    End If
                    Dim l1 As Line = Line.CreateBound(p, p1)
                    Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, l1)
                    If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                    BackWallRefAry1.Append(dc.GeometryCurve.Reference)
                Next
                Dim BackWallRowStartX As Double = BackWallAdms(0).xyz.X
                ' The row spans from the lowest to the highest marker X.
                Dim BackWallRowEndX As Double = BackWallAdms(BackWallAdms.Count - 1).xyz.X
                ' The back baseline is the highest Y among wall markers, back opening markers
                ' and back exterior openings.
                Dim BackWallY As Double = (From adm As AutoDimModel In BackWallAdms Order By adm.xyz.Y Descending).ElementAtOrDefault(0).xyz.Y
                If BackOpeningAdms.Count > 0 Then
                    Dim BackOpeningWallY As Double = (From adm As AutoDimModel In BackOpeningAdms Order By adm.xyz.Y Descending).ElementAtOrDefault(0).xyz.Y
                    ' A back opening marker higher than every wall marker raises the baseline.
                    If BackOpeningWallY > BackWallY Then BackWallY = BackOpeningWallY
                End If
                If BackWallExtOpeningAdms.Count > 0 Then
                    For Each extCond As ExtOpeningAutoDimCond In BackWallExtOpeningAdms
                        Dim lp As LocationPoint = extCond.ExtOpeningAutoDim.Elem.Location
                        ' Exterior openings on the back can raise the baseline further, by the Y
                        ' of their location point.
                        If lp.Point.Y > BackWallY Then BackWallY = lp.Point.Y
                    Next
                End If
                If BackWallAdms.Count <> 2 AndAlso BackWallRowEndX - BackWallRowStartX > doc.Application.ShortCurveTolerance Then
                    ' The wall-by-wall string follows the same two-marker and tolerance rules
                    ' as the front.
                    Dim BackWallPnt2 As New XYZ(BackWallRowStartX, BackWallY + DimLine2, 0)
                    Dim BackWallPnt3 As New XYZ(BackWallRowEndX, BackWallY + DimLine2, 0)
                    Dim BackWallLn1 As Line = Line.CreateBound(BackWallPnt2, BackWallPnt3)
                    ' Every back tick reference goes into this string, drawn DimLine2 above the
                    ' baseline.
                    doc.Create.NewDimension(vp, BackWallLn1, BackWallRefAry1, vwm.AutoDimWallType)
                End If
                Dim BackWallRefAry2 As New ReferenceArray
                ' The overall back string keeps only the first and last ticks.
                BackWallRefAry2.Append(BackWallRefAry1(0))
                BackWallRefAry2.Append(BackWallRefAry1(BackWallRefAry1.Size - 1))
                ' This string is drawn for two markers as well, DimLine3 above the baseline.
                If BackWallRowEndX - BackWallRowStartX > doc.Application.ShortCurveTolerance Then
                    Dim BackWallPnt4 As New XYZ(BackWallRowStartX, BackWallY + DimLine3, 0)
                    Dim BackWallPnt5 As New XYZ(BackWallRowEndX, BackWallY + DimLine3, 0)
                    Dim BackWallLn2 As Line = Line.CreateBound(BackWallPnt4, BackWallPnt5)
                    doc.Create.NewDimension(vp, BackWallLn2, BackWallRefAry2, vwm.AutoDimWallType)
                End If
                ' Back openings need at least two distinct wall ticks, for the same reason as on
                ' the front.
                If (BackOpeningAdms.Count > 0 Or BackWallExtOpeningAdms.Count > 0) AndAlso BackWallRefAry1.Size > 1 Then
                    Dim RefMerge As New List(Of DetailCurve)
                    For Each Rf As Reference In BackWallRefAry1
                        Dim dc As DetailCurve = doc.GetElement(Rf)
                        RefMerge.Add(dc)
                    Next
                    ' Back ticks sorted by start X give the bay bounds.
                    Dim opRef1 = (From crv As DetailCurve In RefMerge
                              Order By crv.GeometryCurve.GetEndPoint(0).X).ToList
                    Dim RefMerge2 As New List(Of DetailCurve)
                    For Each BackOpeningAdm As AutoDimModel In BackOpeningAdms
                        Dim p As XYZ = BackOpeningAdm.xyz
                        ' Back opening ticks point -Y and are lineLayer1 long, matching the wall
                        ' ticks on this side.
                        Dim p1 As New XYZ(p.X, p.Y - lineLayer1, p.Z)
                        Dim dcLn As Line = Line.CreateBound(p, p1)
                        Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, dcLn)
                        If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                        RefMerge2.Add(dc)
                    Next
                    Dim opRef2 = (From crv As DetailCurve In RefMerge2
                            Order By crv.GeometryCurve.GetEndPoint(0).X).ToList
                    ' The same bay walk as the front, run along X with the back lists.
                    Dim opRefAr1 As New List(Of ReferenceArray)
                    ' i tracks the near tick of the current back bay.
                    Dim i As Integer = 0
                    Do
                        Dim refary As New ReferenceArray
                        Do
                            Dim crvSt As DetailCurve = opRef1(i)
                            Dim crvEn As DetailCurve = opRef1(i + 1)
                            ' Only opening ticks strictly between the bay's two wall ticks by X
                            ' are collected.
                            Dim crv1Lst As IEnumerable(Of DetailCurve) = RefMerge2.Where(Function(dc) dc.GeometryCurve.GetEndPoint(0).X > crvSt.GeometryCurve.GetEndPoint(0).X And dc.GeometryCurve.GetEndPoint(0).X < crvEn.GeometryCurve.GetEndPoint(0).X)
                            Dim extOADs As New List(Of ExtOpeningAutoDimCond)
                            For Each extOAD As ExtOpeningAutoDimCond In BackWallExtOpeningAdms
                                Dim lp As LocationPoint = extOAD.ExtOpeningAutoDim.Elem.Location
                                ' Back exterior openings are assigned to a bay by their location
                                ' X, with strict bounds.
                                If lp.Point.X > crvSt.GeometryCurve.GetEndPoint(0).X And lp.Point.X < crvEn.GeometryCurve.GetEndPoint(0).X Then
                                    extOADs.Add(extOAD)
                                End If
                            Next
                            If crv1Lst.Count > 0 Or extOADs.Count > 0 Then
                                ' The near tick is added only at the start of a string.
                                If refary.Size < 1 Then refary.Append(crvSt.GeometryCurve.Reference)
                                For Each dtCrv As DetailCurve In crv1Lst
                                    refary.Append(dtCrv.GeometryCurve.Reference)
                                Next
                                Dim opts As New Options
                                opts.IncludeNonVisibleObjects = True
                                opts.ComputeReferences = True
                                opts.View = vp
                                Dim rfLst As New List(Of Reference)
                                For Each extOAD As ExtOpeningAutoDimCond In extOADs
                                    Dim el As Element = extOAD.ExtOpeningAutoDim.Elem
                                    Dim stringSurfaceId As String = ""
                                    For Each g As GeometryObject In el.Geometry(opts)
                                        Select Case True
                                            Case TypeOf g Is GeometryInstance
                                                Dim gi As GeometryInstance = g
                                                For Each gii As GeometryObject In gi.GetInstanceGeometry
                                                    Select Case True
                                                        Case TypeOf gii Is Line
                                                            Dim l As Line = gii
                                                            If Not l.Reference Is Nothing Then
                                                                Dim s1 As String = l.Reference.ConvertToStableRepresentation(doc)
                                                                Dim p1 As Integer = s1.IndexOf(":")
                                                                stringSurfaceId = s1.Substring(0, p1)
                                                                ' Leaves the inner geometry loop once a line with a
                                                                ' reference is found.
                                                                Exit For
                                                            End If
                                                    End Select
                                                Next
                                        End Select
                                    Next
                                    If extOAD.DimCenter Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":1:SURFACE")
                                        ' Centre, left and right references are appended in that
                                        ' order when their flags are set.
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimLeft Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":0:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimRight Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":2:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                Next
                                ' The far tick closes the bay and serves as the start of the next
                                ' bay if that bay is busy.
                                refary.Append(crvEn.GeometryCurve.Reference)
                                i += 1
                                If i = opRef1.Count - 1 Then Exit Do
                            Else
                                i += 1
                                ' An empty back bay ends the current string. If it was the last
                                ' bay, the walk ends as well.
                                If i = opRef1.Count - 1 Then Exit Do
                                Exit Do
                            End If
                        Loop
                        ' Strings with fewer than two references are dropped.
                        If refary.Size > 1 Then opRefAr1.Add(refary)
                        If i = opRef1.Count - 1 Then Exit Do
                    Loop
                    If BackWallRowEndX - BackWallRowStartX > doc.Application.ShortCurveTolerance Then
                        ' The back opening strings go at DimLine1 above the baseline.
                        Dim p1 As New XYZ(BackWallRowStartX, BackWallY + DimLine1, 0)
                        Dim p2 As New XYZ(BackWallRowEndX, BackWallY + DimLine1, 0)
                        Dim l As Line = Line.CreateBound(p1, p2)
                        For Each refary1 As ReferenceArray In opRefAr1
                            ' Each run of busy back bays gets one dimension, and all of them share
                            ' one line.
                            doc.Create.NewDimension(vp, l, refary1, vwm.AutoDimOpeningType)
                        Next
                    End If
                End If
            End If

            'Left
            Dim LeftWallAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsWall And adm.IsLeft Order By Math.Round(adm.xyz.Y, 6) Ascending, adm.xyz.X Ascending).ToList
            ' Left wall markers sort by Y rounded to six places, then by ascending X. Among
            ' markers sharing a Y, the lowest X, nearest the left strings, keeps the tick.
            If LeftWallAdms.Count > 1 Then
                ' Left opening markers are sorted by Y, the axis the left strings measure along.
                Dim LeftOpeningAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsOpening And adm.IsLeft Order By adm.xyz.Y).ToList
                ' The left offset and spacing come from their own settings and are converted from
                ' inches to feet.
                Dim DimOffset As Double = vwm.AutoDimSpacing.LeftOffset / 12
                Dim DimSpacing As Double = vwm.AutoDimSpacing.LeftSpacing / 12
                Dim DimLine1, DimLine2, DimLine3 As Double
                ' The row layout rules match the front, and the offsets are applied toward -X
                ' here.
                If LeftOpeningAdms.Count > 0 Or LeftWallExtOpeningAdms.Count > 0 Then
                    DimLine1 = DimOffset
                    If LeftWallAdms.Count > 2 Then
                        DimLine2 = DimLine1 + DimSpacing
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimLine1 + DimSpacing
                    End If
                Else
                    If LeftWallAdms.Count > 2 Then
                        DimLine2 = DimOffset
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimOffset
                    End If
                End If
                Dim LeftWallRefAry1 As New ReferenceArray
                For Each LeftWallAdm As AutoDimModel In LeftWallAdms
                    Dim p As XYZ = LeftWallAdm.xyz
                    ' The tick points +X, away from the left strings.
                    Dim p1 As New XYZ(p.X + lineLayer2, p.Y, p.Z)
                    If LeftWallRefAry1.Size > 0 Then
                        ' The last tick's start Y is compared, because left ticks are spaced along
                        ' Y.
                        Dim dc1 As DetailCurve = doc.GetElement(LeftWallRefAry1(LeftWallRefAry1.Size - 1))
                        Dim xyz1 As New XYZ(0, dc1.GeometryCurve.GetEndPoint(0).Y, 0)
                        Dim xyz2 As New XYZ(0, p.Y, 0)
                        ' Example: markers at Y 8.0, X 0 and Y 8.0, X 0.3 leave one tick, at X 0.
                        If xyz1.IsAlmostEqualTo(xyz2) Then Continue For
                    End If
                    Dim l1 As Line = Line.CreateBound(p, p1)
                    Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, l1)
                    If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                    LeftWallRefAry1.Append(dc.GeometryCurve.Reference)
                Next
                Dim LeftWallRowStartY As Double = LeftWallAdms(0).xyz.Y
                ' The row extent runs along Y here, from the lowest to the highest marker Y.
                Dim LeftWallRowEndY As Double = LeftWallAdms(LeftWallAdms.Count - 1).xyz.Y
                ' The left baseline is the lowest X among wall markers, left opening markers
                ' and left exterior openings, and the strings sit at -X of it.
                Dim LeftWallX As Double = (From adm As AutoDimModel In LeftWallAdms Order By adm.xyz.X).ElementAtOrDefault(0).xyz.X
                If LeftOpeningAdms.Count > 0 Then
                    Dim LeftOpeningWallX As Double = (From adm As AutoDimModel In LeftOpeningAdms Order By adm.xyz.X).ElementAtOrDefault(0).xyz.X
                    ' A left opening marker further toward -X than every wall marker moves the
                    ' baseline out.
                    If LeftOpeningWallX < LeftWallX Then LeftWallX = LeftOpeningWallX
                End If
                If LeftWallExtOpeningAdms.Count > 0 Then
                    For Each extCond As ExtOpeningAutoDimCond In LeftWallExtOpeningAdms
                        Dim lp As LocationPoint = extCond.ExtOpeningAutoDim.Elem.Location
                        ' Exterior openings on the left can move the baseline further toward -X,
                        ' by their location X.
                        If lp.Point.X < LeftWallX Then LeftWallX = lp.Point.X
                    Next
                End If
                ' The wall-by-wall string follows the same two-marker and tolerance rules,
                ' measured along Y.
                If LeftWallAdms.Count <> 2 AndAlso LeftWallRowEndY - LeftWallRowStartY > doc.Application.ShortCurveTolerance Then
                    Dim LeftWallPnt2 As New XYZ(LeftWallX - DimLine2, LeftWallRowStartY, 0)
                    Dim LeftWallPnt3 As New XYZ(LeftWallX - DimLine2, LeftWallRowEndY, 0)
                    Dim LeftWallLn1 As Line = Line.CreateBound(LeftWallPnt2, LeftWallPnt3)
                    ' Every left tick reference goes into this string, on a vertical line DimLine2
                    ' to the -X side of the baseline.
                    doc.Create.NewDimension(vp, LeftWallLn1, LeftWallRefAry1, vwm.AutoDimWallType)
                End If
                Dim LeftWallRefAry2 As New ReferenceArray
                ' The overall left string uses the first and last left ticks only.
                LeftWallRefAry2.Append(LeftWallRefAry1(0))
                LeftWallRefAry2.Append(LeftWallRefAry1(LeftWallRefAry1.Size - 1))
                ' This string is drawn whenever the Y extent exceeds the tolerance, including the
                ' two-marker case.
                If LeftWallRowEndY - LeftWallRowStartY > doc.Application.ShortCurveTolerance Then
                    Dim LeftWallPnt4 As New XYZ(LeftWallX - DimLine3, LeftWallRowStartY, 0)
                    Dim LeftWallPnt5 As New XYZ(LeftWallX - DimLine3, LeftWallRowEndY, 0)
                    Dim LeftWallLn2 As Line = Line.CreateBound(LeftWallPnt4, LeftWallPnt5)
                    doc.Create.NewDimension(vp, LeftWallLn2, LeftWallRefAry2, vwm.AutoDimWallType)
                End If
                ' Left openings need at least two distinct wall ticks to form a bay.
                If (LeftOpeningAdms.Count > 0 Or LeftWallExtOpeningAdms.Count > 0) AndAlso LeftWallRefAry1.Size > 1 Then
                    Dim RefMerge As New List(Of DetailCurve)
                    For Each Rf As Reference In LeftWallRefAry1
                        Dim dc As DetailCurve = doc.GetElement(Rf)
                        RefMerge.Add(dc)
                    Next
                    ' Left ticks sorted by start Y give the bay bounds along Y.
                    Dim opRef1 = (From crv As DetailCurve In RefMerge
                              Order By crv.GeometryCurve.GetEndPoint(0).Y).ToList
                    Dim RefMerge2 As New List(Of DetailCurve)
                    For Each LeftOpeningAdm As AutoDimModel In LeftOpeningAdms
                        Dim p As XYZ = LeftOpeningAdm.xyz
                        ' Left opening ticks run +X, matching the left wall ticks.
                        Dim p1 As New XYZ(p.X + lineLayer1, p.Y, p.Z)
                        Dim dcLn As Line = Line.CreateBound(p, p1)
                        Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, dcLn)
                        If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                        RefMerge2.Add(dc)
                    Next
                    Dim opRef2 = (From crv As DetailCurve In RefMerge2
                            Order By crv.GeometryCurve.GetEndPoint(0).Y).ToList
                    ' The same bay walk, run along Y with the left lists.
                    Dim opRefAr1 As New List(Of ReferenceArray)
                    Dim i As Integer = 0
                    Do
                        Dim refary As New ReferenceArray
                        Do
                            Dim crvSt As DetailCurve = opRef1(i)
                            Dim crvEn As DetailCurve = opRef1(i + 1)
                            ' Only opening ticks strictly between two wall ticks by Y join the
                            ' bay.
                            Dim crv1Lst As IEnumerable(Of DetailCurve) = RefMerge2.Where(Function(dc) dc.GeometryCurve.GetEndPoint(0).Y > crvSt.GeometryCurve.GetEndPoint(0).Y And dc.GeometryCurve.GetEndPoint(0).Y < crvEn.GeometryCurve.GetEndPoint(0).Y)
                            Dim extOADs As New List(Of ExtOpeningAutoDimCond)
                            For Each extOAD As ExtOpeningAutoDimCond In LeftWallExtOpeningAdms
                                Dim lp As LocationPoint = extOAD.ExtOpeningAutoDim.Elem.Location
                                ' Left exterior openings are assigned to a bay by their location
                                ' Y.
                                If lp.Point.Y > crvSt.GeometryCurve.GetEndPoint(0).Y And lp.Point.Y < crvEn.GeometryCurve.GetEndPoint(0).Y Then
                                    extOADs.Add(extOAD)
                                End If
                            Next
                            If crv1Lst.Count > 0 Or extOADs.Count > 0 Then
                                ' The near tick is added only for the first busy bay of a string.
                                If refary.Size < 1 Then refary.Append(crvSt.GeometryCurve.Reference)
                                For Each dtCrv As DetailCurve In crv1Lst
                                    refary.Append(dtCrv.GeometryCurve.Reference)
                                Next
                                Dim opts As New Options
                                opts.IncludeNonVisibleObjects = True
                                opts.ComputeReferences = True
                                opts.View = vp
                                Dim rfLst As New List(Of Reference)
                                For Each extOAD As ExtOpeningAutoDimCond In extOADs
                                    Dim el As Element = extOAD.ExtOpeningAutoDim.Elem
                                    Dim stringSurfaceId As String = ""
                                    For Each g As GeometryObject In el.Geometry(opts)
                                        Select Case True
                                            Case TypeOf g Is GeometryInstance
                                                Dim gi As GeometryInstance = g
                                                For Each gii As GeometryObject In gi.GetInstanceGeometry
                                                    Select Case True
                                                        Case TypeOf gii Is Line
                                                            Dim l As Line = gii
                                                            If Not l.Reference Is Nothing Then
                                                                Dim s1 As String = l.Reference.ConvertToStableRepresentation(doc)
                                                                Dim p1 As Integer = s1.IndexOf(":")
                                                                stringSurfaceId = s1.Substring(0, p1)
                                                                Exit For
                                                            End If
                                                    End Select
                                                Next
                                        End Select
                                    Next
                                    ' The centre, left and right references are built as on the
                                    ' front, from the element's UniqueId and the token found
                                    ' above.
                                    If extOAD.DimCenter Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":1:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimLeft Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":0:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimRight Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":2:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                Next
                                ' The far tick closes the bay and is shared with the next busy
                                ' bay.
                                refary.Append(crvEn.GeometryCurve.Reference)
                                i += 1
                                If i = opRef1.Count - 1 Then Exit Do
                            Else
                                i += 1
                                ' An empty left bay closes the current string.
                                If i = opRef1.Count - 1 Then Exit Do
                                Exit Do
                            End If
                        Loop
                        ' A left string needs at least two references to become a dimension.
                        If refary.Size > 1 Then opRefAr1.Add(refary)
                        If i = opRef1.Count - 1 Then Exit Do
                    Loop
                    If LeftWallRowEndY - LeftWallRowStartY > doc.Application.ShortCurveTolerance Then
                        ' The left opening strings go at DimLine1 to the -X side.
                        Dim p1 As New XYZ(LeftWallX - DimLine1, LeftWallRowStartY, 0)
                        Dim p2 As New XYZ(LeftWallX - DimLine1, LeftWallRowEndY, 0)
                        ' The vertical line spans the full Y extent at DimLine1, and all left
                        ' opening strings share it.
                        Dim l As Line = Line.CreateBound(p1, p2)
                        For Each refary1 As ReferenceArray In opRefAr1
                            doc.Create.NewDimension(vp, l, refary1, vwm.AutoDimOpeningType)
                        Next
                    End If
                End If
            End If

            'Right
            Dim RightWallAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsWall And adm.IsRight Order By Math.Round(adm.xyz.Y, 6) Ascending, -adm.xyz.X).ToList
            ' Right wall markers sort by rounded Y, then by descending X. Among markers sharing a
            ' Y, the highest X, nearest the right strings, keeps the tick.
            If RightWallAdms.Count > 1 Then
                ' Right opening markers are sorted by Y for the row layout, the baseline and the
                ' opening ticks.
                Dim RightOpeningAdms As List(Of AutoDimModel) = (From adm As AutoDimModel In adms Where adm.IsOpening And adm.IsRight Order By adm.xyz.Y).ToList
                ' The right offset and spacing come from their own settings and are converted from
                ' inches to feet.
                Dim DimOffset As Double = vwm.AutoDimSpacing.RightOffset / 12
                Dim DimSpacing As Double = vwm.AutoDimSpacing.RightSpacing / 12
                Dim DimLine1, DimLine2, DimLine3 As Double
                ' The row layout rules match the front, and the offsets are applied toward +X
                ' here.
                If RightOpeningAdms.Count > 0 Or RightWallExtOpeningAdms.Count > 0 Then
                    DimLine1 = DimOffset
                    If RightWallAdms.Count > 2 Then
                        DimLine2 = DimLine1 + DimSpacing
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimLine1 + DimSpacing
                    End If
                Else
                    If RightWallAdms.Count > 2 Then
                        DimLine2 = DimOffset
                        DimLine3 = DimLine2 + DimSpacing
                    Else
                        DimLine3 = DimOffset
                    End If
                End If
                ' Holds right ticks for distinct Y values only, in marker order.
                Dim RightWallRefAry1 As New ReferenceArray
                For Each RightWallAdm As AutoDimModel In RightWallAdms
                    Dim p As XYZ = RightWallAdm.xyz
                    ' The tick points -X, away from the right strings.
                    Dim p1 As New XYZ(p.X - lineLayer2, p.Y, p.Z)
                    If RightWallRefAry1.Size > 0 Then
                        Dim dc1 As DetailCurve = doc.GetElement(RightWallRefAry1(RightWallRefAry1.Size - 1))
                        Dim xyz1 As New XYZ(0, dc1.GeometryCurve.GetEndPoint(0).Y, 0)
                        Dim xyz2 As New XYZ(0, p.Y, 0)
                        ' Example: markers at Y 3.0, X 40 and Y 3.0, X 39.7 leave one tick, at X
                        ' 40.
                        If xyz1.IsAlmostEqualTo(xyz2) Then Continue For
                    End If
                    Dim l1 As Line = Line.CreateBound(p, p1)
                    Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, l1)
                    If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                    RightWallRefAry1.Append(dc.GeometryCurve.Reference)
                Next
                Dim RightWallRowStartY As Double = RightWallAdms(0).xyz.Y
                ' The row extent runs along Y, from the lowest to the highest marker Y.
                Dim RightWallRowEndY As Double = RightWallAdms(RightWallAdms.Count - 1).xyz.Y
                ' The right baseline is the highest X among wall markers, right opening
                ' markers and right exterior openings, and the strings sit at +X of it.
                Dim RightWallX As Double = (From adm As AutoDimModel In RightWallAdms Order By adm.xyz.X Descending).ElementAtOrDefault(0).xyz.X
                If RightOpeningAdms.Count > 0 Then
                    Dim RightOpeningWallX As Double = (From adm As AutoDimModel In RightOpeningAdms Order By adm.xyz.X Descending).ElementAtOrDefault(0).xyz.X
                    ' A right opening marker further toward +X than every wall marker moves the
                    ' baseline out.
                    If RightOpeningWallX > RightWallX Then RightWallX = RightOpeningWallX
                End If
                If RightWallExtOpeningAdms.Count > 0 Then
                    For Each extCond As ExtOpeningAutoDimCond In RightWallExtOpeningAdms
                        Dim lp As LocationPoint = extCond.ExtOpeningAutoDim.Elem.Location
                        ' Exterior openings on the right can move the baseline further toward +X,
                        ' by their location X.
                        If lp.Point.X > RightWallX Then RightWallX = lp.Point.X
                    Next
                End If
                ' The wall-by-wall string follows the same two-marker and tolerance rules,
                ' measured along Y.
                If RightWallAdms.Count <> 2 AndAlso RightWallRowEndY - RightWallRowStartY > doc.Application.ShortCurveTolerance Then
                    Dim RightWallPnt2 As New XYZ(RightWallX + DimLine2, RightWallRowStartY, 0)
                    Dim RightWallPnt3 As New XYZ(RightWallX + DimLine2, RightWallRowEndY, 0)
                    Dim RightWallLn1 As Line = Line.CreateBound(RightWallPnt2, RightWallPnt3)
                    ' Every right tick reference goes into this string, DimLine2 to the +X side of
                    ' the baseline.
                    doc.Create.NewDimension(vp, RightWallLn1, RightWallRefAry1, vwm.AutoDimWallType)
                End If
                Dim RightWallRefAry2 As New ReferenceArray
                ' The overall right string uses the first and last right ticks only.
                RightWallRefAry2.Append(RightWallRefAry1(0))
                RightWallRefAry2.Append(RightWallRefAry1(RightWallRefAry1.Size - 1))
                ' This string is drawn for two markers as well, DimLine3 to the +X side of the
                ' baseline.
                If RightWallRowEndY - RightWallRowStartY > doc.Application.ShortCurveTolerance Then
                    Dim RightWallPnt4 As New XYZ(RightWallX + DimLine3, RightWallRowStartY, 0)
                    Dim RightWallPnt5 As New XYZ(RightWallX + DimLine3, RightWallRowEndY, 0)
                    Dim RightWallLn2 As Line = Line.CreateBound(RightWallPnt4, RightWallPnt5)
                    doc.Create.NewDimension(vp, RightWallLn2, RightWallRefAry2, vwm.AutoDimWallType)
                End If
                ' Right openings need at least two distinct wall ticks to form a bay.
                If (RightOpeningAdms.Count > 0 Or RightWallExtOpeningAdms.Count > 0) AndAlso RightWallRefAry1.Size > 1 Then
                    Dim RefMerge As New List(Of DetailCurve)
                    For Each Rf As Reference In RightWallRefAry1
                        Dim dc As DetailCurve = doc.GetElement(Rf)
                        RefMerge.Add(dc)
                    Next
                    ' Right ticks sorted by start Y give the bay bounds along Y.
                    Dim opRef1 = (From crv As DetailCurve In RefMerge
                              Order By crv.GeometryCurve.GetEndPoint(0).Y).ToList
                    Dim RefMerge2 As New List(Of DetailCurve)
                    For Each RightOpeningAdm As AutoDimModel In RightOpeningAdms
                        Dim p As XYZ = RightOpeningAdm.xyz
                        ' Right opening ticks point -X, matching the right wall ticks.
                        Dim p1 As New XYZ(p.X - lineLayer1, p.Y, p.Z)
                        Dim dcLn As Line = Line.CreateBound(p, p1)
                        Dim dc As DetailCurve = doc.Create.NewDetailCurve(vp, dcLn)
                        If Not TickMarkLineStyle Is Nothing Then dc.LineStyle = TickMarkLineStyle
                        RefMerge2.Add(dc)
                    Next
                    Dim opRef2 = (From crv As DetailCurve In RefMerge2
                            Order By crv.GeometryCurve.GetEndPoint(0).Y).ToList
                    ' The same bay walk, run along Y with the right lists.
                    Dim opRefAr1 As New List(Of ReferenceArray)
                    ' i tracks the near tick of the current right bay.
                    Dim i As Integer = 0
                    Do
                        Dim refary As New ReferenceArray
                        Do
                            Dim crvSt As DetailCurve = opRef1(i)
                            Dim crvEn As DetailCurve = opRef1(i + 1)
                            ' Only opening ticks strictly between the bay's wall ticks by Y are
                            ' collected.
                            Dim crv1Lst As IEnumerable(Of DetailCurve) = RefMerge2.Where(Function(dc) dc.GeometryCurve.GetEndPoint(0).Y > crvSt.GeometryCurve.GetEndPoint(0).Y And dc.GeometryCurve.GetEndPoint(0).Y < crvEn.GeometryCurve.GetEndPoint(0).Y)
                            Dim extOADs As New List(Of ExtOpeningAutoDimCond)
                            For Each extOAD As ExtOpeningAutoDimCond In RightWallExtOpeningAdms
                                Dim lp As LocationPoint = extOAD.ExtOpeningAutoDim.Elem.Location
                                ' Right exterior openings are assigned to a bay by their location
                                ' Y, with strict bounds.
                                If lp.Point.Y > crvSt.GeometryCurve.GetEndPoint(0).Y And lp.Point.Y < crvEn.GeometryCurve.GetEndPoint(0).Y Then
                                    extOADs.Add(extOAD)
                                End If
                            Next
                            If crv1Lst.Count > 0 Or extOADs.Count > 0 Then
                                ' The near tick is added only at the start of a string.
                                If refary.Size < 1 Then refary.Append(crvSt.GeometryCurve.Reference)
                                For Each dtCrv As DetailCurve In crv1Lst
                                    refary.Append(dtCrv.GeometryCurve.Reference)
                                Next
                                Dim opts As New Options
                                opts.IncludeNonVisibleObjects = True
                                opts.ComputeReferences = True
                                opts.View = vp
                                Dim rfLst As New List(Of Reference)
                                For Each extOAD As ExtOpeningAutoDimCond In extOADs
                                    Dim el As Element = extOAD.ExtOpeningAutoDim.Elem
                                    Dim stringSurfaceId As String = ""
                                    For Each g As GeometryObject In el.Geometry(opts)
                                        Select Case True
                                            Case TypeOf g Is GeometryInstance
                                                Dim gi As GeometryInstance = g
                                                For Each gii As GeometryObject In gi.GetInstanceGeometry
                                                    Select Case True
                                                        Case TypeOf gii Is Line
                                                            Dim l As Line = gii
                                                            If Not l.Reference Is Nothing Then
                                                                Dim s1 As String = l.Reference.ConvertToStableRepresentation(doc)
                                                                Dim p1 As Integer = s1.IndexOf(":")
                                                                stringSurfaceId = s1.Substring(0, p1)
                                                                Exit For
                                                            End If
                                                    End Select
                                                Next
                                        End Select
                                    Next
                                    ' The centre, left and right references are built and appended
                                    ' in the same order as on the other sides.
                                    If extOAD.DimCenter Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":1:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimLeft Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":0:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                    If extOAD.DimRight Then
                                        Dim link As String = String.Concat(el.UniqueId, ":0:INSTANCE:", stringSurfaceId, ":2:SURFACE")
                                        refary.Append(Reference.ParseFromStableRepresentation(doc, link))
                                    End If
                                Next
                                ' The far tick closes the bay and is shared with the next busy
                                ' bay.
                                refary.Append(crvEn.GeometryCurve.Reference)
                                i += 1
                                If i = opRef1.Count - 1 Then Exit Do
                            Else
                                i += 1
                                ' An empty right bay ends the current string. If it was the last
                                ' bay, the walk ends too.
                                If i = opRef1.Count - 1 Then Exit Do
                                Exit Do
                            End If
                        Loop
                        ' Strings with fewer than two references are dropped before any dimension
                        ' is created.
                        If refary.Size > 1 Then opRefAr1.Add(refary)
                        If i = opRef1.Count - 1 Then Exit Do
                    Loop
                    If RightWallRowEndY - RightWallRowStartY > doc.Application.ShortCurveTolerance Then
                        ' The right opening strings go at DimLine1 to the +X side.
                        Dim p1 As New XYZ(RightWallX + DimLine1, RightWallRowStartY, 0)
                        Dim p2 As New XYZ(RightWallX + DimLine1, RightWallRowEndY, 0)
                        Dim l As Line = Line.CreateBound(p1, p2)
                        For Each refary1 As ReferenceArray In opRefAr1
                            ' Each run of busy right bays gets one dimension in the opening type,
                            ' on the shared DimLine1 line.
                            doc.Create.NewDimension(vp, l, refary1, vwm.AutoDimOpeningType)
                        Next
                    End If
                End If
            End If
        Next

    End Sub

#End Region

End Module
