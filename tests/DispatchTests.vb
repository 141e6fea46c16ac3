Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Revit

''' <summary>
''' These tests cover the job queue folder: claiming, running, completing and failing jobs,
''' blueprint solve items, and the server's idle polling.
''' </summary>
Public Class DispatchTests
    Inherits TempFolderTest

    Private ReadOnly queue As New DirectoryInfo(Path.Combine(dir, "Queue"))
    ''' <summary>
    ''' Both the queue and the project folder the jobs point at live in the temp folder. The queue
    ''' is created only by the code that needs it.
    ''' </summary>
    Private ReadOnly project As String = Path.Combine(dir, "Lot12")

    ''' <summary>Queues a note as a workstation would, with the job file's attributes IdleSolveHandler reads.</summary>
    Private Sub AddJob(name As String, jobType As String, Optional items As IEnumerable(Of XElement) = Nothing)
        Directory.CreateDirectory(queue.FullName)
        ' JobDirectory names the project folder, where the note is later expected to find
        ' lotspec.xml.
        Dim x = <Job ServerType="Solve" JobType=<%= jobType %> JobName=<%= name %> JobDirectory=<%= project %>
                    RevitFile="Lot12.rvt" MirrorPlan="false" NotifyEmailAddress="pm@example.com" ExportIFC="true">
                    <Options><Option>A1</Option></Options>
                </Job>
        ' XElement.Add ignores Nothing, so a plain job gets no extra items.
        x.Add(items)
        x.Save(Path.Combine(queue.FullName, name & ".xml"))
    End Sub

    <Fact>
    Public Sub QueuedJobIsClaimedOnceThenCompletedOrFailed()
        AddJob("Lot 12", "Job")
        ' A truncated job file sits in the queue as well. The test expects it never to be
        ' returned, while the good job still is.
        File.WriteAllText(Path.Combine(queue.FullName, "half-written.xml"), "<Job ServerType=""Solve""")

        Dim note = DispatchTools.GetNextDispatchNote(ServerType.Solve, queue)
        ' Two reads before any claim both return the same note, as two servers polling at once
        ' would see it.
        Dim sameNoteOnOtherServer = DispatchTools.GetNextDispatchNote(ServerType.Solve, queue)
        Assert.Equal("Lot 12", note.JobName)
        Assert.Equal(JobType.Job, note.JobType)
        ' The job names no lotspec file, so its path is expected to be derived from JobDirectory.
        Assert.Equal(Path.Combine(project, "lotspec.xml"), note.LotSpecFile.FullName)
        Assert.Equal("pm@example.com", note.NotifyEmailAddress)
        Assert.True(note.ExportIFC)
        ' The job has no ExportXray attribute, and the missing attribute reads as False.
        Assert.False(note.ExportXray)

        ' When asked with True, the session folder is expected to exist afterwards.
        Dim session = DispatchTools.GetServerSessionDispatchDir(queue, True)
        Assert.True(session.Exists)
        Assert.True(DispatchTools.DispatchJob(note, session))
        ' Only the first claim wins. Another server's claim and a repeat by the same server both
        ' give False, and the queue then offers nothing.
        Assert.False(DispatchTools.DispatchJob(sameNoteOnOtherServer, New DirectoryInfo(Path.Combine(queue.FullName, "Running", "other"))))
        Assert.False(DispatchTools.DispatchJob(note, session))
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.Solve, queue))
        ' After the claim, note.JobFile still leads to a job file that keeps its original
        ' attributes.
        Assert.Equal("Lot12.rvt", XDocument.Load(note.JobFile.FullName).Root.@RevitFile)
        ' A running job still appears in the list, with a status that says where it runs.
        Assert.StartsWith("Running on ", DispatchTools.GetDispatchNotes(queue).Single().Status)

        DispatchTools.CompleteJob(note, queue)
        AddJob("Lot 13", "Job")
        Dim failing = DispatchTools.GetNextDispatchNote(ServerType.Solve, queue)
        Assert.True(DispatchTools.DispatchJob(failing, session))
        DispatchTools.FailJob(failing, queue, "RevitFile is missing.")
        ' FailJob is called twice, as both an inner and an outer handler might call it. The
        ' expected list still has one Failed entry carrying the first message.
        DispatchTools.FailJob(failing, queue, "second call from the outer catch")

        Dim jobs = DispatchTools.GetDispatchNotes(queue)
        Assert.Equal({"Lot 12 Completed", "Lot 13 Failed"}, jobs.Select(Function(j) j.JobName & " " & j.Status))
        Assert.Equal("RevitFile is missing.", jobs(1).ErrorMessage)
        ' Once both jobs have finished, the session folder holds no files.
        Assert.Empty(session.GetFiles())
    End Sub

    <Fact>
    Public Sub EmptyOrMissingQueueGivesNothing()
        ' A queue folder that does not exist gives Nothing and an empty list without throwing, and
        ' so does an empty one.
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.Solve, queue))
        Assert.Empty(DispatchTools.GetDispatchNotes(queue))
        queue.Create()
        Assert.Null(DispatchTools.GetNextDispatchNote(ServerType.Solve, queue))
    End Sub

    <Fact>
    Public Sub BlueprintNoteCarriesItsSolveItems()
        ' The project gets a minimal lotspec.xml with a single group LOT and a single set STD.
        Directory.CreateDirectory(project)
        Dim lspec = <LotSpec>
                        <OptionGroups><OptionGroup Code="LOT" Name="Lot"><Option Code="A1"/><Option Code="A2"/></OptionGroup></OptionGroups>
                        <OptionSets><OptionSet Code="STD"><Option Code="A1"/></OptionSet></OptionSets>
                    </LotSpec>
        lspec.Save(Path.Combine(project, "lotspec.xml"))
        ' One item names its set in lower case (std), and the other names a set (GONE) that
        ' lotspec.xml lacks.
        AddJob("Plans", "Blueprint", <x><SolveItem SourceFile="Plan A.rvt" OptSet="std"/><SolveItem SourceFile="Plan B.rvt" OptSet="GONE"/></x>.Elements())

        Dim items = DispatchTools.GetNextDispatchNote(ServerType.Solve, queue).SolveItems
        ' SourceFile paths are made absolute against the job's project folder.
        Assert.Equal({Path.Combine(project, "Plan A.rvt"), Path.Combine(project, "Plan B.rvt")}, items.Select(Function(i) i.SourceFile.FilePath))
        ' std resolves to STD, and its option is linked to group LOT. GONE keeps its code but has
        ' no options.
        Assert.Equal("STD", items(0).OptSet.Code)
        Assert.Equal("LOT", items(0).OptSet.OptSels.Single().OptGroup.Code)
        Assert.Equal("GONE", items(1).OptSet.Code)
        Assert.Empty(items(1).OptSet.OptSels)
    End Sub

    ''' <summary>
    ''' The server's Idling, as Revit raises it: it always asks to be raised again, and raises the
    ''' solve event only with a saved model active, at most once in a few seconds.
    ''' </summary>
    <Fact>
    Public Sub ServerPollsTheQueueOnlyWithASavedModelActive()
        ' The server reads its queue folder from a settings file under the user's application
        ' data. The test keeps what was there and puts it back in Finally.
        Dim settingsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LotSpec", "LotSpecRevitServer.settings.xml")
        Dim saved = If(File.Exists(settingsFile), File.ReadAllText(settingsFile), Nothing)
        Try
            queue.Create()
            Directory.CreateDirectory(Path.GetDirectoryName(settingsFile))
            Call <Settings><DispatchQueueFolder><%= queue.FullName %></DispatchQueueFolder></Settings>.Save(settingsFile)
            Dim server As New Server.ExtApp()
            Dim raised As New RecordingHandler()
            Dim field = Function(name As String) GetType(Server.ExtApp).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' The private solveEvent field is replaced with an event wrapping a counter, so raises
            ' can be counted without running a solve.
            field("solveEvent").SetValue(server, ExternalEvent.Create(raised))
            ' idle invokes the private Idling handler. With afterAWhile set, lastRaised is reset
            ' to the earliest date so that the time limit cannot hold back a raise.
            Dim idle = Function(ui As UIApplication, afterAWhile As Boolean)
                           If afterAWhile Then field("lastRaised").SetValue(server, Date.MinValue)
                           Dim e As New Events.IdlingEventArgs()
                           GetType(Server.ExtApp).GetMethod("Idling", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(server, {ui, e})
                           Return e.RaiseWithoutDelay
                       End Function
            Dim app As New Autodesk.Revit.ApplicationServices.Application()
            ' With no document, and then with a document whose path is empty, both calls still
            ' return True, but neither raises the event.
            Assert.True(idle(New UIApplication(app), True))
            Assert.True(idle(New UIApplication(New Document("", app)), True))
            Assert.Equal(0, raised.Count)
            Dim session = New UIApplication(New Document(Path.Combine(dir, "Server.rvt"), app))
            ' The second call keeps the lastRaised just set, so only one raise is expected. And,
            ' not AndAlso, makes sure both calls run.
            Assert.True(idle(session, True) And idle(session, False))
            Assert.Equal(1, raised.Count)
        Finally
            If saved Is Nothing Then File.Delete(settingsFile) Else File.WriteAllText(settingsFile, saved)
        End Try
    End Sub

    ''' <summary>
    ''' This handler counts Execute calls. ExternalEvent.Create wraps it in place of the server's
    ''' solve handler.
    ''' </summary>
    Private Class RecordingHandler
        Implements IExternalEventHandler
        Public Count As Integer

        Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
            Count += 1
        End Sub

        Public Function GetName() As String Implements IExternalEventHandler.GetName
            Return "Recording"
        End Function
    End Class
End Class
