Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Turns the Options Palette's requests into work on Revit's API thread. Execute either refreshes
''' the palette, opens the option browser, or adds or deletes option labels in one transaction. A
''' request that fails its availability check only writes a reason into vPanel.Status and redraws
''' the palette. Refresh rebuilds the palette's option groups from the project's lotspec.xml, or
''' leaves them empty with a status saying why.
''' </summary>
Public Enum EditOptionPanelRequest
    Refresh
    AddLabels
    AddErrorLabels
    DeleteLabels
    ShowOptionBrowser
End Enum

''' <summary>
''' Runs the Options Palette's requests on Revit's API thread. The palette sets request and
''' vPanel before it raises the external event.
''' </summary>
Public Class EditOptionPanelHandler
    Implements IExternalEventHandler

    Public request As EditOptionPanelRequest
    Public vPanel As Views.EditOptionsPanel

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            If request = EditOptionPanelRequest.Refresh Then
                Refresh(app)
            ElseIf request = EditOptionPanelRequest.ShowOptionBrowser AndAlso Commands.LotSpecAvailable.IsAvailable(app) Then
                ExtApp.thisApp.ShowOptionBrowser(app)
            ElseIf request <> EditOptionPanelRequest.ShowOptionBrowser AndAlso New Commands.InPlaceOptionLabelsAvailability().IsCommandAvailable(app, Nothing) Then
                ' Labels act on the active view, as the ribbon's label commands do.
                Dim doc = app.ActiveUIDocument.Document
                ' A single transaction per request, so a whole delete or add of labels is one undo
                ' step and is discarded together if it throws.
                Using t As New Transaction(doc, If(request = EditOptionPanelRequest.DeleteLabels, "Delete All Option Labels", "Add All Option Labels"))
                    t.Start()
                    If request = EditOptionPanelRequest.DeleteLabels Then
                        ProjectTools.DeleteAllOptionLabels(doc, doc.ActiveView)
                    Else
                        ' True only for AddErrorLabels, so AddLabels and AddErrorLabels share this
                        ' call and differ only in the flag.
                        ProjectTools.AddAllOptionLabels(doc, request = EditOptionPanelRequest.AddErrorLabels)
                    End If
                    t.Commit()
                End Using
            Else
                ' Reached by ShowOptionBrowser when LotSpec is unavailable, since the label branch
                ' excludes that request, and by label requests that fail the label availability
                ' check.
                vPanel.Status = "Not available here: the option tools need a saved, unsolved project, and labels a plan, section, 3D or drafting view or a sheet."
                vPanel.ShowData()
            End If
        Catch ex As Exception
            ' Errors are shown and not rethrown, so a failed request leaves the palette as it was.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the palette with the option groups of the active project's lotspec.xml, or with the
    ''' reason why LotSpec is not available.
    ''' </summary>
    Private Sub Refresh(app As UIApplication)
        ' Cleared first, so each branch that ends without reading lotspec.xml leaves the palette
        ' empty instead of showing an earlier project's groups.
        vPanel.OptGroups = New List(Of LotSpec.Common.Models.OptGroup)
        vPanel.LotSpecFile = ""
        If app.ActiveUIDocument Is Nothing Then
            vPanel.Status = "No project is open."
        Else
            Dim doc = app.ActiveUIDocument.Document
            Dim availability = SettingTools.IsLotSpecAvailable(doc)
            ' availability(0) is the flag and availability(1) the reason shown when it is False;
            ' the solved check runs only when LotSpec is available, and a non-Nothing result lists
            ' the solved options instead of groups.
            Dim solved = If(availability(0) = False, Nothing, SettingTools.GetSolvedProjectOptions(doc))
            If availability(0) = False Then
                vPanel.Status = availability(1)
            ElseIf solved IsNot Nothing Then
                vPanel.Status = "Solved project: " & String.Join(", ", solved)
            Else
                vPanel.LotSpecFile = LotSpecDefaults.GetLotSpecXML(doc)
                If File.Exists(vPanel.LotSpecFile) Then
                    vPanel.OptGroups = LotSpecXml.GetOptGroups(vPanel.LotSpecFile, Nothing, Nothing, False)
                    vPanel.Status = vPanel.LotSpecFile
                Else
                    vPanel.Status = "No 'lotspec.xml' for this project. Create it in LotSpec Settings."
                End If
            End If
        End If
        vPanel.ShowData()
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "LotSpec Options Palette"
    End Function
End Class
