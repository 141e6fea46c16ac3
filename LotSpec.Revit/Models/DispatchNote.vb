Imports System.IO

Namespace Models
''' <summary>
''' A job of the solve server's dispatch queue, as DispatchTools reads it from its note file
''' (JobFile), which moves from folder to folder while the job runs.
''' </summary>
Public Class DispatchNote
    Public Property ServerType As ServerType
    Public Property JobType As JobType
    Public Property JobName As String
    ''' <summary>The project folder: lotspec.xml, a Job's RevitFile and its SOLVED output are there.</summary>
    Public Property JobDirectory As DirectoryInfo
    Public Property JobFile As FileInfo
    Public Property LotSpecFile As FileInfo
    ''' <summary>Blueprint jobs only (Nothing for a Job).</summary>
    Public Property SolveItems As List(Of SolveItem)
    Public Property ExportXray As Boolean
    Public Property ExportIFC As Boolean
    Public Property NotifyEmailAddress As String
    ''' <summary>Queued, Running on &lt;server session&gt;, Completed or Failed.</summary>
    Public Property Status As String
    ''' <summary>Why the job failed (FailJob); Nothing otherwise.</summary>
    Public Property ErrorMessage As String
End Class
End Namespace
