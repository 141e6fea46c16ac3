''' <summary>
''' What a SolveLog records; None for logs that only collect the Revit failures of a settings save.
''' </summary>
Public Enum SolveRequest
    None
    SolveProject
    SolveMultipleProjects
    SolveOptionSets
    PreviewSolve
End Enum

Namespace Enums
    ''' <summary>
    ''' Wall side on which an exterior opening is dimensioned; None when a condition does not apply.
    ''' </summary>
    Public Enum ExtPosition
        None
        WallFront
        WallBack
        WallLeft
        WallRight
    End Enum
End Namespace
