' Wraps Revit API objects and project-file records in WPF DependencyObject classes, so that a WPF
' interface can bind to them and be notified when a value changes. Each property keeps its value
' through a DependencyProperty registered once per class in a shared field, while every instance
' holds its own values. The constructors read the given Revit element, link type, wall type or XML
' node once and copy the values they derive into properties: paths, link status, text size and
' stored wall mode. Later changes to the source object do not reach these copies unless a caller
' sets the property again. The classes do not call one another, except that DimensionModel builds
' one DimensionSegmentModel per dimension segment.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Revit.Configuration
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB.Plumbing
Imports LC = LotSpec.Common.Models
Imports LotSpec.Common.Models

Namespace Models
    ''' <summary>
    ''' Holds one Revit dimension for display. A dimension with segments is split into one child
    ''' model per segment. A dimension without segments gets its text box measured, along with the
    ''' text's width and height in the dimension's own direction.
    ''' </summary>
    Public Class DimensionModel
        Inherits DependencyObject
        ''' <summary>
        ''' GetValue returns Object, and the getter converts it to Dimension implicitly, which
        ''' relies on late-bound conversion in Visual Basic. The other wrappers in this file use the
        ''' same pattern.
        ''' </summary>
        Public Property Dimension As Dimension
            Get
                Return GetValue(DimensionProperty)
            End Get
            Set(value As Dimension)
                SetValue(DimensionProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The registered name matches the CLR property name, which WPF bindings and the property
        ''' system need in order to find the value. The field is shared by every DimensionModel, but
        ''' each instance keeps its own value.
        ''' </summary>
        Public Shared DimensionProperty As DependencyProperty = DependencyProperty.Register("Dimension", GetType(Dimension), GetType(DimensionModel))

        ''' <summary>
        ''' Filled only when the dimension has segments. Origin uses its count to choose which
        ''' origin to read, so the constructor assigns it before anything else can read OrigX or
        ''' OrigY.
        ''' </summary>
        Public Property DimensionSegments As ObservableCollection(Of DimensionSegmentModel)
            Get
                Return GetValue(DimensionSegmentsProperty)
            End Get
            Set(value As ObservableCollection(Of DimensionSegmentModel))
                SetValue(DimensionSegmentsProperty, value)
            End Set
        End Property
        Public Shared DimensionSegmentsProperty As DependencyProperty = DependencyProperty.Register("DimensionSegments", GetType(ObservableCollection(Of DimensionSegmentModel)), GetType(DimensionModel))

        ''' <summary>
        ''' Stays Nothing when the dimension has segments, because the constructor measures text
        ''' only in the single-segment branch. Callers must check for Nothing before reading Min or
        ''' Max.
        ''' </summary>
        Public Property TextExtents As BoundingBoxXYZ
            Get
                Return GetValue(TextExtentsProperty)
            End Get
            Set(value As BoundingBoxXYZ)
                SetValue(TextExtentsProperty, value)
            End Set
        End Property
        Public Shared TextExtentsProperty As DependencyProperty = DependencyProperty.Register("TextExtents", GetType(BoundingBoxXYZ), GetType(DimensionModel))

        ''' <summary>
        ''' Measured along the dimension line rather than along the view's X axis. It keeps its
        ''' default of 0 for dimensions that have segments.
        ''' </summary>
        Public Property TextWidth As Double
            Get
                Return GetValue(TextWidthProperty)
            End Get
            Set(value As Double)
                SetValue(TextWidthProperty, value)
            End Set
        End Property
        Public Shared TextWidthProperty As DependencyProperty = DependencyProperty.Register("TextWidth", GetType(Double), GetType(DimensionModel))

        Public Property TextHeight As Double
            Get
                Return GetValue(TextHeightProperty)
            End Get
            Set(value As Double)
                SetValue(TextHeightProperty, value)
            End Set
        End Property
        Public Shared TextHeightProperty As DependencyProperty = DependencyProperty.Register("TextHeight", GetType(Double), GetType(DimensionModel))

        ''' <summary>
        ''' Passed in by the caller rather than derived from the dimension. It decides both the
        ''' orientation sent to GetTextExtents and which axis of the extents counts as width.
        ''' </summary>
        Public Property IsHorizontal As Boolean
            Get
                Return GetValue(IsHorizontalProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsHorizontalProperty, value)
            End Set
        End Property
        Public Shared IsHorizontalProperty As DependencyProperty = DependencyProperty.Register("IsHorizontal", GetType(Boolean), GetType(DimensionModel))

        ' Sort keys for dimension strings: X and Y of the origin (the first segment's for a string).
        Public ReadOnly Property OrigX As Double
            Get
                ' Each read calls Origin again, so the value follows whatever DimensionSegments
                ' holds at that moment.
                Return Origin().X
            End Get
        End Property

        Public ReadOnly Property OrigY As Double
            Get
                Return Origin().Y
            End Get
        End Property

        ''' <summary>
        ''' Uses the first segment's origin when the dimension was split into segments, which
        ''' matches the constructor's branch on d.Segments.Size. Otherwise it falls back to the
        ''' dimension's own origin.
        ''' </summary>
        Private Function Origin() As XYZ
            ' DimensionSegments must not be Nothing here. The constructor guarantees this, but a
            ' caller that sets the property to Nothing would cause a NullReferenceException.
            Return If(DimensionSegments.Count > 0, DimensionSegments(0).DimensionSegment.Origin, Dimension.Origin)
        End Function

        ''' <summary>
        ''' The view, document and orientation are only passed on to the segment models and to
        ''' GetTextExtents; they are not stored on this object.
        ''' </summary>
        Public Sub New(doc As Document, ByVal v As ViewPlan, d As Dimension, ByVal _IsHorizontal As Boolean)
            Dimension = d
            ' The collection is created before the branch, so even a dimension without segments
            ' leaves an empty collection rather than Nothing.
            DimensionSegments = New ObservableCollection(Of DimensionSegmentModel)
            IsHorizontal = _IsHorizontal
            ' A dimension string with several segments takes this branch. A single-value dimension
            ' reports zero segments and is measured as a whole below.
            If d.Segments.Size > 0 Then
                For Each seg As DimensionSegment In d.Segments
                    ' Each segment model receives this object as its parent, so it is built while
                    ' this constructor is still running and IsHorizontal is already set.
                    DimensionSegments.Add(New DimensionSegmentModel(doc, v, Me, seg))
                Next
            Else
                ' The text is measured from the dimension's type, its displayed value string and
                ' its current text position, in the given view.
                TextExtents = AutoDimTools.GetTextExtents(doc, v, d.DimensionType, d.ValueString, IsHorizontal, d.TextPosition)
                ' For example, extents from (0, 0) to (2, 0.5) give a width of 2 and a height of
                ' 0.5 for a horizontal dimension.
                If IsHorizontal Then
                    TextWidth = TextExtents.Max.X - TextExtents.Min.X
                    TextHeight = TextExtents.Max.Y - TextExtents.Min.Y
                Else
                    ' Vertical dimension text runs along Y, so the axes swap: the same extents
                    ' from (0, 0) to (2, 0.5) give a width of 0.5 and a height of 2.
                    TextWidth = TextExtents.Max.Y - TextExtents.Min.Y
                    TextHeight = TextExtents.Max.X - TextExtents.Min.X
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a Revit wall type with the wall mode read from extensible storage, plus two check
    ''' flags for the interface.
    ''' </summary>
    Public Class WallTypeModel
        Inherits DependencyObject
        Public Property WallType As WallType
            Get
                Return GetValue(WallTypeProperty)
            End Get
            Set(value As WallType)
                SetValue(WallTypeProperty, value)
            End Set
        End Property
        Public Shared WallTypeProperty As DependencyProperty = DependencyProperty.Register("WallType", GetType(WallType), GetType(WallTypeModel))

        ''' <summary>
        ''' Holds the wall mode as an EnumModel pairing display text with an integer. The value is
        ''' (\"\", -1) when the wall type stores no mode.
        ''' </summary>
        Public Shared ReadOnly IntAutoDimWallModeProperty As DependencyProperty =
    DependencyProperty.Register("IntAutoDimWallMode", GetType(EnumModel), GetType(WallTypeModel))
        Public Property IntAutoDimWallMode As EnumModel
            Get
                Return GetValue(IntAutoDimWallModeProperty)
            End Get
            Set(ByVal value As EnumModel)
                SetValue(IntAutoDimWallModeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set to True by the constructor only when the wall type carries a stored mode. Otherwise
        ''' it keeps the default of False.
        ''' </summary>
        Public Shared IsCheckedProjectLevelProperty As DependencyProperty = DependencyProperty.Register("IsCheckedProjectLevel", GetType(Boolean), GetType(WallTypeModel))
        Public Property IsCheckedProjectLevel As Boolean
            Get
                Return GetValue(IsCheckedProjectLevelProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProjectLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor never sets this flag, so it starts False and only changes when the
        ''' interface or a caller writes it.
        ''' </summary>
        Public Shared IsCheckedViewLevelProperty As DependencyProperty = DependencyProperty.Register("IsCheckedViewLevel", GetType(Boolean), GetType(WallTypeModel))
        Public Property IsCheckedViewLevel As Boolean
            Get
                Return GetValue(IsCheckedViewLevelProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedViewLevelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads the stored wall mode from the wall type's extensible storage, if there is one, and
        ''' marks the type as checked at project level.
        ''' </summary>
        Public Sub New(_type As WallType)
            WallType = _type
            ' A placeholder value, so that bindings never see Nothing when the wall type has no
            ' stored entity.
            Me.IntAutoDimWallMode = New EnumModel("", -1)
            Dim sch As Schema = MySchemas.IntAutoDimWallModeSchema()
            ' GetEntity returns an Entity object even when nothing is stored under this schema.
            ' IsValid tells the two cases apart.
            Dim e As Entity = _type.GetEntity(sch)
            If e.IsValid Then
                ' The field named Value holds an Integer, which is converted implicitly to the
                ' IntAutoDimWallMode enumeration.
                Dim i As IntAutoDimWallMode = e.Get(Of Integer)(sch.GetField("Value"))
                ' ToString gives the enumeration member's name. If the stored integer matches no
                ' member, it gives the number as text instead.
                Me.IntAutoDimWallMode = New EnumModel(i.ToString, CInt(i))
                Me.IsCheckedProjectLevel = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Describes one project file and its solved counterpart as a row in the interface: paths,
    ''' names, solve order, rule, open and existence flags, and an identifier.
    ''' </summary>
    Public Class ProjectFile
        Inherits DependencyObject
        ''' <summary>
        ''' FileExists, IsSolvedFileOpen, IsCentralFileOpen, IsChecked and IsCloudModel are not set
        ''' by either constructor, so they start False until a caller sets them.
        ''' </summary>
        Public Shared FileExistsProperty As DependencyProperty = DependencyProperty.Register("FileExists", GetType(Boolean), GetType(ProjectFile))
        Public Property FileExists As Boolean
            Get
                Return GetValue(FileExistsProperty)
            End Get
            Set(value As Boolean)
                SetValue(FileExistsProperty, value)
            End Set
        End Property

        Public Shared IsSolvedFileOpenProperty As DependencyProperty = DependencyProperty.Register("IsSolvedFileOpen", GetType(Boolean), GetType(ProjectFile))
        Public Property IsSolvedFileOpen As Boolean
            Get
                Return GetValue(IsSolvedFileOpenProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSolvedFileOpenProperty, value)
            End Set
        End Property

        Public Shared IsCentralFileOpenProperty As DependencyProperty = DependencyProperty.Register("IsCentralFileOpen", GetType(Boolean), GetType(ProjectFile))
        Public Property IsCentralFileOpen As Boolean
            Get
                Return GetValue(IsCentralFileOpenProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCentralFileOpenProperty, value)
            End Set
        End Property

        Public Shared SourceFilePathProperty As DependencyProperty = DependencyProperty.Register("SourceFilePath", GetType(String), GetType(ProjectFile))
        Public Property SourceFilePath As String
            Get
                Return GetValue(SourceFilePathProperty)
            End Get
            Set(value As String)
                SetValue(SourceFilePathProperty, value)
            End Set
        End Property

        Public Shared SolvedFilePathProperty As DependencyProperty = DependencyProperty.Register("SolvedFilePath", GetType(String), GetType(ProjectFile))
        Public Property SolvedFilePath As String
            Get
                Return GetValue(SolvedFilePathProperty)
            End Get
            Set(value As String)
                SetValue(SolvedFilePathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Kept as text exactly as supplied. Nothing in this class parses it or checks it.
        ''' </summary>
        Public Shared SolveOrderProperty As DependencyProperty = DependencyProperty.Register("SolveOrder", GetType(String), GetType(ProjectFile))
        Public Property SolveOrder As String
            Get
                Return GetValue(SolveOrderProperty)
            End Get
            Set(value As String)
                SetValue(SolveOrderProperty, value)
            End Set
        End Property

        Public Shared FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", GetType(String), GetType(ProjectFile))
        Public Property FileName As String
            Get
                Return GetValue(FileNameProperty)
            End Get
            Set(value As String)
                SetValue(FileNameProperty, value)
            End Set
        End Property

        Public Shared SolvedFileNameProperty As DependencyProperty = DependencyProperty.Register("SolvedFileName", GetType(String), GetType(ProjectFile))
        Public Property SolvedFileName As String
            Get
                Return GetValue(SolvedFileNameProperty)
            End Get
            Set(value As String)
                SetValue(SolvedFileNameProperty, value)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(ProjectFile))
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(ProjectFile))
        Public Property IsExpanded As Boolean
            Get
                Return GetValue(IsExpandedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ProjectFile))
        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(ProjectFile))
        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Shared IsCloudModelProperty As DependencyProperty = DependencyProperty.Register("IsCloudModel", GetType(Boolean), GetType(ProjectFile))
        Public Property IsCloudModel As Boolean
            Get
                Return GetValue(IsCloudModelProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCloudModelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Kept as a string. The parameterless constructor creates a new value, while the other
        ''' constructor keeps the caller's value.
        ''' </summary>
        Public Shared GUIDProperty As DependencyProperty = DependencyProperty.Register("GUID", GetType(String), GetType(ProjectFile))
        Public Property GUID As String
            Get
                Return GetValue(GUIDProperty)
            End Get
            Set(value As String)
                SetValue(GUIDProperty, value)
            End Set
        End Property

        Public Shared ToolTipProperty As DependencyProperty = DependencyProperty.Register("ToolTip", GetType(String), GetType(ProjectFile))
        Public Property ToolTip As String
            Get
                Return GetValue(ToolTipProperty)
            End Get
            Set(value As String)
                SetValue(ToolTipProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets every string property to an empty string rather than Nothing, and starts the row
        ''' expanded and enabled.
        ''' </summary>
        Public Sub New()
            SourceFilePath = ""
            SolvedFilePath = ""
            SolveOrder = ""
            FileName = ""
            SolvedFileName = ""
            Rule = ""
            IsExpanded = True
            IsEnabled = True
            ' Each object built this way gets a distinct new identifier, so two calls never
            ' produce the same value.
            GUID = System.Guid.NewGuid.ToString
            ToolTip = ""
        End Sub

        ''' <summary>
        ''' Used when the row's data already exists. Both paths start empty and must be filled in by
        ''' the caller.
        ''' </summary>
        Public Sub New(_solveorder As String, _name As String, _solvedname As String, _rule As String, _id As String)
            SourceFilePath = ""
            SolvedFilePath = ""
            SolveOrder = _solveorder
            FileName = _name
            SolvedFileName = _solvedname
            Rule = _rule
            IsExpanded = True
            IsEnabled = True
            ' The identifier is stored as given, without any format or uniqueness check, so two
            ' rows can share one value.
            GUID = _id
            ToolTip = ""
        End Sub
    End Class


    ''' <summary>
    ''' Holds a building file path, its units and the unit selected in the interface.
    ''' </summary>
    Public Class BuildingModel
        Inherits DependencyObject
        Public Shared ReadOnly FilePathProperty As DependencyProperty =
           DependencyProperty.Register("FilePath", GetType(String), GetType(BuildingModel))
        Public Property FilePath As String
            Get
                Return GetValue(FilePathProperty)
            End Get
            Set(ByVal value As String)
                SetValue(FilePathProperty, value)
            End Set
        End Property

        Public Shared ReadOnly UnitsProperty As DependencyProperty =
            DependencyProperty.Register("Units", GetType(ObservableCollection(Of BuildingUnit)), GetType(BuildingModel))
        Public Property Units As ObservableCollection(Of BuildingUnit)
            Get
                Return GetValue(UnitsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of BuildingUnit))
                SetValue(UnitsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing. The constructor does not select any of the units.
        ''' </summary>
        Public Shared ReadOnly SelUnitProperty As DependencyProperty =
            DependencyProperty.Register("SelUnit", GetType(BuildingUnit), GetType(BuildingModel))
        Public Property SelUnit As BuildingUnit
            Get
                Return GetValue(SelUnitProperty)
            End Get
            Set(ByVal value As BuildingUnit)
                SetValue(SelUnitProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Units starts as an empty collection, so callers can add to it without creating one
        ''' first.
        ''' </summary>
        Public Sub New()
            FilePath = ""
            Units = New ObservableCollection(Of BuildingUnit)
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a Revit link type with its path, load status, option set, view groups and interface
    ''' state.
    ''' </summary>
    Public Class RevitLinkModel
        Inherits DependencyObject
        Public Shared RevitLinkTypeProperty As DependencyProperty = DependencyProperty.Register("RevitLinkType", GetType(RevitLinkType), GetType(RevitLinkModel))
        Public Property RevitLinkType As RevitLinkType
            Get
                Return GetValue(RevitLinkTypeProperty)
            End Get
            Set(value As RevitLinkType)
                SetValue(RevitLinkTypeProperty, value)
            End Set
        End Property

        Public Shared FilePathProperty As DependencyProperty = DependencyProperty.Register("FilePath", GetType(String), GetType(RevitLinkModel))
        Public Property FilePath As String
            Get
                Return GetValue(FilePathProperty)
            End Get
            Set(value As String)
                SetValue(FilePathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The registered type is OptSet, while the property is declared as LC.OptSet. Both names
        ''' come from the imported LotSpec.Common.Models namespace.
        ''' </summary>
        Public Shared OptionSetProperty As DependencyProperty = DependencyProperty.Register("OptionSet", GetType(OptSet), GetType(RevitLinkModel))
        Public Property OptionSet As LC.OptSet
            Get
                Return GetValue(OptionSetProperty)
            End Get
            Set(value As LC.OptSet)
                SetValue(OptionSetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled only for links that are external file references. For resource-based links it
        ''' keeps the enumeration's default value.
        ''' </summary>
        Public Shared StatusProperty As DependencyProperty = DependencyProperty.Register("Status", GetType(LinkedFileStatus), GetType(RevitLinkModel))
        Public Property Status As LinkedFileStatus
            Get
                Return GetValue(StatusProperty)
            End Get
            Set(value As LinkedFileStatus)
                SetValue(StatusProperty, value)
            End Set
        End Property

        Public Shared IsExternalFileReferenceProperty As DependencyProperty = DependencyProperty.Register("IsExternalFileReference", GetType(Boolean), GetType(RevitLinkModel))
        Public Property IsExternalFileReference As Boolean
            Get
                Return GetValue(IsExternalFileReferenceProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExternalFileReferenceProperty, value)
            End Set
        End Property

        Public Shared ViewGroupsProperty As DependencyProperty = DependencyProperty.Register("ViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(RevitLinkModel))
        Public Property ViewGroups As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(ViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(ViewGroupsProperty, value)
            End Set
        End Property

        Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(RevitLinkModel))
        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(RevitLinkModel))
        Public Property IsSelected As Boolean
            Get
                Return GetValue(IsSelectedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSelectedProperty, value)
            End Set
        End Property

        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(RevitLinkModel))
        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(RevitLinkModel))
        Public Property IsExpanded As Boolean
            Get
                Return GetValue(IsExpandedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads the link's path one of two ways, depending on whether the link is an external file
        ''' reference or an external resource.
        ''' </summary>
        Sub New(_rlt As RevitLinkType, _ost As LC.OptSet)
            IsEnabled = True
            RevitLinkType = _rlt
            OptionSet = _ost
            ' IsExternalFileReference decides which Revit reference API can be used. The other
            ' branch reads the link through its external resource reference.
            If _rlt.IsExternalFileReference Then
                ' GetPath returns a ModelPath, which is converted to the path text a user would
                ' see.
                FilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(_rlt.GetExternalFileReference.GetPath())
                Status = _rlt.GetExternalFileReference.GetLinkedFileStatus()
                IsExternalFileReference = True
            Else
                ' The resource reference is looked up by the built-in Revit link resource type.
                ' InSessionPath is the path recorded for the current session.
                Dim u As ExternalResourceReference = _rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink)
                FilePath = u.InSessionPath
                IsExternalFileReference = False
            End If
            ' Always created empty. Nothing in this class fills it.
            ViewGroups = New ObservableCollection(Of ViewGroup)
        End Sub
    End Class

    ''' <summary>
    ''' Keeps a Revit element together with its integer id and name, which are copied when the model
    ''' is built.
    ''' </summary>
    Public Class ElementModel
        Inherits DependencyObject
        Public Property Element As Element
            Get
                Return GetValue(ElementProperty)
            End Get
            Set(value As Element)
                SetValue(ElementProperty, value)
            End Set
        End Property
        Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(Element), GetType(ElementModel))
        Public Property ElementId As Integer
            Get
                Return GetValue(ElementIdProperty)
            End Get
            Set(value As Integer)
                SetValue(ElementIdProperty, value)
            End Set
        End Property
        Public Shared ElementIdProperty As DependencyProperty = DependencyProperty.Register("ElementId", GetType(Integer), GetType(ElementModel))
        Public Property ElementName As String
            Get
                Return GetValue(ElementNameProperty)
            End Get
            Set(value As String)
                SetValue(ElementNameProperty, value)
            End Set
        End Property
        Public Shared ElementNameProperty As DependencyProperty = DependencyProperty.Register("ElementName", GetType(String), GetType(ElementModel))
        Public Sub New(e As Element)
            Element = e
            ' IntegerValue gives the id as a 32-bit integer, and the value is fixed at
            ' construction.
            ElementId = e.Id.IntegerValue
            ElementName = e.Name
        End Sub

        ''' <summary>
        ''' Leaves Element and ElementName as Nothing and ElementId as 0, for callers that fill the
        ''' properties themselves.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Wraps a CAD link type with its path, status and option set, and with the name of the view it
    ''' is associated with.
    ''' </summary>
    Public Class CADLinkModel
        Inherits DependencyObject

        Public Shared CADLinkTypeProperty As DependencyProperty = DependencyProperty.Register("CADLinkType", GetType(CADLinkType), GetType(CADLinkModel))
        Public Property CADLinkType As CADLinkType
            Get
                Return GetValue(CADLinkTypeProperty)
            End Get
            Set(value As CADLinkType)
                SetValue(CADLinkTypeProperty, value)
            End Set
        End Property

        Public Shared FilePathProperty As DependencyProperty = DependencyProperty.Register("FilePath", GetType(String), GetType(CADLinkModel))
        Public Property FilePath As String
            Get
                Return GetValue(FilePathProperty)
            End Get
            Set(value As String)
                SetValue(FilePathProperty, value)
            End Set
        End Property

        Public Shared OptionSetProperty As DependencyProperty = DependencyProperty.Register("OptionSet", GetType(OptSet), GetType(CADLinkModel))
        Public Property OptionSet As LC.OptSet
            Get
                Return GetValue(OptionSetProperty)
            End Get
            Set(value As LC.OptSet)
                SetValue(OptionSetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored as passed to the constructor. It is not read from the link type.
        ''' </summary>
        Public Shared ViewNameProperty As DependencyProperty = DependencyProperty.Register("ViewName", GetType(String), GetType(CADLinkModel))
        Public Property ViewName As String
            Get
                Return GetValue(ViewNameProperty)
            End Get
            Set(value As String)
                SetValue(ViewNameProperty, value)
            End Set
        End Property

        Public Shared StatusProperty As DependencyProperty = DependencyProperty.Register("Status", GetType(LinkedFileStatus), GetType(CADLinkModel))
        Public Property Status As LinkedFileStatus
            Get
                Return GetValue(StatusProperty)
            End Get
            Set(value As LinkedFileStatus)
                SetValue(StatusProperty, value)
            End Set
        End Property

        Public Shared IsExternalFileReferenceProperty As DependencyProperty = DependencyProperty.Register("IsExternalFileReference", GetType(Boolean), GetType(CADLinkModel))
        Public Property IsExternalFileReference As Boolean
            Get
                Return GetValue(IsExternalFileReferenceProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExternalFileReferenceProperty, value)
            End Set
        End Property

        Public Shared IsEnabledProperty As DependencyProperty = DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(CADLinkModel))
        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(CADLinkModel))
        Public Property IsSelected As Boolean
            Get
                Return GetValue(IsSelectedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSelectedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Follows the same two-way path lookup as RevitLinkModel, but uses the CAD link resource
        ''' type and creates no view groups.
        ''' </summary>
        Public Sub New(_clt As CADLinkType, _ost As LC.OptSet, _viewname As String)
            IsEnabled = True
            CADLinkType = _clt
            OptionSet = _ost
            ViewName = _viewname
            If _clt.IsExternalFileReference Then
                FilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(_clt.GetExternalFileReference.GetPath())
                Status = _clt.GetExternalFileReference.GetLinkedFileStatus()
                IsExternalFileReference = True
            Else
                ' Looked up by the built-in CAD link resource type. As with Revit links, Status is
                ' not set in this branch.
                Dim u As ExternalResourceReference = _clt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink)
                FilePath = u.InSessionPath
                IsExternalFileReference = False
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds one view parameter read from an XML element: its id, name, storage type and a value in
    ''' each of the three typed forms.
    ''' </summary>
    Public Class ExportedViewParameter
        Inherits DependencyObject

        Public Shared IdProperty As DependencyProperty = DependencyProperty.Register("Id", GetType(Integer), GetType(ExportedViewParameter))
        Public Property Id As Integer
            Get
                Return GetValue(IdProperty)
            End Get
            Set(value As Integer)
                SetValue(IdProperty, value)
            End Set
        End Property

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ExportedViewParameter))
        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Shared StorageTypeProperty As DependencyProperty = DependencyProperty.Register("StorageType", GetType(StorageType), GetType(ExportedViewParameter))
        Public Property StorageType As StorageType
            Get
                Return GetValue(StorageTypeProperty)
            End Get
            Set(value As StorageType)
                SetValue(StorageTypeProperty, value)
            End Set
        End Property

        Public Shared AsDoubleProperty As DependencyProperty = DependencyProperty.Register("AsDouble", GetType(Double), GetType(ExportedViewParameter))
        Public Property AsDouble As Double
            Get
                Return GetValue(AsDoubleProperty)
            End Get
            Set(value As Double)
                SetValue(AsDoubleProperty, value)
            End Set
        End Property

        Public Shared AsIntegerProperty As DependencyProperty = DependencyProperty.Register("AsInteger", GetType(Integer), GetType(ExportedViewParameter))
        Public Property AsInteger As Integer
            Get
                Return GetValue(AsIntegerProperty)
            End Get
            Set(value As Integer)
                SetValue(AsIntegerProperty, value)
            End Set
        End Property

        Public Shared AsStringProperty As DependencyProperty = DependencyProperty.Register("AsString", GetType(String), GetType(ExportedViewParameter))
        Public Property AsString As String
            Get
                Return GetValue(AsStringProperty)
            End Get
            Set(value As String)
                SetValue(AsStringProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' All six attributes are required, even the typed values that do not match StorageType.
        ''' For example, StorageType=\"Double\" with AsDouble=\"2.5\" still needs AsInteger and
        ''' AsString to be present.
        ''' </summary>
        Public Sub New(xParam As XElement)
            ' A missing attribute makes Attribute return Nothing, and reading Value from it
            ' throws; every exception here passes to the caller.
            Id = CInt(xParam.Attribute("Id").Value)
            Name = xParam.Attribute("Name").Value
            ' Enum.Parse is case-sensitive and accepts either a member name or a numeric string.
            ' Its Object result is converted implicitly to StorageType.
            StorageType = [Enum].Parse(GetType(StorageType), xParam.Attribute("StorageType").Value)
            ' The attribute text is converted to Double implicitly. Text that cannot be read as a
            ' number throws InvalidCastException.
            AsDouble = xParam.Attribute("AsDouble").Value
            AsInteger = xParam.Attribute("AsInteger").Value
            ' Assigned directly, so an attribute with an empty value gives an empty string rather
            ' than Nothing.
            AsString = xParam.Attribute("AsString").Value

        End Sub
    End Class

End Namespace
