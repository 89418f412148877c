' Stand-in for the Revit API (RevitAPI.dll): the enums the add-ins name (DB, ExtensibleStorage, Attributes) and the two attributes.
' BuiltInCategory/BuiltInParameter carry the members the add-ins name and the categories of the stand-in's own elements.
Namespace Autodesk.Revit.DB

    ''' <summary>
    ''' Only a small subset of Revit's categories is named here, so a category value that Revit
    ''' defines but this enum does not name still casts to a BuiltInCategory, only without a member
    ''' name.
    ''' </summary>
    Public Enum BuiltInCategory
        INVALID = -1
        OST_Walls = -2000011
        OST_Windows = -2000014
        OST_Doors = -2000023
        OST_Lines = -2000051
        OST_GenericAnnotation = -2000150
        OST_Levels = -2000240
        OST_Dimensions = -2000260
        OST_Views = -2000279
        OST_TextNotes = -2000300
        OST_Cameras = -2000500
        OST_Viewports = -2000510
        OST_CLines = -2000530
        OST_ScheduleGraphics = -2000570
        OST_Schedules = -2000573
        OST_RvtLinks = -2001352
        OST_Sheets = -2003100
        OST_ProjectInformation = -2003101
        OST_VolumeOfInterest = -2006000
    End Enum

    ''' <summary>
    ''' As with BuiltInCategory, only a small subset of Revit's built-in parameters is named here.
    ''' </summary>
    Public Enum BuiltInParameter
        INVALID = -1
        INSTANCE_FREE_HOST_PARAM = -1001609
        VIEW_ASSOCIATED_LEVEL = -1005110
        VIEW_NAME = -1005112
        VIEW_DESCRIPTION = -1005113
        VIEW_TEMPLATE = -1005125
        VIEW_DETAIL_LEVEL = -1005131
        VIEWPORT_SHEET_NUMBER = -1005150
        VIEWPORT_SHEET_NAME = -1005151
        VIEW_NUMBER = -1005153
        VIEW_GROUP = -1005160
        VIEW_GROUP_NAME = -1005161
        VIEWER_AS_SHEET_VIEW_GROUP_NAME = -1005162
        VIEW_FAMILY = -1005165
        WITNS_LINE_EXTENSION = -1006101
        TEXT_SIZE = -1006105
        TEXT_FONT = -1006106
        TEXT_BACKGROUND = -1006107
        TEXT_DIST_TO_LINE = -1006109
        TEXT_WIDTH_SCALE = -1006110
        DIM_LEADER_ARROWHEAD = -1006111
        DIM_ARROWHEAD_GAP_PLUS_DIM_LINE_GAP_TO_TEXT = -1006125
        DIM_ARROW_HEAD_LENGTH = -1006126
        DIM_OVERRIDE_LINE_GAP_VALUE = -1006127
        SPOTS_LINE_GAP = -1006128
        LINE_FORMAT_DRAWN_BY_STYLE = -1006129
        ARROW_SIZE = -1006201
        CLINE_SUBCATEGORY = -1011201
        STRUCTURAL_ANALYTICAL_MODEL = -1018006
        VOLUME_OF_INTEREST_NAME = -1152301
        VIEWER_VOLUME_OF_INTEREST_CROP = -1152309
        DATUM_VOLUME_OF_INTEREST = -1152310
    End Enum

    Public Enum CategoryType
        Invalid = 0
        Model = 1
        Annotation = 2
        Internal = 3
        AnalyticalModel = 4
    End Enum

    Public Enum ViewType
        Undefined = 0
        FloorPlan = 1
        CeilingPlan = 2
        Elevation = 3
        ThreeD = 4
        Schedule = 5
        DrawingSheet = 6
        ProjectBrowser = 7
        Report = 8
        DraftingView = 10
        Legend = 11
        SystemBrowser = 12
        EngineeringPlan = 115
        AreaPlan = 116
        Section = 117
        Detail = 118
        CostReport = 119
        LoadsReport = 120
        PresureLossReport = 121
        ColumnSchedule = 122
        PanelSchedule = 123
        Walkthrough = 124
        Rendering = 125
    End Enum

    Public Enum ViewFamily
        Invalid = 0
        ThreeDimensional
        Walkthrough
        ImageView
        Schedule
        CostReport
        Sheet
        Legend
        Drafting
        FloorPlan
        CeilingPlan
        AreaPlan
        StructuralPlan
        Section
        Elevation
        Detail
    End Enum

    Public Enum StorageType
        None = 0
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum

    Public Enum ElementTypeGroup
        ViewTypeFloorPlan
        ViewTypeCeilingPlan
        ViewTypeStructuralPlan
        ViewTypePlan
        LinearDimensionType
        DimensionType
        TextNoteType
        ViewportType
    End Enum

    Public Enum WorksetKind
        OtherWorkset = 0
        UserWorkset = 1
        FamilyWorkset = 2
        StandardWorkset = 3
        ViewWorkset = 4
    End Enum

    Public Enum FailureSeverity
        None = 0
        Warning = 1
        [Error] = 2
        DocumentCorruption = 3
    End Enum

    Public Enum FailureProcessingResult
        [Continue] = 0
        ProceedWithRollBack = 1
        ProceedWithCommit = 2
        WaitForUserInput = 3
    End Enum

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
        Pending = 4
        [Error] = 5
        Proceed = 6
    End Enum

    Public Enum IFCVersion
        [Default] = 0
        IFC2x3CV2 = 21
        IFC4 = 25
        IFC4DTV = 28
    End Enum

    Public Enum ViewDetailLevel
        Undefined = 0
        Coarse = 1
        Medium = 2
        Fine = 3
    End Enum

    Public Enum DisplayStyle
        Undefined = 0
        Wireframe = 1
        HLR = 2
        Shading = 3
    End Enum

    Public Enum PlanViewPlane
        TopClipPlane = 0
        CutPlane = 1
        BottomClipPlane = 2
        UnderlayBottom = 3
        ViewDepthPlane = 4
    End Enum

    Public Enum HorizontalTextAlignment
        Left = 64
        Center = 128
        Right = 256
    End Enum

    Public Enum VerticalTextAlignment
        Top = 512
        Middle = 1024
        Bottom = 2048
    End Enum

    Public Enum GraphicsStyleType
        Projection = 1
        Cut = 2
    End Enum

    Public Enum LinkedFileStatus
        Invalid = 0
        NotFound
        Unloaded
        Loaded
        InClosedWorkset
        LocallyUnloaded
        Imported
    End Enum

    Public Enum PathType
        Relative = 0
        Absolute = 1
        Server = 2
    End Enum

    Public Enum ExternalFileReferenceType
        CADLink = 0
        DWFMarkup
        Decal
        RevitLink
        KeynoteTable
        AssemblyCodeTable
    End Enum

    Public Enum LinkLoadResultType
        LinkLoaded = 0
        LinkNotFound
        LinkOpenError
    End Enum

    Public Enum DetachFromCentralOption
        DoNotDetach = 0
        DetachAndPreserveWorksets
        DetachAndDiscardWorksets
    End Enum

    Public Enum ImportColorMode
        Inverted = 0
        Preserved
        BlackAndWhite
    End Enum

    Public Enum LineScaling
        ModelSpace = 0
        PaperSpace
        ViewScale
    End Enum

    Public Enum ShellLayerType
        Exterior = 0
        Interior = 1
    End Enum

    Public Enum SetComparisonResult
        Disjoint = 2
        Overlap = 4
        Subset = 8
        Superset = 16
        Equal = 64
    End Enum

    Public Enum TextNoteLeaderTypes
        TNLT_STRAIGHT_L = 0
        TNLT_STRAIGHT_R
        TNLT_ARC_L
        TNLT_ARC_R
    End Enum

    Public Enum DimensionStyleType
        Linear = 0
        Angular
        Radial
        ArcLength
    End Enum

    Public Enum ViewDuplicateOption
        Duplicate = 0
        AsDependent
        WithDetailing
    End Enum

    Public Enum FamilyPlacementType
        OneLevelBased = 0
        OneLevelBasedHosted
        TwoLevelsBased
        ViewBased
        WorkPlaneBased
        CurveBased
        CurveBasedDetail
        CurveDrivenStructural
        Adaptive
        Invalid
    End Enum

    Public Enum WallKind
        Unknown = -1
        Basic = 0
        Curtain = 1
        Stacked = 2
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
        Beginning = 0
        Center = 1
        [End] = 2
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

    Public Enum LeaderAtachement
        TopLine = 0
        Midpoint = 1
        BottomLine = 2
    End Enum

End Namespace

Namespace Autodesk.Revit.DB.ExtensibleStorage

    Public Enum AccessLevel
        [Public] = 1
        Vendor = 2
        Application = 3
    End Enum

    Public Enum ContainerType
        Simple = 0
        Array = 1
        Map = 2
    End Enum

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual = 1
        [ReadOnly] = 2
    End Enum

    Public Enum RegenerationOption
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub

        Public ReadOnly Property Mode As TransactionMode
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute

        Public Sub New(regenerationOption As RegenerationOption)
            Me.Option = regenerationOption
        End Sub

        Public ReadOnly Property [Option] As RegenerationOption
    End Class

End Namespace
