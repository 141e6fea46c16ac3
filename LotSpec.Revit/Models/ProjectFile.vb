Namespace Models
''' <summary>
''' A project file record in lotspec.xml: the project's file name (no folder, no extension), the
''' name its solved copy gets ("" = FileName) and the rule under which that name applies.
''' </summary>
Public Class ProjectFile
    Public Property FilePath As String
    Public Property FileName As String
    Public Property SolvedFileName As String
    Public Property Rule As String
    Public Property Id As String

    Public Sub New(filePath As String, fileName As String, solvedFileName As String, rule As String, id As String)
        Me.FilePath = filePath
        Me.FileName = fileName
        Me.SolvedFileName = solvedFileName
        Me.Rule = rule
        Me.Id = id
    End Sub
End Class

''' <summary>
''' A Dynamo script or macro ("Module/Macro") from lotspec.xml that runs at a phase of every solve
''' whose options satisfy Rule (empty = always). A relative RoutinePath is relative to the folder
''' of lotspec.xml.
''' </summary>
Public Class RevitSolveRoutine
    Public Enum SolveRoutinePhase
        PreSolve
        PostSolve_PreMirror
        PostSolve_PostMirror
    End Enum

    Public Enum SolveRoutineType
        DynamoScript
        ApplicationMacro
        DocumentMacro
    End Enum

    Public Property Phase As SolveRoutinePhase
    Public Property SortOrder As Integer
    Public Property Rule As String = ""
    Public Property RoutineType As SolveRoutineType
    Public Property RoutinePath As String = ""
    Public Property IsRelativePath As Boolean
End Class
End Namespace
