' Applies a set of chosen options (OptSels) to a Revit document. Each routine checks option rules
' with LSC.OptionRule.SolveRule against the same selections. Batch property options write
' parameter values onto sets of elements. Text options rewrite text notes. False scope box options
' delete the elements inside a box's bounds, and true ones move them. Workset options delete whole
' worksets whose rule fails, and global parameter options set values. Every routine edits the
' document, so each call needs an open Revit transaction. Deletion failures go to the shared log
' on ExtApp.thisApp.sl.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports Autodesk.Revit.UI
Imports HostUI = Autodesk.Revit.UI

Imports Autodesk
Imports Autodesk.Revit.DB.Architecture

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Imports ADSK = Autodesk
Imports APPS = Autodesk.Revit.ApplicationServices
Imports RVT = Autodesk.Revit.DB
Imports UI = Autodesk.Revit.UI

Imports CmnUtils = LotSpec.Common.Utils
Imports LSC = LotSpec.Common
Imports LSR = LotSpec.Revit

Imports CGVisions.Revit.XRAY
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports ExtensibleStorage.Tools

Partial Public Module SolveTools

#Region "Solve - Batch Property Options"

    ''' <summary>
    ''' Set the parameter property defined by the Batch Property Option
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="OptSels"></param>
    ''' <remarks></remarks>
    Public Sub SolveBatchPropertyOptions(doc As Document, OptSels As List(Of OptSel))
        ' Each option is handled on its own. It is skipped if disabled or if no condition rule
        ' holds. Otherwise its affected set is built, adjusted by the include and exclude lists,
        ' and then every matching condition is applied to every element in the set.
        For Each bpropOpt As LSR.Models.BatchPropertyOpt In GetBatchPropertyOptions(doc)
            'If option is disabled, next option
            If bpropOpt.IsDisabled Then
                Continue For
            End If
            'If rule for the option does not match itself, next option
            Dim bMatch As Boolean = False
            ' One matching condition is enough to go on. The rules are evaluated again further
            ' down to pick which conditions are applied.
            For Each propOptCond As LSR.Models.PropertyOptCond In bpropOpt.PropertyOpt.Conditions
                If LSC.OptionRule.SolveRule(OptSels, propOptCond.Rule) Then
                    bMatch = True
                    Exit For
                End If
            Next
            If Not bMatch Then
                Continue For
            End If

            'Get the affected elements
            bpropOpt.GetAffectedElements(doc, False)

            '---------------------------------------

            'Set IncludedElems within AffectedElems if any
            For Each e As Element In bpropOpt.IncludedElems
                ' Elements are compared by Id rather than by reference, so an included element
                ' whose Id is already in the affected set is not added a second time.
                Dim eFound = From ea As Element In bpropOpt.AffectedElems Where ea.Id = e.Id
                If eFound.Count < 1 Then
                    bpropOpt.AffectedElems.Add(e)
                End If
            Next

            '---------------------------------------

            'Unset ExcludedElems if any within AffectedElems
            For Each e As Element In bpropOpt.ExcludedElems
                ' Remove is given the instance found in AffectedElems itself. Only the first entry
                ' with that Id is taken out.
                Dim eFound = From ea As Element In bpropOpt.AffectedElems Where ea.Id = e.Id
                If eFound.Count > 0 Then
                    bpropOpt.AffectedElems.Remove(eFound.First)
                End If
            Next

            '---------------------------------------

            'Set ElementProperty in every affectedElems
            For Each propOptCond As LSR.Models.PropertyOptCond In bpropOpt.PropertyOpt.Conditions
                ' Conditions are applied in list order. If two matching conditions target the same
                ' parameter, the later one's value is the one left on the element.
                If LSC.OptionRule.SolveRule(OptSels, propOptCond.Rule) Then
                    For Each aElem As Element In bpropOpt.AffectedElems
                        ApplyPropertyOptionCondition(aElem, propOptCond)
                    Next
                End If
            Next

        Next
    End Sub

    ''' <summary>
    ''' Apply the change to the parameter property of the Element
    ''' </summary>
    ''' <param name="elem"></param>
    ''' <param name="cond"></param>
    ''' <remarks></remarks>
    Private Sub ApplyPropertyOptionCondition(elem As Element, cond As LSR.Models.PropertyOptCond)
        ' The condition's parameter id is cast to a BuiltInParameter, so the lookup is by built-in
        ' parameter.
        Dim elemProp As Parameter = elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter))
        ' An affected element without this parameter is left as it is.
        If elemProp Is Nothing Then Return

        ' An ElementId parameter is written only when the condition carries an ElementId. If
        ' cond.ElementId is Nothing, none of the branches below match and the element is left
        ' unchanged.
        If elemProp.StorageType = StorageType.ElementId AndAlso cond.ElementId IsNot Nothing Then
            If cond.ElementId = RVT.ElementId.InvalidElementId Then
                Return
            End If
            elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).Set(cond.ElementId)

        ElseIf elemProp.StorageType = StorageType.Integer Then
            ' OptValue is parsed with Convert.ToInt32, so "3" becomes 3. Text that is not a number
            ' throws here, and nothing in this module catches it.
            elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).Set(Convert.ToInt32(cond.OptValue))

        ElseIf elemProp.StorageType = StorageType.Double Then
            ' A leading "@" makes the value relative. The current internal value is read, then the
            ' text after "@" is written through SetValueString so it is parsed in display units,
            ' and that operand is read back. The sum is then stored. Example: a current value of
            ' 10.0 with "@2'" gives an operand of 2.0 and a result of 12.0. An empty OptValue
            ' makes Substring throw.
            If cond.OptValue.Substring(0, 1) = "@" Then
                Dim propValue As Double = elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).AsDouble()
                elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).SetValueString(cond.OptValue.Substring(1))
                Dim opValue As Double = elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).AsDouble()
                Dim newValue As Double = propValue + opValue
                elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).Set(newValue)
            Else
                ' SetValueString parses the text as a user would type it, in the document's
                ' display units, and stores it in internal units.
                elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).SetValueString(cond.OptValue)
            End If

        ElseIf elemProp.StorageType = StorageType.String Then
            'Specific case required for the view
            If TypeOf (elem) Is View AndAlso elemProp.Id.IntegerValue = BuiltInParameter.VIEW_NAME Then
                Dim view As View = CType(elem, View)
                view.Name = cond.OptValue

            ElseIf TypeOf (elem) Is Level And elemProp.Id.IntegerValue = BuiltInParameter.DATUM_TEXT Then
                'Specific case required for the level
                Dim lvl As Level = CType(elem, Level)
                lvl.Name = cond.OptValue
            Else
                ' All other string parameters receive OptValue unchanged.
                elem.Parameter(CType(cond.ParameterId.IntegerValue, BuiltInParameter)).Set(cond.OptValue)
            End If
        End If
    End Sub

#End Region

#Region "Solve - Text Options"

    ''' <summary>
    ''' Set the TextNote according to the text options
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="OptSels"></param>
    ''' <remarks></remarks>
    Public Sub SolveTextOptions(doc As Document, OptSels As List(Of OptSel))
        ' Every condition whose rule holds is applied, in order, and each one reads the note text
        ' left by the previous one. Example: with note text "Lot", a condition with prefix "A-"
        ' gives "A-Lot". A second matching condition with prefix "B-" then gives "B-A-Lot".
        For Each txtOpt As TextOpt In GetTextOptions(doc, Nothing)
            For Each txtOptCond As TextOptCond In txtOpt.Conditions
                If LSC.OptionRule.SolveRule(OptSels, txtOptCond.Rule) Then
                    ' CType throws InvalidCastException if the option's element is not a TextNote.
                    Dim txtNote As TextNote = CType(txtOpt.Elem, TextNote)
                    Dim txt As String = ""
                    'Apply the prefix
                    If Not String.IsNullOrEmpty(txtOptCond.Prefix) Then
                        txt += txtOptCond.Prefix
                    End If
                    '------------------

                    'Apply the text
                    If txtOptCond.ReplaceText Then
                        txt += txtOptCond.Text
                    Else
                        ' Trimming removes leading and trailing whitespace, including line breaks,
                        ' so the suffix follows the visible text directly.
                        txt += txtNote.Text.Trim()
                    End If
                    '------------------

                    'Apply the suffix
                    If Not String.IsNullOrEmpty(txtOptCond.Suffix) Then
                        txt += txtOptCond.Suffix
                    End If
                    '------------------

                    txtNote.Text = txt
                End If
            Next
        Next
    End Sub

