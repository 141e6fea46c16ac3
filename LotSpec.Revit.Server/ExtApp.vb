Imports System.IO
Imports Autodesk.Revit.UI
Imports LotSpec.Common

''' <summary>
''' The solve server's start, for a Revit session that does nothing else: it shows the status
''' pane and, while Revit is idle with a saved model active and the dispatch queue folder
''' (ServerTools setting) exists, raises IdleSolveHandler's external event every few seconds; each
''' time it solves the next queued job.
''' </summary>
Public Class ExtApp
    Implements IExternalApplication

    Public Shared dpServer As ServerPanel
    Private solveEvent As ExternalEvent
    Private lastRaised As Date = Date.MinValue

    Public Function OnStartup(ui As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        dpServer = New ServerPanel
        ui.RegisterDockablePane(New DockablePaneId(New Guid("{f999aca4-497f-432e-9c98-d4e0081a57ca}")), "LotSpec Server", dpServer)

        ' Created here: ExternalEvent.Create needs the API context OnStartup provides.
        solveEvent = ExternalEvent.Create(New IdleSolveHandler)
        AddHandler ui.Idling, AddressOf Idling
        Return Result.Succeeded
    End Function

    Private Sub Idling(sender As Object, e As Events.IdlingEventArgs)
        ' Revit raises Idling again only after user input unless asked; the server polls unattended.
        e.SetRaiseWithoutDelay()
        If Date.Now - lastRaised < TimeSpan.FromSeconds(5) Then Return
        lastRaised = Date.Now
        Dim uidoc = CType(sender, UIApplication).ActiveUIDocument
        If uidoc Is Nothing OrElse String.IsNullOrEmpty(uidoc.Document.PathName) Then Return
        If Directory.Exists(ServerTools.GetSetting("DispatchQueueFolder")) Then solveEvent.Raise()
    End Sub

    Public Function OnShutdown(ui As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        RemoveHandler ui.Idling, AddressOf Idling
        Return Result.Succeeded
    End Function
End Class
