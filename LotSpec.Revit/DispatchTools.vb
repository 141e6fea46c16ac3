Imports System.IO
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

''' <summary>
''' The solve server's dispatch queue: a shared folder (DispatchQueueFolder) with one XML note per job.
''' <code>
''' &lt;queue&gt;\*.xml                          queued, taken oldest first
''' &lt;queue&gt;\Running\&lt;machine-process&gt;\*.xml  claimed by that server session
''' &lt;queue&gt;\Completed\*.xml, &lt;queue&gt;\Failed\*.xml (with an Error attribute)
''' </code>
''' A note (the root's name is free; IdleSolveHandler reads RevitFile, JobName, MirrorPlan, Options and Output):
''' <code>
''' &lt;Job ServerType="Solve" JobType="Job" JobName="Lot 12" JobDirectory="\\srv\Lot12" RevitFile="Lot12.rvt"
'''      MirrorPlan="false" NotifyEmailAddress="a@example.com" ExportXray="false" ExportIFC="false"&gt;
'''   &lt;Options&gt;&lt;Option&gt;A1&lt;/Option&gt;&lt;/Options&gt;
'''   &lt;Output&gt;&lt;Name&gt;Lot 12&lt;/Name&gt;&lt;Location/&gt;&lt;DWF&gt;true&lt;/DWF&gt;&lt;DWFx&gt;false&lt;/DWFx&gt;&lt;/Output&gt;
''' &lt;/Job&gt;
''' </code>
''' A Blueprint note has &lt;SolveItem SourceFile="Plan A.rvt" OptSet="STD"/&gt; children instead.
''' Paths may be relative to JobDirectory; LotSpecFile defaults to JobDirectory\lotspec.xml.
''' </summary>
Public Module DispatchTools
    Private Const RunningFolder As String = "Running"
    Private Const CompletedFolder As String = "Completed"
    Private Const FailedFolder As String = "Failed"

    ''' <summary>The oldest readable queued note for server type t; Nothing when there is none.</summary>
    Public Function GetNextDispatchNote(t As ServerType, queue As DirectoryInfo) As DispatchNote
        Return ReadNotes(queue, "Queued").FirstOrDefault(Function(n) n.ServerType = t)
    End Function

    ''' <summary>Every job of the queue: queued, running, completed, then failed ones.</summary>
    Public Function GetDispatchNotes(queue As DirectoryInfo) As List(Of DispatchNote)
        Dim notes = ReadNotes(queue, "Queued").ToList()
        Dim running As New DirectoryInfo(Path.Combine(queue.FullName, RunningFolder))
        If running.Exists Then
            For Each d In running.GetDirectories()
                notes.AddRange(ReadNotes(d, "Running on " & d.Name))
            Next
        End If
        notes.AddRange(ReadNotes(New DirectoryInfo(Path.Combine(queue.FullName, CompletedFolder)), CompletedFolder))
        notes.AddRange(ReadNotes(New DirectoryInfo(Path.Combine(queue.FullName, FailedFolder)), FailedFolder))
        Return notes
    End Function

    ''' <summary>This Revit session's folder under Running (machine name and process id).</summary>
    Public Function GetServerSessionDispatchDir(queue As DirectoryInfo, create As Boolean) As DirectoryInfo
        Dim dir As New DirectoryInfo(Path.Combine(queue.FullName, RunningFolder, $"{Environment.MachineName}-{System.Diagnostics.Process.GetCurrentProcess().Id}"))
        If create Then dir.Create()
        Return dir
    End Function

    ''' <summary>
    ''' Claims the job by moving its note into sessionDir. A move is a rename, so when two servers
    ''' read the same note only one gets it; False for the other (the note is gone).
    ''' </summary>
    Public Function DispatchJob(note As DispatchNote, sessionDir As DirectoryInfo) As Boolean
        Try
            Return MoveNote(note, sessionDir.FullName)
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Sub CompleteJob(note As DispatchNote, queue As DirectoryInfo)
        MoveNote(note, Path.Combine(queue.FullName, CompletedFolder))
    End Sub

    ''' <summary>Moves the note to Failed with msg as its Error attribute (once: a failed note stays put).</summary>
    Public Sub FailJob(note As DispatchNote, queue As DirectoryInfo, msg As String)
        If Not MoveNote(note, Path.Combine(queue.FullName, FailedFolder)) Then Return
        Dim x = XDocument.Load(note.JobFile.FullName)
        x.Root.SetAttributeValue("Error", msg)
        x.Save(note.JobFile.FullName)
        note.ErrorMessage = msg
    End Sub

    ''' <summary>Moves the note file into dir, replacing a note of that name; False when it is gone or there already.</summary>
    Private Function MoveNote(note As DispatchNote, dir As String) As Boolean
        Dim dest = Path.Combine(Path.GetFullPath(dir), note.JobFile.Name)
        If Not File.Exists(note.JobFile.FullName) OrElse String.Equals(dest, note.JobFile.FullName, StringComparison.OrdinalIgnoreCase) Then Return False
        Directory.CreateDirectory(dir)
        If File.Exists(dest) Then File.Delete(dest)
        File.Move(note.JobFile.FullName, dest)
        note.JobFile = New FileInfo(dest)
        Return True
    End Function

    ''' <summary>The notes in dir, oldest first, read as they are taken; a note that cannot be read (still being written, malformed) is left out.</summary>
    Private Iterator Function ReadNotes(dir As DirectoryInfo, status As String) As IEnumerable(Of DispatchNote)
        If dir Is Nothing OrElse Not Directory.Exists(dir.FullName) Then Return
        For Each fi In dir.GetFiles("*.xml").OrderBy(Function(f) f.LastWriteTimeUtc).ThenBy(Function(f) f.Name)
            Dim note As DispatchNote = Nothing
            Try
                note = ReadNote(fi)
                note.Status = status
            Catch ex As Exception
                Continue For
            End Try
            Yield note
        Next
    End Function

    Private Function ReadNote(fi As FileInfo) As DispatchNote
        Dim x = XDocument.Load(fi.FullName).Root
        Dim jobDir As New DirectoryInfo(CStr(x.Attribute("JobDirectory")))
        Dim note As New DispatchNote With {
            .ServerType = [Enum].Parse(GetType(ServerType), CStr(x.Attribute("ServerType")), True),
            .JobType = [Enum].Parse(GetType(JobType), CStr(x.Attribute("JobType")), True),
            .JobName = If(CStr(x.Attribute("JobName")), Path.GetFileNameWithoutExtension(fi.Name)),
            .JobDirectory = jobDir,
            .JobFile = fi,
            .LotSpecFile = New FileInfo(Path.Combine(jobDir.FullName, If(CStr(x.Attribute("LotSpecFile")), "lotspec.xml"))),
            .ExportXray = CBool(If(CStr(x.Attribute("ExportXray")), "False")),
            .ExportIFC = CBool(If(CStr(x.Attribute("ExportIFC")), "False")),
            .NotifyEmailAddress = If(CStr(x.Attribute("NotifyEmailAddress")), ""),
            .ErrorMessage = CStr(x.Attribute("Error"))}
        If note.JobType = JobType.Blueprint Then ReadSolveItems(note, x)
        Return note
    End Function

    ''' <summary>
    ''' Each SolveItem's project file and option set (from LotSpecFile; a set it does not list
    ''' solves with no options of its own).
    ''' </summary>
    Private Sub ReadSolveItems(note As DispatchNote, x As XElement)
        Dim sets = LotSpecXml.GetOptSets(note.LotSpecFile.FullName)
        note.SolveItems = New List(Of SolveItem)
        For Each e In x.Elements("SolveItem")
            Dim code = CStr(e.Attribute("OptSet"))
            note.SolveItems.Add(New SolveItem With {
                .SourceFile = New FileModel With {.FilePath = Path.Combine(note.JobDirectory.FullName, CStr(e.Attribute("SourceFile")))},
                .OptSet = If(sets.FirstOrDefault(Function(s) String.Equals(s.Code, code, StringComparison.OrdinalIgnoreCase)), New OptSet(code, ""))})
        Next
    End Sub
End Module
