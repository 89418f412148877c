' Requests of the external-event handlers. None starts at 0 so a default-valued variable matches
' no request; SolveRequest starts with None because SolveHistory.xml stores it as an Integer.
Public Enum SolveRequest
    None
    PreviewSolve
    SolveActiveProject
    SolveMultipleProjects
    SolveOptionSets
End Enum

Public Enum SolveHistoryRequest
    Refresh = 1
    PurgeSolveLogs
    SelectFailingElements
    ShowFailingElements
    SelectAdditionalElements
    ShowAdditionalElements
End Enum

Public Enum BatchOptionBrowserRequest
    Refresh = 1
    SelectElements
    ShowElements
    ExcludeObjects
    IncludeObjects
    RemoveExcludeObjects
    RemoveIncludeObjects
    AddPropertyOption
    EditPropertyOption
    DeletePropertyOption
End Enum

Public Enum OptionBrowserRequest
    Refresh = 1
    SelectElements
    ShowElements
    EditOptionTool
    RemoveOptionTool
End Enum

Public Enum QuickSheetsRequest
    RefreshAll = 1
    OpenSheet
    EditSheet
    CloneSheet
    DeleteSheet
    InsertView
    PurgeViews
End Enum

Public Enum EditOptionsPanelRequest
    RefreshMainPage = 1
    FindReplace
    RenameOptionSet
End Enum

Public Enum DynomiteRequest
    Execute = 1
End Enum

Public Enum EditObjectOptRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherObjectOpt
End Enum

Public Enum EditPropertyOptRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherPropertyOpt
End Enum

Public Enum EditTextOptRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherTextOpt
End Enum

Public Enum EditTransOptRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherTransformOpt
    SelRotatePlanes
    SelMirrorPlane
End Enum

Public Enum EditScopeBoxOptRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherScopeBox
    SelFromPlanes
    SelToPlanes
End Enum

Public Enum EditExtOpeningAutoDimRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    PickAnotherExtOpeningAutoDimOpt
End Enum

Public Enum EditIntAutoDimLineRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
    SelectDimensionLine
    SelectOffsetLine
    RemoveOffsetLine
    RemoveAll
End Enum

Public Enum EditIntAutoDimWallOverrideRequest
    Save = 1
    SaveAndClose
    Close
    RefreshLabels
End Enum

Public Enum SelObjectOptRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum SelPropertyOptRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum SelTextOptRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum SelTransOptRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum SelExtOpeningAutoDimRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum SelIntAutoDimWallOverrideRequest
    SelChanged = 1
    ShowEditDialog
    RemoveOpt
End Enum

Public Enum OptionToolType
    ObjectOption
    PropertyOption
    TextOption
    TransformOption
    ScopeBoxOption
    GlobalParameterOption
    WorksetOption
    ExtOpeningAutoDim
    IntAutoDimLine
    IntAutoDimWallOverride
End Enum

Public Enum ViewGroupType
    SolveViews
    ExportViews
End Enum

''' <summary>Which elements' property options to collect: all, those outside groups, or those in groups.</summary>
Public Enum PropertyOptionCollectMode
    All
    ExcludeGroups
    GroupsOnly
End Enum

''' <summary>Stored as an Integer; views keep -1 for unset.</summary>
Public Enum IntAutoDimWallMode
    BothCores = 1
    InteriorCoreOnly = 2
    ExteriorCoreOnly = 3
    zUnSet = -1
End Enum

''' <summary>
''' Side of the plan an auto-dimension belongs to. It sits in LotSpec.Revit so that it, not WPF's
''' Orientation, is what code in LotSpec.Revit finds. An unset value reads as None.
''' </summary>
Public Enum Orientation
    None = 0
    Front
    Back
    Left
    Right
End Enum

' Master-set view map choices; the member names are shown in the UI and the values are stored.
Public Enum MasterSetViewMapSourceViewType
    View = 1
    Sheet = 2
End Enum

Public Enum MasterSetViewMapSourceValueType
    Parameter = 1
    OptionSet = 2
    Custom = 3
End Enum

Public Enum OptionSetValueType
    Code = 1
    Name = 2
    Description = 3
End Enum
