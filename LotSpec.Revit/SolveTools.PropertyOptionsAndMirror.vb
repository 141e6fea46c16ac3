Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Partial Public Module SolveTools

    ''' <summary>
    ''' Property options of the elements (in view v when given) that carry one; mode leaves out or
    ''' keeps only group instances.
    ''' </summary>
    Public Function GetPropertyOptions(doc As Document, mode As PropertyOptionCollectMode, Optional v As View = Nothing) As List(Of PropertyOpt)
        Dim schema As Schema = MySchemas.PropertyOptionSchema
        Dim coll = If(v Is Nothing, New FilteredElementCollector(doc), New FilteredElementCollector(doc, v.Id))
        coll.WhereElementIsNotElementType()
        Dim pOptions As New List(Of PropertyOpt)
        For Each elem In coll.Where(Function(e) e.GetEntity(schema).IsValid())
            If mode = PropertyOptionCollectMode.ExcludeGroups AndAlso TypeOf elem Is Group Then Continue For
            If mode = PropertyOptionCollectMode.GroupsOnly AndAlso Not TypeOf elem Is Group Then Continue For
            Dim po = GetPropertyOption(doc, elem)
            If po.Conditions.Count > 0 Then pOptions.Add(po)
        Next
        Return pOptions
    End Function

    ''' <summary>
    ''' Mirrors the solved model in place: every element that can be mirrored (not pinned, not
    ''' inside a group or another family) about the vertical plane through the centre of the
    ''' model's extents, left to right, or front to back when ps.IsRotatedPlan.
    ''' </summary>
    Public Sub MirrorProject(doc As Document, ps As ProjectSettings)
        Try
            Dim ids As New List(Of ElementId)
            Dim minX = Double.MaxValue, minY = Double.MaxValue, maxX = Double.MinValue, maxY = Double.MinValue
            For Each e In New FilteredElementCollector(doc).WhereElementIsNotElementType()
                If e.Category Is Nothing OrElse TypeOf e Is View OrElse e.Pinned OrElse e.GroupId <> ElementId.InvalidElementId OrElse ProjectTools.GetSuperComponent(e) IsNot Nothing Then Continue For
                If Not ElementTransformUtils.CanMirrorElement(doc, e.Id) Then Continue For
                ids.Add(e.Id)
                ' Only model elements set the extents; view annotations follow them.
                If e.OwnerViewId <> ElementId.InvalidElementId Then Continue For
                Dim bb = e.get_BoundingBox(Nothing)
                If bb Is Nothing Then Continue For
                minX = Math.Min(minX, bb.Min.X) : maxX = Math.Max(maxX, bb.Max.X)
                minY = Math.Min(minY, bb.Min.Y) : maxY = Math.Max(maxY, bb.Max.Y)
            Next
            If ids.Count = 0 OrElse minX > maxX Then Return
            Dim center As New XYZ((minX + maxX) / 2, (minY + maxY) / 2, 0)
            Using t As New Transaction(doc, "Mirror Project")
                t.Start()
                ElementTransformUtils.MirrorElements(doc, ids, Plane.CreateByNormalAndOrigin(If(ps.IsRotatedPlan, XYZ.BasisY, XYZ.BasisX), center), False)
                t.Commit()
            End Using
        Catch ex As Exception
            ExtApp.thisApp.sl.Failed = True
            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error mirroring project : " & ex.Message))
        End Try
    End Sub

End Module
