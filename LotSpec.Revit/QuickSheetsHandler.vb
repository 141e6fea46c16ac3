Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Enum QuickSheetsRequest
    Refresh
    OpenSheet
End Enum

''' <summary>
''' Runs the Quick Sheets pane's requests on Revit's API thread: lists the master set views and
''' sheets of the active project (ProjectTools.GetMasterSetViews) by the option set they or their
''' link carry, and opens the chosen one. The pane sets request and vPanel before it raises the
''' external event.
''' </summary>
Public Class QuickSheetsHandler
    Implements IExternalEventHandler

    Public request As QuickSheetsRequest
    Public vPanel As Views.QuickSheetsPanel

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            Dim uidoc = app.ActiveUIDocument
            If request = QuickSheetsRequest.OpenSheet Then
                If uidoc IsNot Nothing AndAlso vPanel.SelSheet IsNot Nothing Then
                    Dim v = TryCast(uidoc.Document.GetElement(vPanel.SelSheet.Id), View)
                    If v IsNot Nothing Then
                        uidoc.ActiveView = v
                        Return
                    End If
                End If
            End If
            Refresh(uidoc)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Refresh(uidoc As UIDocument)
        Dim sheets As New List(Of Views.QuickSheetsPanel.SheetItem)
        If uidoc IsNot Nothing Then
            Dim doc = uidoc.Document
            For Each v In ProjectTools.GetMasterSetViews(doc).OfType(Of View)
                sheets.Add(New Views.QuickSheetsPanel.SheetItem With {
                    .Id = v.Id, .Number = If(TryCast(v, ViewSheet)?.SheetNumber, ""), .Name = v.Name,
                    .OptionSetCode = MasterSetTools.GetMasterSetCode(doc, v)})
            Next
        End If
        vPanel.Sheets = sheets.OrderBy(Function(s) s.OptionSetCode).ThenBy(Function(s) s.Number).ToList
        vPanel.Status = If(uidoc Is Nothing, "No project is open.", If(sheets.Count = 0, "No master set views or sheets in this project.", sheets.Count & " master set view(s) and sheet(s)"))
        vPanel.ShowData()
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "LotSpec Quick Sheets"
    End Function
End Class
