' Backs a modal WPF settings window for automatic interior and exterior dimensioning. Every
' setting is a dependency property on the window itself, which is its own DataContext, and grid
' clicks, combo box closes and RelayCommands edit those properties and the view and wall type
' models they hold. Interior wall dimension modes come in three layers: the project-wide selected
' mode, per project wall type overrides flagged IsCheckedProjectLevel, and per view wall type
' overrides flagged IsCheckedViewLevel. The handlers keep each checked view's wall type copies in
' step with those layers by matching wall types on their element Id integer value. Relocate factor
' text is normalized through a shared IsUserClick guard, and OK is enabled only while the four
' hide-overall option rules validate against the file named by lspecFile.
Option Explicit On

Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input

Namespace Views
Partial Public Class AutoDimSettings
    Inherits Window
    ''' <summary>
    ''' File reference from LotSpecDefaults.GetLotSpecXML for the document, set in the constructor.
    ''' Every OptRule built during OK validation receives it, and so does each AutoDimSpacing copy
    ''' made for a custom exterior view, so it must be set before either of those runs.
    ''' </summary>
    Public lspecFile As String

#Region "Dependecy Properties"
    ''' <summary>
    ''' Revit Document passed to the constructor. The constructor's family lookup and the family
    ''' load command both read it, and the load opens its transaction on it.
    ''' </summary>
    Dim doc As Document
    ''' <summary>
    ''' Tooltip text for the hide-dimensions inputs. Like every property in this region, it is
    ''' stored through GetValue and SetValue on a registered DependencyProperty, so XAML bindings
    ''' see each change.
    ''' </summary>
    Public Property HideDimensionsTooltip As String
        Get
            Return CStr(GetValue(HideDimensionsTooltipProperty))
        End Get
        Set(ByVal value As String)
            SetValue(HideDimensionsTooltipProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered without metadata, so the value is Nothing until the constructor assigns the
    ''' tooltip text.
    ''' </summary>
    Public Shared ReadOnly HideDimensionsTooltipProperty As DependencyProperty =
        DependencyProperty.Register("HideDimensionsTooltip", GetType(String), GetType(AutoDimSettings))

    Public Property WidthFactorTooltip As String
        Get
            Return CStr(GetValue(WidthFactorTooltipProperty))
        End Get
        Set(ByVal value As String)
            SetValue(WidthFactorTooltipProperty, value)
        End Set
    End Property
    Public Shared ReadOnly WidthFactorTooltipProperty As DependencyProperty =
        DependencyProperty.Register("WidthFactorTooltip", GetType(String), GetType(AutoDimSettings))

    Public Property HeightFactorTooltip As String
        Get
            Return CStr(GetValue(HeightFactorTooltipProperty))
        End Get
        Set(ByVal value As String)
            SetValue(HeightFactorTooltipProperty, value)
        End Set
    End Property
    Public Shared ReadOnly HeightFactorTooltipProperty As DependencyProperty =
        DependencyProperty.Register("HeightFactorTooltip", GetType(String), GetType(AutoDimSettings))

    ''' <summary>
    ''' Message for the first failing option rule. OkCommand_CanExecute writes it on every
    ''' evaluation and resets it to an empty string when all four rules pass.
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return CStr(GetValue(ErrorMessageProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(AutoDimSettings))

    ''' <summary>
    ''' Set True in the constructor; nothing else in this class changes it.
    ''' </summary>
    Public Property IsProjectInfoEditable As Boolean
        Get
            Return CBool(GetValue(IsProjectInfoEditableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsProjectInfoEditableProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsProjectInfoEditableProperty As DependencyProperty =
        DependencyProperty.Register("IsProjectInfoEditable", GetType(Boolean), GetType(AutoDimSettings))

    ''' <summary>
    ''' The constructor starts this as an empty collection, and nothing in this class adds items to
    ''' it.
    ''' </summary>
    Public Property LineStyles As ObservableCollection(Of Element)
        Get
            Return DirectCast(GetValue(LineStylesProperty), ObservableCollection(Of Element))
        End Get
        Set(ByVal value As ObservableCollection(Of Element))
            SetValue(LineStylesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly LineStylesProperty As DependencyProperty =
        DependencyProperty.Register("LineStyles", GetType(ObservableCollection(Of Element)), GetType(AutoDimSettings))
    ''' <summary>
    ''' Interior reference line style. No default is set here, so it stays Nothing until assigned.
    ''' </summary>
    Public Property IntAutoDimReferenceLineStyle As Element
        Get
            Return DirectCast(GetValue(IntAutoDimReferenceLineStyleProperty), Element)
        End Get
        Set(ByVal value As Element)
            SetValue(IntAutoDimReferenceLineStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimReferenceLineStyleProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimReferenceLineStyle", GetType(Element), GetType(AutoDimSettings))
    Public Property IntAutoDimOffsetLineStyle As Element
        Get
            Return DirectCast(GetValue(IntAutoDimOffsetLineStyleProperty), Element)
        End Get
        Set(ByVal value As Element)
            SetValue(IntAutoDimOffsetLineStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimOffsetLineStyleProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimOffsetLineStyle", GetType(Element), GetType(AutoDimSettings))

    ''' <summary>
    ''' Window-level interior hide list, in the comma-separated form that HideDimensionsTooltip
    ''' describes. It is copied into an interior custom view when that view is checked, and the
    ''' view's copy is reset to an empty string when it is unchecked.
    ''' </summary>
    Public Property IntAutoDimHideDims As String
        Get
            Return CStr(GetValue(IntAutoDimHideDimsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(IntAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimHideDims", GetType(String), GetType(AutoDimSettings))
    ''' <summary>
    ''' Exterior opening hide list. It is copied into an exterior custom view on check and emptied
    ''' on the view on uncheck; the wall list below is handled the same way.
    ''' </summary>
    Public Property ExtOpgAutoDimHideDims As String
        Get
            Return CStr(GetValue(ExtOpgAutoDimHideDimsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtOpgAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimHideDims", GetType(String), GetType(AutoDimSettings))
    Public Property ExtWallAutoDimHideDims As String
        Get
            Return CStr(GetValue(ExtWallAutoDimHideDimsProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtWallAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimHideDims", GetType(String), GetType(AutoDimSettings))
    ''' <summary>
    ''' Window-level interior relocate switch. Turning it off resets the interior width factor
    ''' through the callback below.
    ''' </summary>
    Public Property IntAutoDimRelocateDims As Boolean
        Get
            Return CBool(GetValue(IntAutoDimRelocateDimsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IntAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimRelocateDims", GetType(Boolean), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnIntAutoDimRelocateDimsChanged))
    Private Shared Sub OnIntAutoDimRelocateDimsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' "If the user deselects the IntAutoDimRelocateDims checkbox and there is no UpdateSourceTrigger=PropertyChanged"
        '   the change in value is not made to the IntAutoDimRelocateWidthFactor textbox binding until the textbox looses focus? it appears based to the user as if the value
        '   remains the same until the user clicks on a different WpfControl 
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        ' Only the switch-off case acts. Writing "1" runs OnIntAutoDimRelocateWidthFactorChanged,
        ' and WPF raises that callback only when the stored value actually changes, so a factor
        ' already at "1" triggers nothing further.
        If Not settings.IntAutoDimRelocateDims Then settings.IntAutoDimRelocateWidthFactor = "1"
    End Sub

    ''' <summary>
    ''' Exterior opening relocate switch. It is copied into exterior custom views on check and set
    ''' False on them on uncheck; turning it off resets both opening factors.
    ''' </summary>
    Public Property ExtOpgAutoDimRelocateDims As Boolean
        Get
            Return CBool(GetValue(ExtOpgAutoDimRelocateDimsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExtOpgAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtOpgAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateDims", GetType(Boolean), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateDimsChanged))
    Private Shared Sub OnExtOpgAutoDimRelocateDimsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Same reset as the interior switch, applied to both exterior opening factors. Each
        ' assignment goes through that factor's own formatting callback.
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If Not settings.ExtOpgAutoDimRelocateDims Then
            settings.ExtOpgAutoDimRelocateWidthFactor = "1"
            settings.ExtOpgAutoDimRelocateHeightFactor = "1"
        End If
    End Sub

    Public Property ExtWallAutoDimRelocateDims As Boolean
        Get
            Return CBool(GetValue(ExtWallAutoDimRelocateDimsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExtWallAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtWallAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimRelocateDims", GetType(Boolean), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateDimsChanged))
    Private Shared Sub OnExtWallAutoDimRelocateDimsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Exterior wall counterpart of the opening reset above, restoring both wall factors to "1"
        ' when the switch turns off.
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If Not settings.ExtWallAutoDimRelocateDims Then
            settings.ExtWallAutoDimRelocateWidthFactor = "1"
            settings.ExtWallAutoDimRelocateHeightFactor = "1"
        End If
    End Sub
    ''' <summary>
    ''' Factor stored as text. Its change callback rewrites it using the result of
    ''' LotSpecDefaults.FormatStringToDecimal, called with the text and 6.
    ''' </summary>
    Public Property IntAutoDimRelocateWidthFactor As String
        Get
            Return CStr(GetValue(IntAutoDimRelocateWidthFactorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(IntAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimRelocateWidthFactor", GetType(String), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnIntAutoDimRelocateWidthFactorChanged))
    Private Shared Sub OnIntAutoDimRelocateWidthFactorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Reformats the value just written. IsUserClick is cleared before writing back, so the
        ' nested callback raised by that write returns at once instead of recursing, and the flag
        ' is set again afterwards. For example, an entry of 1.5 arrives with the flag True and the
        ' formatted result is written with the flag False; if that text differs, the nested call
        ' sees False and exits.
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If settings.IsUserClick Then
            settings.IsUserClick = False
            settings.IntAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(settings.IntAutoDimRelocateWidthFactor, 6)
            settings.IsUserClick = True
        End If
    End Sub
    ''' <summary>
    ''' Re-entrancy guard shared by all five factor callbacks. Its True initializer runs before the
    ''' constructor body, so the "1" defaults assigned there are formatted too. Because one flag
    ''' serves every factor, a write to one factor from inside another factor's callback would skip
    ''' formatting.
    ''' </summary>
    Private IsUserClick As Boolean = True
    ''' <summary>
    ''' Exterior opening width factor. Its callback formats it with the same guard as the interior
    ''' factor, and the value is copied into exterior custom views when they are checked.
    ''' </summary>
    Public Property ExtOpgAutoDimRelocateWidthFactor As String
        Get
            Return CStr(GetValue(ExtOpgAutoDimRelocateWidthFactorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtOpgAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateWidthFactor", GetType(String), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateWidthFactorChanged))
    Private Shared Sub OnExtOpgAutoDimRelocateWidthFactorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If settings.IsUserClick Then
            settings.IsUserClick = False
            settings.ExtOpgAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(settings.ExtOpgAutoDimRelocateWidthFactor, 6)
            settings.IsUserClick = True
        End If
    End Sub
    Public Property ExtOpgAutoDimRelocateHeightFactor As String
        Get
            Return CStr(GetValue(ExtOpgAutoDimRelocateHeightFactorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtOpgAutoDimRelocateHeightFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateHeightFactor", GetType(String), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateHeightFactorChanged))
    Private Shared Sub OnExtOpgAutoDimRelocateHeightFactorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If settings.IsUserClick Then
            settings.IsUserClick = False
            settings.ExtOpgAutoDimRelocateHeightFactor = LotSpecDefaults.FormatStringToDecimal(settings.ExtOpgAutoDimRelocateHeightFactor, 6)
            settings.IsUserClick = True
        End If
    End Sub
    ''' <summary>
    ''' Exterior wall factors follow the same guarded formatting. They are reset to "1" when
    ''' ExtWallAutoDimRelocateDims turns off.
    ''' </summary>
    Public Property ExtWallAutoDimRelocateWidthFactor As String
        Get
            Return CStr(GetValue(ExtWallAutoDimRelocateWidthFactorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtWallAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimRelocateWidthFactor", GetType(String), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateWidthFactorChanged))
    Private Shared Sub OnExtWallAutoDimRelocateWidthFactorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If settings.IsUserClick Then
            settings.IsUserClick = False
            settings.ExtWallAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(settings.ExtWallAutoDimRelocateWidthFactor, 6)
            settings.IsUserClick = True
        End If
    End Sub
    Public Property ExtWallAutoDimRelocateHeightFactor As String
        Get
            Return CStr(GetValue(ExtWallAutoDimRelocateHeightFactorProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtWallAutoDimRelocateHeightFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimRelocateHeightFactor", GetType(String), GetType(AutoDimSettings), New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateHeightFactorChanged))
    Private Shared Sub OnExtWallAutoDimRelocateHeightFactorChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        If settings.IsUserClick Then
            settings.IsUserClick = False
            settings.ExtWallAutoDimRelocateHeightFactor = LotSpecDefaults.FormatStringToDecimal(settings.ExtWallAutoDimRelocateHeightFactor, 6)
            settings.IsUserClick = True
        End If
    End Sub
    ''' <summary>
    ''' Tree source holding exterior views grouped by view type.
    ''' ExtAutoDimViewGroups_SelectedItemChanged scans it to find the selected view; the constructor
    ''' creates it empty.
    ''' </summary>
    Public Property ExtAutoDimViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return DirectCast(GetValue(ExtAutoDimViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(ExtAutoDimViewGroupsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ExtAutoDimViewGroupsProperty As DependencyProperty =
        DependencyProperty.Register("ExtAutoDimViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(AutoDimSettings))
    ''' <summary>
    ''' Interior counterpart of the exterior groups. The project wall type handlers also walk it to
    ''' reach every checked view's wall type copies.
    ''' </summary>
    Public Property IntAutoDimViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return DirectCast(GetValue(IntAutoDimViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(IntAutoDimViewGroupsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimViewGroupsProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(AutoDimSettings))

    ''' <summary>
    ''' Starts as an empty collection in the constructor. The three type properties below it are
    ''' copied into custom views when those views are checked.
    ''' </summary>
    Public Property DimensionTypes As ObservableCollection(Of DimensionType)
        Get
            Return DirectCast(GetValue(DimensionTypesProperty), ObservableCollection(Of DimensionType))
        End Get
        Set(ByVal value As ObservableCollection(Of DimensionType))
            SetValue(DimensionTypesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DimensionTypesProperty As DependencyProperty =
        DependencyProperty.Register("DimensionTypes", GetType(ObservableCollection(Of DimensionType)), GetType(AutoDimSettings))

    ''' <summary>
    ''' Window-level interior dimension type. It is copied to an interior view on check and cleared
    ''' on the view when either kind of custom view is unchecked.
    ''' </summary>
    Public Property AutoDimInteriorType As DimensionType
        Get
            Return DirectCast(GetValue(AutoDimInteriorTypeProperty), DimensionType)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimInteriorTypeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly AutoDimInteriorTypeProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimInteriorType", GetType(DimensionType), GetType(AutoDimSettings))

    ''' <summary>
    ''' The exterior wall type and the opening type below it are copied to an exterior view on check
    ''' and cleared on uncheck.
    ''' </summary>
    Public Property AutoDimWallType As DimensionType
        Get
            Return DirectCast(GetValue(AutoDimWallTypeProperty), DimensionType)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimWallTypeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly AutoDimWallTypeProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimWallType", GetType(DimensionType), GetType(AutoDimSettings))
    Public Property AutoDimOpeningType As DimensionType
        Get
            Return DirectCast(GetValue(AutoDimOpeningTypeProperty), DimensionType)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimOpeningTypeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly AutoDimOpeningTypeProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimOpeningType", GetType(DimensionType), GetType(AutoDimSettings))


    ''' <summary>
    ''' Holds the exterior offsets, spacings and the four hide-overall rule strings. The constructor
    ''' does not create it, so it must be assigned before OkCommand_CanExecute reads the rules or an
    ''' exterior view is checked.
    ''' </summary>
    Public Property AutoDimSpacing As AutoDimSpacing
        Get
            Return CType(GetValue(AutoDimSpacingProperty), AutoDimSpacing)
        End Get
        Set(ByVal value As AutoDimSpacing)
            SetValue(AutoDimSpacingProperty, value)
        End Set
    End Property
    Public Shared AutoDimSpacingProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimSpacing",
                                    GetType(AutoDimSpacing), GetType(AutoDimSettings))

    ' Exterior AutoDimension View
    Public Property SelExtAutoDimView As ViewModel
        Get
            Return CType(GetValue(SelExtAutoDimViewProperty), ViewModel)
        End Get
        Set(ByVal value As ViewModel)
            SetValue(SelExtAutoDimViewProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Only the exterior tree selection handler sets this. It is Nothing whenever no view in any
    ''' exterior group is selected.
    ''' </summary>
    Public Shared SelExtAutoDimViewProperty As DependencyProperty =
        DependencyProperty.Register("SelExtAutoDimView",
                                    GetType(ViewModel), GetType(AutoDimSettings))
    ' Interior AutoDimension View
    Public Property SelIntAutoDimView As ViewModel
        Get
            Return CType(GetValue(SelIntAutoDimViewProperty), ViewModel)
        End Get
        Set(ByVal value As ViewModel)
            SetValue(SelIntAutoDimViewProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' CheckBox_Click and the view wall type commands dereference this property, so they need an
    ''' interior view to be selected first.
    ''' </summary>
    Public Shared SelIntAutoDimViewProperty As DependencyProperty =
        DependencyProperty.Register("SelIntAutoDimView",
                                    GetType(ViewModel), GetType(AutoDimSettings))
    ''' <summary>
    ''' True when a family named AutoDim(LotSpec) already exists in the document at construction, or
    ''' after the load command completes without an exception.
    ''' </summary>
    Public Property IsAutoDimFamilyLoaded As Boolean
        Get
            Return CBool(GetValue(IsAutoDimFamilyLoadedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsAutoDimFamilyLoadedProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsAutoDimFamilyLoadedProperty As DependencyProperty =
        DependencyProperty.Register("IsAutoDimFamilyLoaded", GetType(Boolean), GetType(AutoDimSettings))

    ''' <summary>
    ''' Filled once in the constructor from LotSpecDefaults.GetIntAutoDimWallModes. The override
    ''' commands look up an entry here by its Value.
    ''' </summary>
    Public Property IntAutoDimWallModes As ObservableCollection(Of EnumModel)
        Get
            Return DirectCast(GetValue(IntAutoDimWallModesProperty), ObservableCollection(Of EnumModel))
        End Get
        Set(ByVal value As ObservableCollection(Of EnumModel))
            SetValue(IntAutoDimWallModesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IntAutoDimWallModesProperty As DependencyProperty = DependencyProperty.
        Register("IntAutoDimWallModes", GetType(ObservableCollection(Of EnumModel)), GetType(AutoDimSettings))

    Public Property SelIntAutoDimWallMode As EnumModel
        Get
            Return CType(GetValue(SelIntAutoDimWallModeProperty), EnumModel)
        End Get
        Set(ByVal value As EnumModel)
            SetValue(SelIntAutoDimWallModeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelIntAutoDimWallModeProperty As DependencyProperty = DependencyProperty.
        Register("SelIntAutoDimWallMode",
                 GetType(EnumModel),
                 GetType(AutoDimSettings),
                 New FrameworkPropertyMetadata(AddressOf OnSelIntAutoDimWallMode))
    ''' <summary>
    ''' Pushes a newly chosen project-wide mode onto every project wall type row whose
    ''' IsCheckedProjectLevel is False, so rows without their own override follow the default; rows
    ''' with an override keep their own mode. The loop needs ProjIntAutoDimWallTypes to exist, and
    ''' the constructor assigns it.
    ''' </summary>
    Private Shared Sub OnSelIntAutoDimWallMode(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim settings As AutoDimSettings = CType(d, AutoDimSettings)
        For Each wtm As WallTypeModel In settings.ProjIntAutoDimWallTypes
            If Not wtm.IsCheckedProjectLevel Then wtm.IntAutoDimWallMode = settings.SelIntAutoDimWallMode
        Next
    End Sub
    ''' <summary>
    ''' Project-level wall type rows. A row's IsCheckedProjectLevel marks its own override of the
    ''' project-wide mode, and views find their matching row by WallType.Id.IntegerValue.
    ''' </summary>
    Public Property ProjIntAutoDimWallTypes As ObservableCollection(Of WallTypeModel)
        Get
            Return DirectCast(GetValue(ProjIntAutoDimWallTypesProperty), ObservableCollection(Of WallTypeModel))
        End Get
        Set(ByVal value As ObservableCollection(Of WallTypeModel))
            SetValue(ProjIntAutoDimWallTypesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ProjIntAutoDimWallTypesProperty As DependencyProperty = DependencyProperty.
        Register("ProjIntAutoDimWallTypes", GetType(ObservableCollection(Of WallTypeModel)), GetType(AutoDimSettings))
    Public Property SelProjIntAutoDimWallType As WallTypeModel
        Get
            Return DirectCast(GetValue(SelProjIntAutoDimWallTypeProperty), WallTypeModel)
        End Get
        Set(ByVal value As WallTypeModel)
            SetValue(SelProjIntAutoDimWallTypeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelProjIntAutoDimWallTypeProperty As DependencyProperty = DependencyProperty.
        Register("SelProjIntAutoDimWallType", GetType(WallTypeModel), GetType(AutoDimSettings))

#End Region

#Region "Methods"
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' Setting DataContext to Nothing after close drops the bindings between the XAML and this
        ' window's properties.
        Me.DataContext = Nothing
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Closing without setting DialogResult leaves ShowDialog returning False, which tells the
        ' caller apart from OK.
        Me.Close()
    End Sub
    Private Sub ExtAutoDimViewGroups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        ' Finds the selected exterior view from the model flags rather than from the event
        ' arguments. The property is cleared first; then the first view with IsSelected True,
        ' taken in group order and then view order, becomes the selection and the scan stops. If
        ' no view is flagged, the property stays Nothing.
        SelExtAutoDimView = Nothing
        ' loop through view groups (groups of view types)
        For Each grp As ViewGroup In ExtAutoDimViewGroups
            For Each vm As ViewModel In grp.Views
                If vm.IsSelected Then
                    If Not vm.Equals(SelExtAutoDimView) Then
                        SelExtAutoDimView = vm
                    End If
                    Return
                End If
            Next
        Next
    End Sub
    Private Sub IntAutoDimViewGroups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        ' Same scan for the interior tree. When a view is found, column 0 of the view wall type
        ' grid is also collapsed or shown according to that view's ignore flag. If no view is
        ' selected, the column keeps its last visibility.
        SelIntAutoDimView = Nothing
        ' loop through view groups (groups of view types)
        For Each grp As ViewGroup In IntAutoDimViewGroups
            For Each vm As ViewModel In grp.Views
                If vm.IsSelected Then
                    If Not vm.Equals(SelIntAutoDimView) Then
                        SelIntAutoDimView = vm
                        ' if the newly selected view ignores the project level wall types, collapse the project level column
                        If SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes Then
                            dgViewIntAutoDimWallTypes.Columns(0).Visibility = Visibility.Collapsed
                        Else
                            dgViewIntAutoDimWallTypes.Columns(0).Visibility = Visibility.Visible
                        End If
                    End If
                    Return
                End If
            Next
        Next
    End Sub

    Public ReadOnly Property OkCommand() As ICommand
        Get
            ' Each read returns a new RelayCommand bound to the validation and close methods
            ' below.
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        ' Checks the four hide-overall rules in the order front, back, left, right, skipping any
        ' that are empty or Nothing. A rule fails when ValidRule on a new OptRule returns anything
        ' other than Nothing. The first failure sets ErrorMessage and disables OK, so only one
        ' message shows at a time, and every evaluation rebuilds the OptRule objects from the
        ' current text.
        If Not String.IsNullOrEmpty(AutoDimSpacing.HideFrontOverallRule) Then
            Dim optR = New OptRule(lspecFile, AutoDimSpacing.HideFrontOverallRule)
            If optR.ValidRule(lspecFile) IsNot Nothing Then
                ErrorMessage = "Invalid option rule for Hide Exterior Overall @Front."
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(AutoDimSpacing.HideBackOverallRule) Then
            Dim optR = New OptRule(lspecFile, AutoDimSpacing.HideBackOverallRule)
            If optR.ValidRule(lspecFile) IsNot Nothing Then
                ErrorMessage = "Invalid option rule for Hide Exterior Overall @Back."
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(AutoDimSpacing.HideLeftOverallRule) Then
            Dim optR = New OptRule(lspecFile, AutoDimSpacing.HideLeftOverallRule)
            If optR.ValidRule(lspecFile) IsNot Nothing Then
                ErrorMessage = "Invalid option rule for Hide Exterior Overall @Left."
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(AutoDimSpacing.HideRightOverallRule) Then
            Dim optR = New OptRule(lspecFile, AutoDimSpacing.HideRightOverallRule)
            If optR.ValidRule(lspecFile) IsNot Nothing Then
                ErrorMessage = "Invalid option rule for Hide Exterior Overall @Right."
                Return False
            End If
        End If
        ' Reached only when every non-empty rule passed. It clears any message left by an earlier
        ' failed evaluation.
        ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute(obj As Object)
        ' Setting DialogResult to True lets the caller of ShowDialog treat the settings as
        ' accepted.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property LoadAutoDimFamilyCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf LoadAutoDimFamilyCommand_Execute, AddressOf LoadAutoDimFamilyCommand_CanExecute)
        End Get
    End Property
    Private Function LoadAutoDimFamilyCommand_CanExecute(obj As Object) As Boolean
        ' Always enabled; the Execute method reports a missing file itself.
        Return True
    End Function
    Private Sub LoadAutoDimFamilyCommand_Execute(obj As Object)
        ' Resolves the family file relative to the executing assembly, one directory up. For an
        ' assembly in folder X\bin, the path is X\Resources\AutoDim(LotSpec).rfa.
        Dim currentAssembly = Assembly.GetExecutingAssembly()
        Dim currentAssemblyInfo = New System.IO.FileInfo(currentAssembly.Location)
        Dim autoDimAnnoFamilyFile = currentAssemblyInfo.Directory.Parent.FullName & "\Resources\AutoDim(LotSpec).rfa"
        If System.IO.File.Exists(autoDimAnnoFamilyFile) Then
            Try
                ' Loads only when no Family of that exact name is in the document, so repeated
                ' clicks do not load it twice. The confirmation message and IsAutoDimFamilyLoaded
                ' are set in both cases.
                Dim collector As New FilteredElementCollector(doc)
                collector.OfClass(GetType(Family))
                Dim lotSpecAnnoFamilies = From fam As Family In collector
                                          Where fam.Name = "AutoDim(LotSpec)"
                If lotSpecAnnoFamilies.Count() < 1 Then
                    ' Document changes need an open transaction. If LoadFamily throws, Commit is
                    ' skipped, the Using block disposes the transaction, and the Catch shows the
                    ' exception message.
                    Using t = New Transaction(doc, "Load LotSpec AutoDim Family")
                        t.Start()
                        ' This path expression matches autoDimAnnoFamilyFile, which is the file
                        ' the existence check examined.
                        doc.LoadFamily(currentAssemblyInfo.Directory.Parent.FullName & "\Resources\AutoDim(LotSpec).rfa")
                        t.Commit()
                    End Using
                End If
                MessageBox.Show("Annotation family 'AutoDim(LotSpec)' has been loaded. Use this family to designate exterior wall and opening dimension locations.", "Auto Dimension Family Loaded", MessageBoxButton.OK, MessageBoxImage.Information)
                IsAutoDimFamilyLoaded = True
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error Loading Auto Dimension Family", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            ' Reached when the file is absent. The document is left unchanged and
            ' IsAutoDimFamilyLoaded keeps its value.
            MessageBox.Show("Unable to locate 'AutoDim(LotSpec).rfa' file.", "Error Loading Auto Dimension Family", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub


    Public ReadOnly Property ExtAutoDimViewClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ExtAutoDimViewClickCommand_Execute, AddressOf ExtAutoDimViewClickCommand_CanExecute)
        End Get
    End Property
    Private Function ExtAutoDimViewClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Runs after the tree checkbox has toggled vm.IsChecked, so the flag already holds the new
    ''' state. Checking seeds the view from the current window-level exterior settings, and later
    ''' window edits do not reach it. A fresh AutoDimSpacing built with lspecFile receives only the
    ''' four offsets and four spacings, so the hide-overall rules are not copied and the view's
    ''' spacing object is separate from the window's.
    ''' </summary>
    Private Sub ExtAutoDimViewClickCommand_Execute(vm As ViewModel)
        ' if view view is select
        If vm.IsChecked Then
            ' update ExtAutoDim settings not in properties list in xaml
            vm.AutoDimOpeningType = Me.AutoDimOpeningType
            vm.AutoDimWallType = Me.AutoDimWallType
            ' update ExtAutoDim properties when selecting a custom view
            vm.ExtOpgAutoDimHideDims = Me.ExtOpgAutoDimHideDims
            vm.ExtWallAutoDimHideDims = Me.ExtWallAutoDimHideDims
            vm.ExtOpgAutoDimRelocateDims = Me.ExtOpgAutoDimRelocateDims
            vm.ExtWallAutoDimRelocateDims = Me.ExtWallAutoDimRelocateDims
            vm.ExtOpgAutoDimRelocateWidthFactor = Me.ExtOpgAutoDimRelocateWidthFactor
            vm.ExtWallAutoDimRelocateWidthFactor = Me.ExtWallAutoDimRelocateWidthFactor
            vm.ExtOpgAutoDimRelocateHeightFactor = Me.ExtOpgAutoDimRelocateHeightFactor
            vm.ExtWallAutoDimRelocateHeightFactor = Me.ExtWallAutoDimRelocateHeightFactor
            ' update AutoDim properties when selecting a custom view
            ' copy autoDimSpacing
            Dim cvAutoDimSpacing = New AutoDimSpacing(lspecFile) With {
                .FrontOffset = Me.AutoDimSpacing.FrontOffset,
                .BackOffset = Me.AutoDimSpacing.BackOffset,
                .LeftOffset = Me.AutoDimSpacing.LeftOffset,
                .RightOffset = Me.AutoDimSpacing.RightOffset,
                .FrontSpacing = Me.AutoDimSpacing.FrontSpacing,
                .BackSpacing = Me.AutoDimSpacing.BackSpacing,
                .LeftSpacing = Me.AutoDimSpacing.LeftSpacing,
                .RightSpacing = Me.AutoDimSpacing.RightSpacing
            }
            'Set custom views AutoDimSpacing
            vm.AutoDimSpacing = cvAutoDimSpacing

        Else ' if the custom view is deselected
            ' Unchecking clears the view's three dimension types, both hide lists, both relocate
            ' switches and its spacing object; its relocate factors are not changed here.
            vm.AutoDimInteriorType = Nothing
            vm.AutoDimOpeningType = Nothing
            vm.AutoDimWallType = Nothing
            vm.ExtOpgAutoDimHideDims = ""
            vm.ExtWallAutoDimHideDims = ""
            vm.ExtOpgAutoDimRelocateDims = False
            vm.ExtWallAutoDimRelocateDims = False
            vm.AutoDimSpacing = Nothing
        End If
    End Sub

    Public ReadOnly Property IntAutoDimViewClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf IntAutoDimViewClickCommand_Execute, AddressOf IntAutoDimViewClickCommand_CanExecute)
        End Get
    End Property
    Private Function IntAutoDimViewClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Same toggle pattern for interior views. On check, the view takes the window-level interior
    ''' type, hide list, relocate values and the project-wide mode, and then each wall type copy is
    ''' relinked to the project row with the same Id.
    ''' </summary>
    Private Sub IntAutoDimViewClickCommand_Execute(vm As ViewModel)
        ' if view view is select
        If vm.IsChecked Then
            ' update IntAutoDim properties when selecting a custom view
            vm.AutoDimInteriorType = Me.AutoDimInteriorType
            vm.IntAutoDimHideDims = Me.IntAutoDimHideDims
            vm.IntAutoDimWallMode = Me.SelIntAutoDimWallMode
            vm.IntAutoDimRelocateDims = Me.IntAutoDimRelocateDims
            vm.IntAutoDimRelocateWidthFactor = Me.IntAutoDimRelocateWidthFactor
            ' A copy whose project row is linked takes that row's mode; otherwise it takes the
            ' view mode just copied from SelIntAutoDimWallMode. For example, if project row Id 101
            ' has IsCheckedProjectLevel True and mode A, the view copy becomes linked with mode A;
            ' if that row is unchecked, the copy is unlinked and gets the view's mode. Copies with
            ' no project row keep what they held.
            For Each cvWallTypeModel As WallTypeModel In vm.IntAutoDimWallTypes
                For Each prjWallTypeModel As WallTypeModel In ProjIntAutoDimWallTypes
                    If prjWallTypeModel.WallType.Id.IntegerValue = cvWallTypeModel.WallType.Id.IntegerValue Then
                        If prjWallTypeModel.IsCheckedProjectLevel Then
                            cvWallTypeModel.IsCheckedProjectLevel = True
                            cvWallTypeModel.IntAutoDimWallMode = prjWallTypeModel.IntAutoDimWallMode
                        Else
                            cvWallTypeModel.IsCheckedProjectLevel = False
                            cvWallTypeModel.IntAutoDimWallMode = vm.IntAutoDimWallMode
                        End If
                        Exit For
                    End If
                Next
            Next
        Else ' if the custom view is deselected
            ' Unchecking resets the view to an empty mode EnumModel with Value 0, no relocation
            ' and an empty hide list. Every wall type copy loses both override flags and its mode.
            vm.AutoDimInteriorType = Nothing
            vm.IntAutoDimHideDims = ""
            vm.IntAutoDimRelocateDims = False
            vm.IntAutoDimWallMode = New EnumModel("", 0)
            For Each wtm As WallTypeModel In vm.IntAutoDimWallTypes
                wtm.IsCheckedProjectLevel = False
                wtm.IsCheckedViewLevel = False
                wtm.IntAutoDimWallMode = Nothing
            Next
            vm.IgnoreProjIntAutoDimWallTypes = False
            ' Clearing the ignore flag means the project column should reappear. The grid shows
            ' only the selected view, so visibility is restored only when this view is the
            ' selected one.
            If vm.Equals(SelIntAutoDimView) Then
                dgViewIntAutoDimWallTypes.Columns(0).Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Public ReadOnly Property ProjIntAutoDimWallTypesClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ProjIntAutoDimWallTypesClickCommand_Execute, AddressOf ProjIntAutoDimWallTypesClickCommand_CanExecute)
        End Get
    End Property
    Private Function ProjIntAutoDimWallTypesClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' wtmProj.IsCheckedProjectLevel is read after the click has toggled it. Only checked views are
    ''' updated here. Unchecked views are seeded again from the project list when they are checked
    ''' in IntAutoDimViewClickCommand_Execute. In both branches, a view wall type with its own
    ''' view-level override keeps its mode and only its link flag changes. When the box is checked,
    ''' so does one in a view that ignores project wall types.
    ''' </summary>
    Private Sub ProjIntAutoDimWallTypesClickCommand_Execute(wtmProj As WallTypeModel)
        ' When user clicks on a project level wall's 'IsCheckedProjectLevel' checkcbox
        If Not wtmProj.IsCheckedProjectLevel Then
            ' if the user deselects the project level wall override checkbox and there are:
            '   NO views overriding the project level dimension mode value
            '   NO views utilizing the project level intauto dim value
            '   SOME views overriding the project level dimension mode value
            ' set the value of the views that were overriding the project level value, but are now utilizing the project level wall type's int auto dim wall value
            wtmProj.IntAutoDimWallMode = SelIntAutoDimWallMode
            For Each vg As ViewGroup In IntAutoDimViewGroups
                For Each vm As ViewModel In vg.Views
                    If vm.IsChecked Then
                        ' find the view wall types that link to their project level wall type to override their own int auto dim mode settings
                        For Each wtmView As WallTypeModel In vm.IntAutoDimWallTypes
                            ' Views hold their own WallTypeModel copies, so copies are paired with
                            ' the project row by element Id integer value, and the inner loop
                            ' stops at the first match.
                            If wtmView.WallType.Id.IntegerValue = wtmProj.WallType.Id.IntegerValue Then
                                wtmView.IsCheckedProjectLevel = False
                                If Not wtmView.IsCheckedViewLevel Then 'otherwise leave wtmView unchanged
                                    wtmView.IntAutoDimWallMode = vm.IntAutoDimWallMode
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            Next
        Else ' if the project level wall override checkbox has been selected by the user
            ' Checking copies the project row's current mode into linked copies. If the row's mode
            ' is later changed through its combo box, ComboBox_DropDownClosed pushes the new mode
            ' again.
            For Each vg As ViewGroup In IntAutoDimViewGroups
                For Each vm As ViewModel In vg.Views
                    If vm.IsChecked Then
                        For Each wtmView As WallTypeModel In vm.IntAutoDimWallTypes
                            If wtmView.WallType.Id.IntegerValue = wtmProj.WallType.Id.IntegerValue Then
                                wtmView.IsCheckedProjectLevel = True
                                If Not wtmView.IsCheckedViewLevel AndAlso Not vm.IgnoreProjIntAutoDimWallTypes Then 'otherwise leave wtmView unchanged
                                    wtmView.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Command to allow the user to override the project level setting for intauto dim wall type and intauto dim wall mode
    ''' </summary>
    Public ReadOnly Property ViewIntAutoDimWallTypesClickCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ViewIntAutoDimWallTypesClickCommand_Execute, AddressOf ViewIntAutoDimWallTypesClickCommand_CanExecute)
        End Get
    End Property
    Private Function ViewIntAutoDimWallTypesClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Acts only when the view-level box has just been unchecked, which is when IsCheckedViewLevel
    ''' reads False after the toggle. Checking leaves the current mode until the user picks another.
    ''' On uncheck, the copy falls back to the mode it would inherit: the view's own mode when it is
    ''' not linked or the selected view ignores project wall types, otherwise the matching project
    ''' row's mode.
    ''' </summary>
    Private Sub ViewIntAutoDimWallTypesClickCommand_Execute(wtm As WallTypeModel)
        ' If the wall type's IsCheckedViewLevel value is False user just checked the box and 
        '   the IntAutoDimMode property is associated with the project level model until they change the property
        '   where they change project level IntAutoDimType to the associated
        ' If the wall type's IsCheckedViewLevel value is True user just unchecked the box and 
        '   the IntAutoDimMode property is associated with the current view level model until they change the property
        '   where they change view level IntAutoDimType to the associated
        If Not wtm.IsCheckedViewLevel Then
            If Not wtm.IsCheckedProjectLevel OrElse SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes Then  ' If project level wall mode is unchecked or ignored, set int dim type to the view level setting
                wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode
            Else
                For Each wtmProj As WallTypeModel In ProjIntAutoDimWallTypes
                    If wtmProj.WallType.Id.IntegerValue = wtm.WallType.Id.IntegerValue Then
                        wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Command to allow user to override all selected view wall types 'IsCheckedViewLevel' value and set their
    ''' interior dimension value for the selected interior dimension type
    ''' </summary>
    Public ReadOnly Property OverrideViewWallTypesCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OverrideViewWallTypesCommand_Execute, AddressOf OverrideViewWallTypesCommand_CanExecute)
        End Get
    End Property
    Private Function OverrideViewWallTypesCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub OverrideViewWallTypesCommand_Execute(_override As Integer)
        ' _override is the command parameter, and the command acts on the rows selected in
        ' dgViewIntAutoDimWallTypes. A value of zero or more sets a view-level override on each
        ' row; a negative value removes it. For example, 2 marks each row overridden and gives it
        ' the IntAutoDimWallModes entry whose Value is 2; if no entry has that Value, the flag is
        ' set and the mode stays as it was.
        For Each wtm As WallTypeModel In dgViewIntAutoDimWallTypes.SelectedItems
            If _override >= 0 Then  'override project wall mode setting if user selects a proper wall mode setting
                wtm.IsCheckedViewLevel = True  ' overriding the project level setting, set to true
                For Each enm As EnumModel In IntAutoDimWallModes
                    If enm.Value = _override Then
                        wtm.IntAutoDimWallMode = enm
                        Exit For
                    End If
                Next
            Else
                ' Removing the override re-derives the inherited mode by the same rule as
                ' ViewIntAutoDimWallTypesClickCommand_Execute, using the selected view, which must
                ' be set.
                wtm.IsCheckedViewLevel = False  ' no longer overriding the project level setting, set to false
                If wtm.IsCheckedProjectLevel AndAlso Not SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes Then 'assign the selected project level value to the view level wall int auto dim settings value if checked by the user
                    For Each wtmProj As WallTypeModel In ProjIntAutoDimWallTypes
                        If wtmProj.WallType.Id.IntegerValue = wtm.WallType.Id.IntegerValue Then
                            wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode
                            Exit For
                        End If
                    Next
                Else
                    wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Command to allow user to override all selected project wall types 'IsCheckedProjectLevel' value and set their
    ''' interior dimension value for the selected interior dimension type
    ''' </summary>
    Public ReadOnly Property OverrideProjectWallTypesCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OverrideProjectWallTypesCommand_Execute, AddressOf OverrideProjectWallTypesCommand_CanExecute)
        End Get
    End Property
    Private Function OverrideProjectWallTypesCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub OverrideProjectWallTypesCommand_Execute(_override As Integer)
        ' Project grid counterpart, acting on the rows selected in dgProjectIntAutoDimWallTypes. A
        ' non-negative _override marks each row overridden with the matching mode and pushes that
        ' mode into linked copies in checked views. A negative value unlinks the rows and returns
        ' them to the project-wide mode.
        For Each wtm As WallTypeModel In dgProjectIntAutoDimWallTypes.SelectedItems
            If _override >= 0 Then  'override project wall mode setting if user selects a proper wall mode setting
                wtm.IsCheckedProjectLevel = True  ' overriding the project level setting, set to true
                For Each enm As EnumModel In IntAutoDimWallModes
                    If enm.Value = _override Then
                        wtm.IntAutoDimWallMode = enm
                        ' iterate through every intauto dim view's wall types to check if their project level
                        ' is the same as the current wall type if true change IsCheckedProjectLevel to true
                        For Each vg As ViewGroup In IntAutoDimViewGroups
                            For Each vm As ViewModel In vg.Views
                                If vm.IsChecked Then
                                    For Each wtmView As WallTypeModel In vm.IntAutoDimWallTypes
                                        If wtmView.WallType.Id.IntegerValue = wtm.WallType.Id.IntegerValue Then
                                            wtmView.IsCheckedProjectLevel = True
                                            ' Copies that have their own view-level override, or
                                            ' that belong to a view ignoring project wall types,
                                            ' receive only the link flag; the empty branch leaves
                                            ' their mode alone.
                                            If wtmView.IsCheckedViewLevel OrElse vm.IgnoreProjIntAutoDimWallTypes Then
                                            Else
                                                wtmView.IntAutoDimWallMode = enm
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        Next
                        ' Propagation happens inside the entry search. A value with no matching
                        ' entry therefore sets IsCheckedProjectLevel on the row but changes no
                        ' view.
                        Exit For
                    End If
                Next
            Else
                wtm.IsCheckedProjectLevel = False  ' no longer overriding the project level setting, set to false
                ' set the project level's 'intAutoDimMode' property to the project setting
                wtm.IntAutoDimWallMode = SelIntAutoDimWallMode
                ' iterate through every view's select wall types and verify that the view wall 
                ' type should no longer be overriding the project settings,
                ' this also assignes the the newly set project level wall settings 
                For Each vg As ViewGroup In IntAutoDimViewGroups
                    For Each vm As ViewModel In vg.Views
                        If vm.IsChecked Then
                            For Each wtmView As WallTypeModel In vm.IntAutoDimWallTypes
                                If wtmView.WallType.Id.IntegerValue = wtm.WallType.Id.IntegerValue Then
                                    ' Unlinked copies fall back to their view's mode, unless a
                                    ' view-level override keeps them as they are.
                                    wtmView.IsCheckedProjectLevel = False
                                    If Not wtmView.IsCheckedViewLevel Then
                                        wtmView.IntAutoDimWallMode = vm.IntAutoDimWallMode
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    Public Sub New(ByVal _doc As Document)
        InitializeComponent()
        ' InitializeComponent runs first so the named grids exist. The document and lspecFile are
        ' stored next, before anything reads them.
        Me.doc = _doc
        lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        ' defaults
        IsProjectInfoEditable = True
        ErrorMessage = ""
        HideDimensionsTooltip = "Use this setting to hide particular dimension values. Most commonly used for hiding wall" & vbCrLf &
                                "thickness dimensions, values should be entered in decimal inches without the inch symbol." & vbCrLf &
                                "Seperate multiple values using commas, and specify ranges using standard operators." & vbCrLf &
                                "For Example: 3.5, 5.5, >=6 And <=8"
        WidthFactorTooltip = "Width Factor refers to whether or not a dimension segments text width exceeds" & vbCrLf &
                             "it's own extension lines. When this occurs, LotSpec will relocate the dimension text resulting" & vbCrLf &
                             "in a leader line being drawn back to the original text location." & vbCrLf &
                             vbCrLf &
                             "Use this setting to fine tune the behavior." & vbCrLf &
                             "Setting values > 1.000000 instruct LotSpec to be less critical and result in fewer relocated dimensions." & vbCrLf &
                             "Setting values < 1.000000 instruct LotSpec to be more critical and result in more relocated dimensions."
        HeightFactorTooltip = "Height Factor refers to whether or not relocated exterior dimension segments" & vbCrLf &
                              "easily fit within their respective dimension rows. When LotSpec determines a segment" & vbCrLf &
                              "should be relocated, it then calculates based on exterior dimension spacing and dimension" & vbCrLf &
                              "style properties if the relocated text may fit within it's respective row without" & vbCrLf &
                              "overlapping other dimension segments. If LotSpec detects potential for overlapping dimensions," & vbCrLf &
                              "it will relocate the dimension text to the next exterior dimension row." & vbCrLf &
                              vbCrLf &
                              "Use this setting to fine tune the behavior." & vbCrLf &
                              "Setting values > 1.000000 instruct LotSpec to be less critical and result in fewer row shifts." & vbCrLf &
                              "Setting values < 1.000000 instruct LotSpec to be more critical and result in more row shifts."

        ' Uses the same name test as the load command, so a family already present in the document
        ' shows the loaded state at once.
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(Family))
        Dim annoFamilies = From fam As Family In collector
                           Where fam.Name = "AutoDim(LotSpec)"
        If annoFamilies.Count > 0 Then
            IsAutoDimFamilyLoaded = True
        End If
        ' IntAutoDimension defaults
        ExtAutoDimViewGroups = New ObservableCollection(Of ViewGroup)
        IntAutoDimViewGroups = New ObservableCollection(Of ViewGroup)
        IntAutoDimHideDims = ""
        ExtOpgAutoDimHideDims = ""
        ExtWallAutoDimHideDims = ""
        ' These assignments pass through the factor change callbacks with IsUserClick already
        ' True, so each default is normalized by FormatStringToDecimal just like user input.
        IntAutoDimRelocateWidthFactor = "1"
        ExtOpgAutoDimRelocateWidthFactor = "1"
        ExtWallAutoDimRelocateWidthFactor = "1"
        ExtOpgAutoDimRelocateHeightFactor = "1"
        ExtWallAutoDimRelocateHeightFactor = "1"
        LineStyles = New ObservableCollection(Of Element)
        DimensionTypes = New ObservableCollection(Of DimensionType)
        ' Builds a new collection from the defaults list, and the override commands search it by
        ' Value.
        IntAutoDimWallModes = New ObservableCollection(Of EnumModel)(LotSpecDefaults.GetIntAutoDimWallModes())
        ProjIntAutoDimWallTypes = New ObservableCollection(Of WallTypeModel)
        ' The window binds to itself. Assigning DataContext last means the XAML bindings start
        ' from the values set above.
        Me.DataContext = Me
    End Sub


    Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        ' Runs when a project wall type's mode combo box closes, and takes that row from the combo
        ' box's DataContext. The row's mode is copied into the matching copy in each checked view,
        ' unless the copy has a view-level override or its view ignores project wall types. It
        ' runs on every close, even when the selection did not change, and then rewrites the same
        ' value.
        Dim cb As ComboBox = DirectCast(sender, ComboBox)
        Dim wtmProj As WallTypeModel = DirectCast(cb.DataContext, WallTypeModel)
        For Each vg As ViewGroup In IntAutoDimViewGroups
            For Each vm As ViewModel In vg.Views
                If vm.IsChecked Then
                    For Each wtmView As WallTypeModel In vm.IntAutoDimWallTypes
                        If wtmView.WallType.Id.IntegerValue = wtmProj.WallType.Id.IntegerValue Then
                            If Not wtmView.IsCheckedViewLevel AndAlso Not vm.IgnoreProjIntAutoDimWallTypes Then 'otherwise leave wtmView unchanged
                                wtmView.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode
                            End If
                            Exit For
                        End If
                    Next
                End If
            Next
        Next

    End Sub
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        ' Runs on a checkbox click and re-reads SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes,
        ' which must be set, to hide column 0 of the view grid while project wall types are
        ' ignored. Each linked copy without a view-level override then takes the view's mode when
        ' ignoring, or its project row's mode when not, so turning the flag off restores the
        ' project values.
        If SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes Then
            dgViewIntAutoDimWallTypes.Columns(0).Visibility = Visibility.Collapsed
        Else
            dgViewIntAutoDimWallTypes.Columns(0).Visibility = Visibility.Visible
        End If
        For Each wtm As WallTypeModel In SelIntAutoDimView.IntAutoDimWallTypes
            If wtm.IsCheckedProjectLevel AndAlso Not wtm.IsCheckedViewLevel Then
                If SelIntAutoDimView.IgnoreProjIntAutoDimWallTypes Then
                    wtm.IntAutoDimWallMode = SelIntAutoDimView.IntAutoDimWallMode
                Else
                    For Each wtmProj As WallTypeModel In ProjIntAutoDimWallTypes
                        If wtmProj.WallType.Id.IntegerValue = wtm.WallType.Id.IntegerValue Then
                            wtm.IntAutoDimWallMode = wtmProj.IntAutoDimWallMode
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
    End Sub
#End Region

End Class

End Namespace
