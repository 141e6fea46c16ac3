' Stand-in for the Revit API (Autodesk.Revit.DB enumerations): only the values the add-in uses.
' Values keep Revit's integers where the add-in stores or compares them; the enums it lists with
' Enum.GetValues (WallLocationLine, SpacingRuleJustification, ViewDiscipline, ShowHiddenLinesValues,
' HorizontalTextAlignment, LeaderAtachement) have all their members.
Namespace Autodesk.Revit.DB
    Public Enum BuiltInParameter
        INVALID = -1
        ELEM_FAMILY_AND_TYPE_PARAM = -1002052
        WALL_KEY_REF_PARAM = -1001122
        SKETCH_PLANE_PARAM = -1002063
        VIEW_NAME = -1005112
        VIEW_ASSOCIATED_LEVEL_NAME = -1005113
        VIEW_DISCIPLINE = -1005163
        VIEWER_SHEET_NUMBER = -1005201
        VIEWER_VOLUME_OF_INTEREST_CROP = -1006964
        TEXT_ALIGN_HORZ = -1006509
        TEXT_ALIGN_VERT = -1006510
        DATUM_TEXT = -1008000
        CLINE_SUBCATEGORY = -1012210
        STRUCTURAL_ANALYTICAL_MODEL = -1018300
    End Enum

    Public Enum BuiltInCategory
        INVALID = -1
        OST_Walls = -2000011
        OST_Windows = -2000014
        OST_Doors = -2000023
        OST_Lines = -2000051
        OST_GenericAnnotation = -2000150
        OST_Levels = -2000240
        OST_Views = -2000279
        OST_TextNotes = -2000300
        OST_SectionBox = -2000301
        OST_Cameras = -2000500
        OST_CLines = -2000530
        OST_Sheets = -2003100
        OST_ProjectInformation = -2003101
        OST_VolumeOfInterest = -2006000
    End Enum

    Public Enum ElementTypeGroup
        LinearDimensionType = 10
        TextNoteType = 12
    End Enum

    Public Enum StorageType
        None = 0
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum

    Public Enum ParameterType
        Invalid = 0
        YesNo = 10
    End Enum

    Public Enum UnitType
        UT_Length = 0
        UT_Angle = 3
    End Enum

    Public Enum DisplayUnitType
        DUT_DECIMAL_INCHES = 4
        DUT_DECIMAL_DEGREES = 14
    End Enum

    Public Enum ViewType
        Undefined = 0
        ProjectBrowser = 7
        DraftingView = 10
        SystemBrowser = 12
    End Enum

    Public Enum ViewFamily
        Drafting = 110
    End Enum

    Public Enum ViewDuplicateOption
        Duplicate = 0
    End Enum

    Public Enum ImportPlacement
        Origin = 0
        Centered = 1
    End Enum

    Public Enum PlanViewPlane
        CutPlane = 1
        BottomClipPlane = 2
    End Enum

    Public Enum DimensionStyleType
        Linear = 0
    End Enum

    Public Enum TextNoteLeaderTypes
        TNLT_STRAIGHT_R = 2
    End Enum

    Public Enum HorizontalTextAlignment
        Left = 0
        Right = 1
        Center = 2
    End Enum

    Public Enum LeaderAtachement
        TopLine = 0
        Midpoint = 1
        BottomLine = 2
    End Enum

    Public Enum WallLocationLine
        WallCenterline = 0
        CoreCenterline = 1
        FinishFaceExterior = 2
        FinishFaceInterior = 3
        CoreExterior = 4
        CoreInterior = 5
    End Enum

    Public Enum SpacingRuleJustification
        Center = 2
        Beginning = 4
        [End] = 5
    End Enum

    Public Enum ViewDiscipline
        Architectural = 1
        Structural = 2
        Mechanical = 4
        Electrical = 8
        Plumbing = 16
        Coordination = 4095
    End Enum

    Public Enum ShowHiddenLinesValues
        None = 0
        ByDiscipline = 1
        All = 2
    End Enum

    ''' <summary>
    ''' Revit's FailureSeverity also has DocumentCorruption, which this stub lacks.
    ''' </summary>
    Public Enum FailureSeverity
        None = 0
        Warning = 1
        [Error] = 2
    End Enum

    ''' <summary>
    ''' Revit's FailureProcessingResult also has WaitForUserInput, which this stub lacks.
    ''' </summary>
    Public Enum FailureProcessingResult
        [Continue] = 0
        ProceedWithCommit = 1
        ProceedWithRollBack = 3
    End Enum

    ''' <summary>
    ''' Revit's TransactionStatus also has Pending, Error and Proceed, which this stub lacks.
    ''' </summary>
    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    Public Enum LineScaling
        PaperSpace = 2
    End Enum

    Public Enum IFCVersion
        IFCBCA = 1
    End Enum

    Public Enum PathType
        Absolute = 0
        Relative = 1
    End Enum

    Public Enum ExternalFileReferenceType
        CADLink = 1
        RevitLink = 2
    End Enum

    Public Enum LinkLoadResultType
        LinkLoaded = 0
        LinkNotFound = 3
    End Enum
End Namespace