#End Region

#Region "Solve - FALSE Scope Box Options"

    ''' <summary>
    ''' Delete all the elements linked to the chosen option on false
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="OptSels"></param>
    ''' <remarks></remarks>
    Public Sub SolvePrimaryFalseScopeBoxOptions(doc As Document, OptSels As List(Of OptSel), Optional ByVal ScopeBoxOpts As List(Of ScopeBoxOpt) = Nothing)
        ' A caller can pass a prebuilt list. Its ScopeBoxOpt objects are filled in place: bb and
        ' Area are set only when still empty, and Elems is appended to without being cleared.
        If ScopeBoxOpts Is Nothing Then
            ScopeBoxOpts = GetScopeBoxOptions(doc, Nothing, OptSels, False, True)
        End If
        If ScopeBoxOpts.Count < 1 Then
            Return
        End If

        'Get primary solve view defined in the Project setting
        Dim vId As ADSK.Revit.DB.ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema())
        ' Without a primary solve view setting nothing is deleted. Both bounds and containment are
        ' measured in that view only.
        If vId Is Nothing Then
            Return
        End If
        Dim vPlan As ViewPlan = CType(doc.GetElement(vId), ViewPlan)
        'Get the Option scopebox and their properties
        Dim counter As Integer = 0
        For Each sbOpt As ScopeBoxOpt In ScopeBoxOpts
            ' The box's bounds are taken in the plan view. A box with no bounds there keeps bb as
            ' Nothing, and it is then left out of the containment test and of the deletion pass.
            Dim bb As RVT.BoundingBoxXYZ = sbOpt.ScopeBox.BoundingBox(vPlan)
            If bb Is Nothing Then
                Continue For
            End If

            If sbOpt.bb Is Nothing Then
                sbOpt.bb = bb
            End If
            ' Area uses the X and Y extent only. Example: Min (0,0) and Max (40,25) give 1000
            ' square feet, Revit's internal units. A stored nonzero area is kept.
            If sbOpt.Area = 0.0 Then
                Dim x As Double = bb.Max.X - bb.Min.X
                Dim y As Double = bb.Max.Y - bb.Min.Y
                sbOpt.Area = x * y
            End If
            counter += 1
        Next

        '------------------------------------

        'Get the elements inside the Option scopeboxes
        Dim colGeneric As New FilteredElementCollector(doc, vPlan.Id)
        ' The collector was built for vPlan, so it only returns elements in that view, and element
        ' types are excluded here.
        colGeneric.WhereElementIsNotElementType()
        For Each elem As Element In colGeneric
            If Not (elem.IsValidObject) Then Continue For
            ' Systems, reference points, base points, stacked wall members and cameras are never
            ' collected, so they stay wherever they are.
            If TypeOf elem Is ADSK.Revit.DB.Mechanical.MechanicalSystem Or
                TypeOf elem Is ADSK.Revit.DB.Plumbing.PipingSystem Or
                TypeOf elem Is ADSK.Revit.DB.Electrical.ElectricalSystem Or
                TypeOf elem Is ADSK.Revit.DB.ReferencePoint Or
                TypeOf elem Is ADSK.Revit.DB.BasePoint Or
                (TypeOf elem Is Wall AndAlso TryCast(elem, Wall).IsStackedWallMember) Or
                (elem.Category IsNot Nothing AndAlso elem.Category.Id.IntegerValue = ADSK.Revit.DB.BuiltInCategory.OST_Cameras) _
                Then Continue For

            ' Group members are never collected, so grouped elements are not deleted by this
            ' routine.
            If elem.GroupId <> RVT.ElementId.InvalidElementId Then
                Continue For
            End If

            Dim elemBb As RVT.BoundingBoxXYZ = elem.BoundingBox(vPlan)

            If elemBb Is Nothing Then
                Continue For
            End If

            ' Containment is strict and uses X and Y only; Z is ignored. An element touching or
            ' crossing an edge is not collected. Example: with a box spanning X 0 to 40, an
            ' element spanning X 0 to 5 fails because 0 is not greater than 0. An element inside
            ' two boxes is added to both.
            For Each sbOpt As ScopeBoxOpt In ScopeBoxOpts
                If sbOpt.bb Is Nothing Then
                    Continue For
                End If

                'Is the element contained inside the scope box bounding?
                If elemBb.Min.X > sbOpt.bb.Min.X AndAlso elemBb.Max.X < sbOpt.bb.Max.X AndAlso
                    elemBb.Min.Y > sbOpt.bb.Min.Y AndAlso elemBb.Max.Y < sbOpt.bb.Max.Y Then
                    sbOpt.Elems.Add(elem)
                End If
            Next

        Next

        '------------------------------------

        'Delete Element Ids contained inside the Option Scope Boxes
        Dim ScopeBoxOptsSorted As List(Of ScopeBoxOpt) = ScopeBoxOpts _
                                                            .Where(Function(sbo) sbo.bb IsNot Nothing AndAlso _
                                                                        sbo.Area > 0.0) _
                                                            .OrderBy(Function(sbo) -sbo.Area) _
                                                            .ToList()
        ' Boxes without bounds or with zero area are dropped, and the rest run largest first. An
        ' element also held by a smaller nested box is deleted in the larger pass, and the
        ' IsValidObject check then skips it in the smaller pass.
        For Each sbo As ScopeBoxOpt In ScopeBoxOptsSorted
            ' Deletions made for an earlier, larger box can invalidate this box.
            If Not sbo.ScopeBox.IsValidObject Then
                Continue For
            End If

            'Delete the scopebox plans belonging to the ScopeBoxOpt
            For Each pln As Element In GetScopeBoxPlanes(doc, sbo.ScopeBox.Id)
                ' Pinned plans among those GetScopeBoxPlanes returns are kept.
                If pln.IsValidObject Then
                    If Not pln.Pinned Then
                        doc.Delete(pln.Id)
                    End If
                End If
            Next
            '-----------

            Dim Ids As List(Of ADSK.Revit.DB.ElementId) = New List(Of ADSK.Revit.DB.ElementId)

            'Delete the elements of the ScopeBoxOpt
            For Each el As Element In sbo.Elems
                If el.IsValidObject Then
                    If el.Pinned Then
                        Continue For
                    End If
                    ' Elements for which ProjectTools.GetSuperComponent returns a value are
                    ' skipped.
                    If ProjectTools.GetSuperComponent(el) IsNot Nothing Then
                        Continue For
                    End If
                    'Bypass section box
                    If el.Category Is Nothing OrElse el.Category.Id.IntegerValue = BuiltInCategory.OST_SectionBox Then
                        ' Elements with no category are skipped as well.
                        Continue For
                    End If
                    Try
                        Ids.Add(el.Id)
                    Catch ex As Exception

                    End Try
                End If
            Next

            If Ids.Count > 0 Then
                Try
                    ' All ids of the box go in one call. A failure is logged and the next box
                    ' runs. This routine never deletes the scope box itself.
                    doc.Delete(Ids)
                Catch ex As Exception
                    ' The Failed flag and the messages on the shared log let the caller see after
                    ' the run that a box was only partly cleared.
                    ExtApp.thisApp.sl.Failed = True
                    ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LSC.Models.FailureMessage(ex.Message, "Deletion of the elements within Scope Box with Id: " & CStr(sbo.ScopeBox.Id.IntegerValue) & " failed."))
                End Try
            End If

            '----------------------------

        Next

    End Sub

    ''' <summary>
    ''' Delete all the elements linked to the chosen option on false
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="OptSels"></param>
    ''' <remarks></remarks>
    Public Sub SolveFalseScopeBoxOptions(doc As Document, OptSels As List(Of OptSel), Optional ByVal ScopeBoxOpts As List(Of ScopeBoxOpt) = Nothing)
        ' Unlike the primary variant, views, bounds and elements are gathered by
        ' GetScopeBoxOptionViews and GetScopeBoxOptElems. The boxes are not filtered before
        ' sorting. Elements are deleted one by one, and the scope box itself is deleted
        ' afterwards.
        If ScopeBoxOpts Is Nothing Then
            ScopeBoxOpts = GetScopeBoxOptions(doc, Nothing, OptSels, False, True)
        End If
        If ScopeBoxOpts.Count < 1 Then
            Return
        End If

        '------------------------------------

        'Get the Option scopebox, the views, and their properties
        GetScopeBoxOptionViews(doc, ScopeBoxOpts)

        '------------------------------------

        'Get the elements inside the Option scopeboxes
        GetScopeBoxOptElems(doc, ScopeBoxOpts)

        '------------------------------------

        'Sort ScopeBoxOpts by Area
        Dim ScopeBoxOptsSorted As List(Of ScopeBoxOpt) = ScopeBoxOpts.OrderBy(Function(sbo) -sbo.Area).ToList()

        '------------------------------------

        'Delete Element Ids contained inside the Option Scope Boxes
        For Each sbo As ScopeBoxOpt In ScopeBoxOptsSorted
            ' Boxes still run largest first, so a box removed by an earlier, larger box's
            ' deletions is skipped here.
            If Not sbo.ScopeBox.IsValidObject Then
                Continue For
            End If

            'Delete the scopebox plans belonging to the ScopeBoxOpt
            For Each pln As Element In GetScopeBoxPlanes(doc, sbo.ScopeBox.Id)
                If pln.IsValidObject Then
                    If Not pln.Pinned Then
                        doc.Delete(pln.Id)
                    End If
                End If
            Next
            '-----------

            'Delete the elements of the ScopeBoxOpt
            Dim eT As Element = Nothing
            ' One Try wraps the whole loop, so the first failed delete ends this box's element
            ' loop. Plans already deleted stay deleted, and the scope box deletion below still
            ' runs. eT holds the current element so the message can name it.
            Try
                For Each el As Element In sbo.Elems
                    eT = el
                    If el.IsValidObject Then
                        If el.Pinned Then
                            Continue For
                        End If
                        If ProjectTools.GetSuperComponent(el) IsNot Nothing Then
                            Continue For
                        End If
                        'Bypass section box
                        If el.Category Is Nothing OrElse el.Category.Id.IntegerValue = BuiltInCategory.OST_SectionBox Then
                            Continue For
                        End If
                        ' Revit's Delete also removes dependent elements, which is why later
                        ' entries in Elems can already be invalid and are checked first.
                        doc.Delete(el.Id)
                    End If
                Next
            Catch ex As Exception
                ExtApp.thisApp.sl.Failed = True
                ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LSC.Models.FailureMessage(ex.Message, "Deletion of Element Id: " & CStr(eT.Id.IntegerValue) & " within Scope Box with Id: " & CStr(sbo.ScopeBox.Id.IntegerValue) & " failed. Remaining elements inside scope box may not have been deleted."))
            End Try

            '----------------------------

            If Not sbo.ScopeBox.Pinned Then
                ' The box is removed after its contents. A pinned box stays, along with any
                ' elements that were skipped.
                doc.Delete(sbo.ScopeBox.Id)
            End If
        Next
        '------------------------------------

    End Sub

