Imports System.IO
Imports Autodesk.Revit.UI
Imports LotSpec.Common

''' <summary>
''' The solve server's start, for a Revit session that does nothing else: it shows the status
''' pane and, whenever Revit is idle and the dispatch queue folder (ServerTools setting) exists,
''' raises IdleSolveHandler's external event, which solves the next queued job.
''' </summary>
Public Class ExtApp
    Implements IExternalApplication

    Public Shared dpServer As ServerPanel
    Private solveEvent As ExternalEvent

    Public Function OnStartup(ui As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        dpServer = New ServerPanel
        ui.RegisterDockablePane(New DockablePaneId(New Guid("{f999aca4-497f-432e-9c98-d4e0081a57ca}")), "LotSpec Server", dpServer)

        ' Created here: ExternalEvent.Create needs the API context OnStartup provides.
        solveEvent = ExternalEvent.Create(New IdleSolveHandler)
        AddHandler ui.Idling, AddressOf Idling
        Return Result.Succeeded
    End Function

    Private Sub Idling(sender As Object, e As Events.IdlingEventArgs)
        If Directory.Exists(ServerTools.GetSetting("DispatchQueueFolder")) Then solveEvent.Raise()
    End Sub

    Public Function OnShutdown(ui As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        RemoveHandler ui.Idling, AddressOf Idling
        Return Result.Succeeded
    End Function
End Class
