' Lets the user pick elements or a point in Revit, returning Nothing when the pick throws, such as
' on cancel. SelectElems can seed the pick with the current selection, then maps each picked
' reference back to its element. PickPoint hands back the clicked point directly.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models
Imports Autodesk.Revit.UI.Selection

Partial Public Module SolveTools

End Module

Public Module UserInput
    Public Function SelectElems(uidoc As UIDocument, selFilter As ISelectionFilter, prompt As String, IncludePreSel As Boolean) As List(Of Element)

        Dim elems As New List(Of Element)
        Dim doc As Document = uidoc.Document

        'get pre-selected elements
        Dim preSel As New List(Of Reference)
        If IncludePreSel Then
            For Each elemId As ElementId In uidoc.Selection.GetElementIds
                Dim elem As Element = doc.GetElement(elemId)
                ' Elements with no bounding box in the active view are left out of the
                ' preselection passed to PickObjects.
                If elem.BoundingBox(doc.ActiveView) Is Nothing Then Continue For
                preSel.Add(New Reference(elem))
            Next
        End If

        Dim refs As New List(Of Reference)

        Try
            refs = uidoc.Selection.PickObjects(ObjectType.Element, selFilter, prompt, preSel)

        Catch ex As Exception
            ' A failed or cancelled pick gives Nothing rather than an empty list, so callers must
            ' check for it.
            Return Nothing
        End Try

        For Each ref As Reference In refs
            elems.Add(doc.GetElement(ref))
        Next

        Return elems

    End Function

    Public Function PickPoint(uidoc As UIDocument, prompt As String) As XYZ

        Dim doc As Document = uidoc.Document

        Try
            Return uidoc.Selection.PickPoint(prompt)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Module