#End Region

#Region "Solve - TRUE Scope Box Options"

    ''' <summary>
    ''' Set the visibility of the elements from the given view
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="OptSels"></param>
    ''' <remarks></remarks>
    Public Sub SolveTrueScopeBoxOptions(doc As Document, OptSels As List(Of OptSel), Optional ByVal ScopeBoxOpts As List(Of ScopeBoxOpt) = Nothing, Optional ByRef SelElemIds As List(Of ADSK.Revit.DB.ElementId) = Nothing, Optional ModelOnly As Boolean = False)
        ' Boxes run smallest area first. Elems are gathered for all boxes before any move, so an
        ' element held by two boxes is moved once for each, the smaller box first.
        If ScopeBoxOpts Is Nothing Then
            ScopeBoxOpts = GetScopeBoxOptions(doc, Nothing, OptSels, True, False)
        End If

        '------------------------------------

        'Get the Option scopebox, the views, and their properties
        GetScopeBoxOptionViews(doc, ScopeBoxOpts)

        '------------------------------------

        'Get the elements inside the Option scopeboxes
        GetScopeBoxOptElems(doc, ScopeBoxOpts)

        '------------------------------------

        'Sort ScopeBoxOpts by Area
        Dim ScopeBoxOptsSorted As List(Of ScopeBoxOpt) = ScopeBoxOpts.OrderBy(Function(sbo) sbo.Area).ToList()

        '------------------------------------

        'Move Element Ids contained inside the Option Scope Boxes
        For Each sbo As ScopeBoxOpt In ScopeBoxOptsSorted
            Dim scondsToList As List(Of ScopeBoxOptCond) = sbo.Conditions.Where(Function(c) LSC.OptionRule.SolveRule(OptSels, c.Rule)).ToList()
            ' When no condition holds for a box, it is skipped entirely: nothing is moved, and its
            ' plans and the box itself are kept.
            If scondsToList.Count < 1 Then
                Continue For
            End If
            ' Only the first matching condition is used, even if several hold.
            Dim scond As ScopeBoxOptCond = scondsToList(0)
            ' Without both points nothing is moved, but the plans and the box are still deleted
            ' below.
            If scond.xyzFrom IsNot Nothing AndAlso scond.xyzTo IsNot Nothing Then
                Dim Ids As New List(Of ADSK.Revit.DB.ElementId)
                ' With ModelOnly set, no elements are moved and SelElemIds gets nothing added. The
                ' box's plans and the box are still removed.
                If ModelOnly Then
                    ' do not include elements
                Else
                    'Get valid element ids from sbo.Elems
                    For Each e As Element In sbo.Elems
                        If e.IsValidObject Then
                            If Not e.Pinned Then
                                If ProjectTools.GetSuperComponent(e) Is Nothing AndAlso e.Category IsNot Nothing AndAlso e.Category.Id.IntegerValue <> BuiltInCategory.OST_SectionBox Then
                                    Ids.Add(e.Id)
                                    If SelElemIds IsNot Nothing Then
                                        ' SelElemIds is filled only when the caller passed a list.
                                        ' It gathers the Ids of moved elements across all boxes.
                                        SelElemIds.Add(e.Id)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                'Determine the translation of the Ids
                Dim vTrans As New ADSK.Revit.DB.XYZ(scond.xyzTo.X - scond.xyzFrom.X, scond.xyzTo.Y - scond.xyzFrom.Y, 0)

                ' The translation is To minus From in X and Y, with Z forced to 0. Example: From
                ' (10,5,3) and To (30,5,0) give (20,0,0). All the box's Ids move together in one
                ' MoveElements call.
                If Ids.Count > 0 Then
                    ADSK.Revit.DB.ElementTransformUtils.MoveElements(doc, Ids, vTrans)
                End If
            End If
            '----------------------------

            'Delete the scopebox plans belonging to the ScopeBoxOpt
            For Each pln As Element In GetScopeBoxPlanes(doc, sbo.ScopeBox.Id)
                If pln.IsValidObject Then
                    If Not pln.Pinned Then
                        doc.Delete(pln.Id)
                    End If
                End If
            Next
            '-----------

            If Not sbo.ScopeBox.Pinned Then
                ' The box is deleted after its elements have moved, so its bounds no longer
                ' matter. A pinned box is kept.
                doc.Delete(sbo.ScopeBox.Id)
            End If
        Next

    End Sub

#End Region

#Region "Solve - Workset Options"

    ''' <summary>
    ''' Worksets with an empty rule are ignored. When a workset's rule does not hold, every element
    ''' on that workset is deleted.
    ''' </summary>
    Public Sub SolveWorksetOptions(doc As Document, OptSels As List(Of OptSel))

        'Get the list of WorksetModel
        Dim wsModels As List(Of WorksetModel) = ProjectTools.GetWorksets(doc)

        For Each wsModel As WorksetModel In wsModels.Where(Function(wsm) Not String.IsNullOrEmpty(wsm.Rule))
            If Not LSC.OptionRule.SolveRule(OptSels, wsModel.Rule) Then
                'Delete the group of elements belonging to the workset
                Dim coll As New FilteredElementCollector(doc)
                ' The False argument means the filter is not inverted, so it matches the elements
                ' on this workset. The collector covers the whole document.
                Dim filter As New ADSK.Revit.DB.ElementWorksetFilter(wsModel.Workset.Id, False)

                Dim elems As IList(Of Element) = coll.WherePasses(filter).ToElements()

                If elems.Count > 0 Then
                    For Each e As Element In elems
                        ' Each element is deleted on its own. A failure, such as an element
                        ' already removed along with an earlier deletion, is ignored and the loop
                        ' goes on.
                        Try
                            doc.Delete(e.Id)
                        Catch ex As Exception

                        End Try
                    Next
                    '-----------
                End If
            End If
        Next


    End Sub

#End Region

#Region "Solve - Global Parameter Options"

    Public Sub SolveGlobalParameterOptions(doc As Document, OptSels As List(Of OptSel))
        ' For each option, only the first condition whose rule holds is considered, and Exit For
        ' skips the rest.
        For Each gpOpt As GlobalParameterOpt In GetGlobalParameterOptions(doc)
            For Each gpOptCond As GlobalParameterOptCond In gpOpt.Conditions
                If LSC.OptionRule.SolveRule(OptSels, gpOptCond.Rule) Then
                    ''Set global parameter parameters
                    Dim gp As GlobalParameter = CType(gpOpt.Elem, GlobalParameter)
                    ' A formula-driven parameter is left unchanged, and its remaining conditions
                    ' are not tried.
                    If gp.IsDrivenByFormula Then
                        Exit For
                    End If
                    Dim paramValue As ParameterValue = gp.GetValue()
                    Try
                        ' The new value's type follows the current value's type. OptValue is
                        ' converted with VB rules, so "12" becomes 12. A conversion failure is
                        ' swallowed and the value is kept. A double is stored as given, in
                        ' internal units, unlike the display-unit parsing used for batch
                        ' properties. Values of any other type are left untouched.
                        If TypeOf (paramValue) Is StringParameterValue Then
                            gp.SetValue(New StringParameterValue(gpOptCond.OptValue))
                        ElseIf TypeOf (paramValue) Is IntegerParameterValue Then
                            gp.SetValue(New IntegerParameterValue(CType(gpOptCond.OptValue, Integer)))
                        ElseIf TypeOf (paramValue) Is DoubleParameterValue Then
                            gp.SetValue(New DoubleParameterValue(CType(gpOptCond.OptValue, Double)))
                        End If
                    Catch ex As Exception
                        'Do nothing
                    End Try

                    Exit For
                End If
            Next
        Next
    End Sub


#End Region

End Module
