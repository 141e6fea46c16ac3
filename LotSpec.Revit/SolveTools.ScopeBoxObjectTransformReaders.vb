' Reads option data stored on Revit elements through Extensible Storage schemas and turns it into
' in-memory option objects: scope box options with their conditions, object options, transform
' options and extended opening auto-dimension options. Scope box options come from
' GetScopeBoxOptions or GetScopeBoxOptionForEdit. GetScopeBoxOptionViews then fills each option's
' views, bounding box and area, and GetScopeBoxOptElems depends on those views and that box to
' gather contained elements, so it must run after the views step. Pairs of reference planes are
' turned into points by intersecting their lines. Most readers take an optional view that
' restricts the collector to elements in that view.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports CGVisions.Revit.XRAY
Imports LotSpec.Common.Tools
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.ProjectTools

Partial Public Module SolveTools

#Region "Scope Box Options"

    ''' <summary>
    ''' Returns every element in the OST_CLines category whose parameter, selected by a raw enum
    ''' value, holds the given scope box id. If no element matches, the list is empty.
    ''' </summary>
    Public Function GetScopeBoxPlanes(ByVal doc As Document, ByVal ScopeBoxId As ElementId) As List(Of Element)

        ' read all reference planes that are within scope box
        Dim listPlanes As List(Of Element)

        ' The integer is cast straight to BuiltInParameter, and its ElementId identifies the
        ' parameter that the rule compares against ScopeBoxId.
        Dim enumBip As BuiltInParameter = CType(-1012201, BuiltInParameter)
        Dim ParamId As ElementId = New ElementId(enumBip)
        Dim ParamValueProvider As ParameterValueProvider = New ParameterValueProvider(ParamId)

        Dim filterRule As FilterRule
        Dim evaluator As FilterNumericRuleEvaluator = New FilterNumericEquals()
        Dim ruleValue As ElementId = ScopeBoxId
        filterRule = New FilterElementIdRule(ParamValueProvider, evaluator, ruleValue)

        Dim aFilter As ElementParameterFilter = New ElementParameterFilter(filterRule)

        Dim Collector As New FilteredElementCollector(doc)
        ' OfCategory and WherePasses narrow this same collector, so ToList sees both the category
        ' filter and the parameter filter.
        Collector.OfCategory(BuiltInCategory.OST_CLines).WherePasses(aFilter)
        listPlanes = Collector.ToList

        Return listPlanes

    End Function

    ''' <summary>
    ''' Adds elements to each option's Elems list, working one plan view at a time. For each view
    ''' listed by at least one option, it walks the view's non-type elements, skips several kinds,
    ''' and keeps those whose view bounding box lies strictly inside the option's bb in X and Y. Z
    ''' is not compared.
    ''' </summary>
    Public Sub GetScopeBoxOptElems(ByVal doc As Document, ByVal sbos As List(Of ScopeBoxOpt))

        Dim solveViewSchema As Schema = MySchemas.SolveViewSchema
        ' Plan views whose names start with "Design for" are left out. The same rule is applied in
        ' GetScopeBoxOptionViews.
        Dim Views As List(Of ViewPlan) = (From vp As Element In (New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).ToElements)).Cast(Of ViewPlan).Where(Function(v) Not v.Name.StartsWith("Design for")).ToList

        For Each v As ViewPlan In Views

            ' Stays True unless some option lists this view. Views that no option lists are
            ' skipped before any collector is built for them.
            Dim NotThisView As Boolean = True

            For Each sbo As ScopeBoxOpt In sbos

                If sbo.Views.Where(Function(x) x.Id = v.Id).ToList.Count > 0 Then

                    NotThisView = False
                    Exit For

                End If

            Next

            If NotThisView Then Continue For

            Dim collector As New FilteredElementCollector(doc, v.Id)
            collector.WhereElementIsNotElementType()

            For Each elem As Element In collector

                If Not elem.IsValidObject Then Continue For

                ' Rooms, MEP systems, reference points and base points are excluded, so they never
                ' enter an option's element list.
                If TypeOf elem Is Architecture.Room Then Continue For
                If TypeOf elem Is Mechanical.MechanicalSystem Then Continue For
                If TypeOf elem Is Plumbing.PipingSystem Then Continue For
                If TypeOf elem Is Electrical.ElectricalSystem Then Continue For
                If TypeOf elem Is ReferencePoint Then Continue For
                If TypeOf elem Is BasePoint Then Continue For

                ' Members of a stacked wall are skipped. The stacked wall itself still goes
                ' through the checks below.
                If TypeOf elem Is Wall Then
                    If TryCast(elem, Wall).IsStackedWallMember Then
                        Continue For
                    End If
                End If

                If Not elem.Category Is Nothing AndAlso elem.Category.Id.IntegerValue = BuiltInCategory.OST_Cameras Then Continue For

                If elem.GroupId <> ElementId.InvalidElementId Then Continue For   ' currently group type is not supported

                ' The bounding box is taken as the element appears in view v, so the same element
                ' can give different boxes in different views.
                Dim BB As BoundingBoxXYZ = elem.get_BoundingBox(v)

                ' for some families bb is nothing?
                If BB Is Nothing Then Continue For

                For Each sbo As ScopeBoxOpt In sbos

                    ' An option gets its bb only when its scope box had a bounding box in some
                    ' view, so options without one cannot collect elements.
                    If sbo.bb Is Nothing Then Continue For

                    ' test if the view is within scope box. Do it only once
                    If sbo.Views.Where(Function(x) x.Id = v.Id).Count < 1 Then Continue For

                    ' An element already added while scanning an earlier view is not added again
                    ' to the same option.
                    If sbo.Elems.Where(Function(x) x.Id = elem.Id).Count < 1 Then

                        ' All comparisons are strict. With sbo.bb from X 0 to 10, an element
                        ' spanning X 0 to 4 is rejected because 0 > 0 is false, while one spanning
                        ' X 1 to 4 is accepted if Y also fits.
                        If BB.Min.X > sbo.bb.Min.X AndAlso _
                            BB.Max.X < sbo.bb.Max.X AndAlso _
                            BB.Min.Y > sbo.bb.Min.Y AndAlso _
                            BB.Max.Y < sbo.bb.Max.Y Then
                            sbo.Elems.Add(elem)
                        End If

                    End If

                Next

            Next

        Next

    End Sub

    ''' <summary>
    ''' Builds an ObjectOpt for each non-type element, in the document or in view v, that carries a
    ''' valid object option entity. Returns an empty list when none do.
    ''' </summary>
    Public Function GetObjectOptions(ByVal doc As Document, Optional ByVal v As View = Nothing) As List(Of ObjectOpt)

        Dim objOptSchema As Schema = MySchemas.ObjectOptionSchema

        Dim objOpts As New List(Of ObjectOpt)

        Dim collector As FilteredElementCollector

        If v Is Nothing Then
            collector = New FilteredElementCollector(doc)
        Else
            collector = New FilteredElementCollector(doc, v.Id)
        End If

        collector.WhereElementIsNotElementType

        ' The Where is lazy, so GetEntity runs for each element as the loop below walks the
        ' collector.
        Dim elems As IEnumerable(Of Element) = collector.Where(Function(x) x.GetEntity(objOptSchema).IsValid)

        For Each elem As Element In elems
            objOpts.Add(GetObjectOption(elem))
        Next

        Return objOpts

    End Function

    ''' <summary>
    ''' Always returns an ObjectOpt with Elem set. Rule is read only when the element has a valid
    ''' entity and otherwise keeps its default.
    ''' </summary>
    Public Function GetObjectOption(ByVal elem As Element) As ObjectOpt

        Dim objOptSchema As Schema = MySchemas.ObjectOptionSchema
        Dim objOpt As New ObjectOpt

        objOpt.Elem = elem
        If elem.GetEntity(objOptSchema).IsValid Then
            objOpt.Rule = elem.GetEntity(objOptSchema).Get(Of String)("Rule")
        End If

        Return objOpt

    End Function

    ''' <summary>
    ''' Builds a ScopeBoxOpt for each scope box (OST_VolumeOfInterest) that has a valid scope box
    ''' entity, with one condition for each stored condition entity. OptSels is only tested for
    ''' Nothing; when it is given, it switches on the OnlyTrue or OnlyFalse filter on checked
    ''' conditions.
    ''' </summary>
    Public Function GetScopeBoxOptions( _
        ByVal doc As Document, _
        Optional ByVal v As View = Nothing, _
        Optional ByVal OptSels As List(Of Common.Models.OptSel) = Nothing, _
        Optional ByVal OnlyTrue As Boolean = False, _
        Optional ByVal OnlyFalse As Boolean = False) As List(Of ScopeBoxOpt)

        Dim sbSchema As Schema = MySchemas.ScopeBoxOptionSchema

        Dim sbOpts As New List(Of ScopeBoxOpt)

        Dim collector As FilteredElementCollector

        If v Is Nothing Then
            collector = New FilteredElementCollector(doc)
        Else
            collector = New FilteredElementCollector(doc, v.Id)
        End If

        collector.OfCategory(BuiltInCategory.OST_VolumeOfInterest)

        Dim elems As IEnumerable(Of Element) = collector.Where(Function(x) x.GetEntity(sbSchema).IsValid)

        For Each elem As Element In elems

            Dim sbOpt As New ScopeBoxOpt
            With sbOpt
                .ScopeBox = elem
                .Conditions = New ObjectModel.ObservableCollection(Of ScopeBoxOptCond)
            End With

            For Each entCond As Entity In elem.GetEntity(sbSchema).Get(Of IList(Of Entity))("Conditions")

                ' Each condition is created with its parent option and an empty string.
                Dim cond As New ScopeBoxOptCond(sbOpt, "")
                cond.Rule = entCond.Get(Of String)("Rule")
                ' GetElement gives Nothing for an id that does not resolve, so a missing plane
                ' leaves the field Nothing, which the check below relies on.
                cond.FromPlane1 = CType(doc.GetElement(entCond.Get(Of ElementId)("FromPlane1")), ReferencePlane)
                cond.FromPlane2 = CType(doc.GetElement(entCond.Get(Of ElementId)("FromPlane2")), ReferencePlane)
                cond.ToPlane1 = CType(doc.GetElement(entCond.Get(Of ElementId)("ToPlane1")), ReferencePlane)
                cond.ToPlane2 = CType(doc.GetElement(entCond.Get(Of ElementId)("ToPlane2")), ReferencePlane)

                ' All four planes must be present. If any one is missing, the condition keeps its
                ' planes but neither Set flag is raised and no points are stored.
                If Not cond.FromPlane1 Is Nothing AndAlso _
                        Not cond.FromPlane2 Is Nothing AndAlso _
                        Not cond.ToPlane1 Is Nothing AndAlso _
                        Not cond.ToPlane2 Is Nothing Then

                    ' Each point is the intersection of the lines of a plane pair. A Nothing
                    ' result from either pair leaves the condition unset.
                    Dim pt As XYZ = GetIntersect(GetLineFromRefPlane(cond.FromPlane1), GetLineFromRefPlane(cond.FromPlane2))
                    Dim pt2 As XYZ = GetIntersect(GetLineFromRefPlane(cond.ToPlane1), GetLineFromRefPlane(cond.ToPlane2))

                    If Not pt Is Nothing AndAlso Not pt2 Is Nothing Then

                        cond.FromPlanesSet = True
                        cond.ToPlanesSet = True
                        cond.xyzFrom = pt
                        cond.xyzTo = pt2

                    End If

                End If

                sbOpt.Conditions.Add(cond)

            Next

            ' Lazy query over the conditions already added. Checked is read only when Count runs
            ' below.
            Dim conds As IEnumerable(Of ScopeBoxOptCond) = sbOpt.Conditions.Where(Function(x) x.Checked)

            ' OnlyTrue wins when both flags are set. Example: with OnlyTrue and two conditions of
            ' which one is checked, the option is kept; with OnlyFalse it would be dropped.
            ' Without OptSels, every option is added.
            If OnlyTrue AndAlso Not OptSels Is Nothing Then

                If conds.Count > 0 Then
                    sbOpts.Add(sbOpt)
                End If

            ElseIf OnlyFalse AndAlso Not OptSels Is Nothing Then

                If conds.Count < 1 Then
                    sbOpts.Add(sbOpt)
                End If

            Else

                sbOpts.Add(sbOpt)

            End If

        Next

        Return sbOpts

    End Function

    ''' <summary>
    ''' Goes through each plan view, except those named "Design for…", and records it on every
    ''' option whose scope box has a bounding box there. The list items are changed in place.
    ''' </summary>
    Public Sub GetScopeBoxOptionViews(ByVal doc As Document, ByRef ScopeBoxOpts As List(Of ScopeBoxOpt))

        Dim solveViewSchema As Schema = MySchemas.SolveViewSchema

        Dim Views As List(Of ViewPlan) = (From vp As Element In (New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).ToElements)).Cast(Of ViewPlan).Where(Function(v) Not v.Name.StartsWith("Design for")).ToList

        For Each v As ViewPlan In Views

            Dim cnt As Integer = 0

            For Each sbo As ScopeBoxOpt In ScopeBoxOpts

                Dim BB As BoundingBoxXYZ = sbo.ScopeBox.get_BoundingBox(v)

                ' for some families bb is nothing?
                If BB Is Nothing Then Continue For

                ' The first view that yields a box sets bb, and later views do not replace it.
                If sbo.bb Is Nothing Then
                    sbo.bb = BB
                End If

                ' Area is the plan-view footprint of the box. Example: X from 0 to 40 and Y from 0
                ' to 30 gives 40 × 30 = 1200 square internal units. A zero area is worked out
                ' again on each later view.
                If sbo.Area = 0 Then

                    Dim width As Double = BB.Max.X - BB.Min.X
                    Dim height As Double = BB.Max.Y - BB.Min.Y

                    sbo.Area = width * height

                End If

                sbo.Views.Add(v)
                cnt = cnt + 1

            Next

        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing when the element has no valid scope box entity. Unlike GetScopeBoxOptions,
    ''' each plane pair is handled on its own, so a condition can have only its from point or only
    ''' its to point set.
    ''' </summary>
    Public Function GetScopeBoxOptionForEdit(ByVal doc As Document, ByVal ScopeBoxElem As Element) As ScopeBoxOpt

        If Not ScopeBoxElem.GetEntity(MySchemas.ScopeBoxOptionSchema).IsValid Then Return Nothing

        Dim ScopeBoxOpt As New ScopeBoxOpt
        ScopeBoxOpt.ScopeBox = ScopeBoxElem
        ScopeBoxOpt.Conditions = New ObjectModel.ObservableCollection(Of ScopeBoxOptCond)
        For Each entCond As Entity In ScopeBoxElem.GetEntity(MySchemas.ScopeBoxOptionSchema).Get(Of IList(Of Entity))("Conditions")

            Dim con As New ScopeBoxOptCond(ScopeBoxOpt, "")
            con.Rule = entCond.Get(Of String)("Rule")
            con.FromPlane1 = CType(doc.GetElement(entCond.Get(Of ElementId)("FromPlane1")), ReferencePlane)
            con.FromPlane2 = CType(doc.GetElement(entCond.Get(Of ElementId)("FromPlane2")), ReferencePlane)
            con.ToPlane1 = CType(doc.GetElement(entCond.Get(Of ElementId)("ToPlane1")), ReferencePlane)
            con.ToPlane2 = CType(doc.GetElement(entCond.Get(Of ElementId)("ToPlane2")), ReferencePlane)

            ' If a pair's lines give no intersection, both planes of that pair are cleared. The
            ' dialog then shows that pair as unset, not as a broken one.
            If con.FromPlane1 IsNot Nothing AndAlso con.FromPlane2 IsNot Nothing Then

                Dim pt As XYZ = GetIntersect(GetLineFromRefPlane(con.FromPlane1), GetLineFromRefPlane(con.FromPlane2))

                If pt IsNot Nothing Then
                    con.FromPlanesSet = True
                    con.xyzFrom = pt
                Else
                    con.FromPlane1 = Nothing
                    con.FromPlane2 = Nothing
                End If

            End If

            If con.ToPlane1 IsNot Nothing AndAlso con.ToPlane2 IsNot Nothing Then

                Dim pt As XYZ = GetIntersect(GetLineFromRefPlane(con.ToPlane1), GetLineFromRefPlane(con.ToPlane2))

                If pt IsNot Nothing Then
                    con.ToPlanesSet = True
                    con.xyzTo = pt
                Else
                    con.ToPlane1 = Nothing
                    con.ToPlane2 = Nothing
                End If

            End If

            ' The points are compared by their string forms, so two points count as equal when
            ' their text matches. In that case the condition is reset to have no planes and no
            ' points, but both Set flags are True.
            If con.xyzFrom IsNot Nothing AndAlso con.xyzTo IsNot Nothing AndAlso con.xyzFrom.ToString = con.xyzTo.ToString Then
                con.FromPlane1 = Nothing
                con.FromPlane2 = Nothing
                con.ToPlane1 = Nothing
                con.ToPlane2 = Nothing
                con.FromPlanesSet = True
                con.ToPlanesSet = True
                con.xyzFrom = Nothing
                con.xyzTo = Nothing
            End If

            ScopeBoxOpt.Conditions.Add(con)

        Next
        Return ScopeBoxOpt

    End Function

#End Region

#Region "Transformation Options"

    ''' <summary>
    ''' Gathers the transform options of non-type elements that carry a valid transform entity.
    ''' Options that end up with no conditions are dropped.
    ''' </summary>
    Public Function GetTransformOptions(ByVal doc As Document, Optional ByVal v As View = Nothing) As List(Of TransformOpt)

        Dim transOptSchema As Schema = MySchemas.TransformOptionSchema

        Dim transOpts As New List(Of TransformOpt)

        Dim collector As FilteredElementCollector

        If v Is Nothing Then
            collector = New FilteredElementCollector(doc)
        Else
            collector = New FilteredElementCollector(doc, v.Id)
        End If

        collector.WhereElementIsNotElementType

        Dim elems As IEnumerable(Of Element) = collector.Where(Function(x) x.GetEntity(transOptSchema).IsValid)

        For Each elem As Element In elems

            Dim tro As TransformOpt = GetTransformOption(doc, elem)

            ' Conditions is created only for elements with a valid entity, and the Where above
            ' ensures that here.
            If tro.Conditions.Count > 0 Then transOpts.Add(tro)

        Next

        Return transOpts

    End Function

    ''' <summary>
    ''' Reads each stored condition into a TransformOptCond: translation, rotation, mirror and copy.
    ''' If the element has no valid entity, Elem is set and Conditions is not assigned here.
    ''' </summary>
    Public Function GetTransformOption(ByVal doc As Document, ByVal elem As Element) As TransformOpt

        Dim transOptSchema As Schema = MySchemas.TransformOptionSchema
        Dim transOpt As New TransformOpt

        transOpt.Elem = elem

        Dim ents As Entity

        If elem.GetEntity(transOptSchema).IsValid Then

            ents = elem.GetEntity(transOptSchema)

            transOpt.Conditions = New ObjectModel.ObservableCollection(Of TransformOptCond)

            For Each ent As Entity In ents.Get(Of IList(Of Entity))("Conditions")

                Dim transOptCon As New TransformOptCond(transOpt, "")
                transOptCon.Rule = ent.Get(Of String)("Rule")

                transOptCon.Translate = ent.Get(Of Boolean)("Translate")

                If transOptCon.Translate Then
                    ' The stored value is read in decimal inches and rounded to 6 decimals. For
                    ' example, 12.00000004 becomes 12.
                    transOptCon.X = Math.Round(ent.Get(Of Double)("X", DisplayUnitType.DUT_DECIMAL_INCHES), 6)
                    transOptCon.Y = Math.Round(ent.Get(Of Double)("Y", DisplayUnitType.DUT_DECIMAL_INCHES), 6)
                    transOptCon.Z = Math.Round(ent.Get(Of Double)("Z", DisplayUnitType.DUT_DECIMAL_INCHES), 6)
                End If

                transOptCon.Rotate = ent.Get(Of Boolean)("Rotate")

                If transOptCon.Rotate Then

                    Dim rotatePlane1 As ElementId = ent.Get(Of ElementId)("RotatePlane1")
                    Dim rotatePlane2 As ElementId = ent.Get(Of ElementId)("RotatePlane2")

                    ' Both plane ids must be valid. Otherwise Rotate is turned off, so a rotation
                    ' that cannot be resolved is dropped instead of kept half set.
                    If Not rotatePlane1 = ElementId.InvalidElementId AndAlso Not rotatePlane2 = ElementId.InvalidElementId Then

                        transOptCon.RotatePlane1 = DirectCast(doc.GetElement(rotatePlane1), ReferencePlane)
                        transOptCon.RotatePlane2 = DirectCast(doc.GetElement(rotatePlane2), ReferencePlane)
                        transOptCon.RotatePlanesSet = True
                        ' The angle is read in decimal degrees, and only when both rotate planes
                        ' are present.
                        transOptCon.RotateAngle = ent.Get(Of Double)("RotateAngle", DisplayUnitType.DUT_DECIMAL_DEGREES)

                    Else    ' one of the planes is invalid
                        transOptCon.Rotate = False
                    End If

                End If

                transOptCon.Mirror = ent.Get(Of Boolean)("Mirror")

                If transOptCon.Mirror Then

                    Dim mirrorPlane As ElementId = ent.Get(Of ElementId)("MirrorPlane")

                    ' An invalid mirror plane id turns Mirror off, in the same way as for
                    ' rotation.
                    If Not mirrorPlane = ElementId.InvalidElementId Then

                        transOptCon.MirrorPlane = DirectCast(doc.GetElement(mirrorPlane), ReferencePlane)
                        transOptCon.MirrorPlaneSet = True

                    Else
                        transOptCon.Mirror = False
                    End If

                End If

                ' Copy is read whatever the other flags are.
                transOptCon.Copy = ent.Get(Of Boolean)("Copy")

                transOpt.Conditions.Add(transOptCon)

            Next

        End If

        Return transOpt

    End Function

#End Region

#Region "Extended Opening Options"

    ''' <summary>
    ''' Gathers auto-dimension options from non-type elements, in the document or in view v, that
    ''' carry a valid entity in this schema. GetExtOpeningAutoDim builds each one, and entries with
    ''' no conditions are dropped.
    ''' </summary>
    Public Function GetExtOpeningAutoDims(ByVal doc As Document, Optional ByVal v As View = Nothing) As List(Of ExtOpeningAutoDim)

        Dim dimSchema As Schema = MySchemas.ExtOpeningAutoDimSchema

        Dim dims As New List(Of ExtOpeningAutoDim)

        Dim collector As FilteredElementCollector

        If v Is Nothing Then
            collector = New FilteredElementCollector(doc)
        Else
            collector = New FilteredElementCollector(doc, v.Id)
        End If

        collector.WhereElementIsNotElementType

        Dim elems As IEnumerable(Of Element) = collector.Where(Function(x) x.GetEntity(dimSchema).IsValid)

        For Each elem As Element In elems

            Dim eoad As ExtOpeningAutoDim = GetExtOpeningAutoDim(doc, elem)

            If eoad.Conditions.Count > 0 Then dims.Add(eoad)

        Next

        Return dims


    End Function


#End Region

End Module
