' Wraps one Revit view or sheet as a WPF dependency object, so dialogs can bind to its identity,
' selection state, export flags and interior and exterior auto-dimension settings.
' GetAutoDimSettings fills the auto-dimension properties from extensible-storage entities on the
' wrapped view. UpdateWallInstanceDimMode works out the interior wall mode for one wall by
' combining project, wall-type and view-level overrides. Change callbacks keep related values in
' step: turning relocation off resets its factors to "1", factor strings are reformatted when set,
' a new view-level wall mode is pushed into the wall-type list, and a new option-set or
' source-view selection rebuilds FilteredViewList from FullAvailableViewList. The IsLoading field
' stops the wall-mode push during constructors and UpdateWallInstanceDimMode, and IsUserClick
' stops the factor callbacks from reformatting their own writes.
Imports System.Windows
Imports WpfAnimatedGif
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models
Imports LotSpec.Common.Models
Imports LotSpec.Revit.SpecSet
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Models
''' <summary>
''' An instance either carries a real view, when built with New(v), or only default settings, when
''' built with the parameterless constructor; GetAutoDimSettings and UpdateWallInstanceDimMode read
''' Me.View, so they need the first kind.
''' </summary>
Public Class ViewModel
    Inherits DependencyObject
#Region "Properties"
    ''' <summary>
    ''' Public flag read only by OnIntAutoDimWallModeChanged: while it is True, assigning
    ''' IntAutoDimWallMode leaves the wall-type list untouched. Both constructors keep it raised for
    ''' their whole body, and UpdateWallInstanceDimMode raises it around its one assignment.
    ''' </summary>
    Public IsLoading As Boolean = False
    ''' <summary>
    ''' Re-entrancy guard shared by all five relocation-factor callbacks. A callback clears it while
    ''' writing back the formatted string, so the nested change notification skips formatting, and
    ''' then sets it back to True.
    ''' </summary>
    Private IsUserClick As Boolean = True
    ''' <summary>
    ''' Properties registered without metadata hold their type's default until set: Nothing for
    ''' references and strings, False for Boolean, 0 for Integer and Nothing for Boolean?. The
    ''' constructors overwrite most of these.
    ''' </summary>
    Public Shared ViewProperty As DependencyProperty =
        DependencyProperty.Register("View", GetType(View), GetType(ViewModel))
    ''' <summary>
    ''' Holds the wrapped view's ElementId.IntegerValue, copied once by New(v); it stays 0 for the
    ''' parameterless constructor.
    ''' </summary>
    Public Shared ViewIdProperty As DependencyProperty =
        DependencyProperty.Register("ViewId", GetType(Integer), GetType(ViewModel))
    Public Shared ViewTypeProperty As DependencyProperty =
        DependencyProperty.Register("ViewType", GetType(String), GetType(ViewModel))
    Public Shared ViewTitleProperty As DependencyProperty =
        DependencyProperty.Register("ViewTitle", GetType(String), GetType(ViewModel))
    Public Shared ViewTypeAndTitleProperty As DependencyProperty =
        DependencyProperty.Register("ViewTypeAndTitle", GetType(String), GetType(ViewModel))
    Public Shared ToolTipProperty As DependencyProperty =
        DependencyProperty.Register("ToolTip", GetType(String), GetType(ViewModel))
    Public Shared IsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(ViewModel))
    ''' <summary>
    ''' Nullable so a bound check box can show a third, indeterminate state. In
    ''' UpdateWallInstanceDimMode, a VB If on a Nothing Boolean? takes the Else branch, so Nothing
    ''' behaves like False there.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty =
        DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(ViewModel))
    Public Shared IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ViewModel))
    Public Shared IsExpandedProperty As DependencyProperty =
        DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(ViewModel))
    Public Shared ExportOptionSetsProperty As DependencyProperty =
        DependencyProperty.Register("ExportOptionSets", GetType(ObservableCollection(Of OptSet)), GetType(ViewModel))
    Public Shared ReadOnly ExportFBXProperty As DependencyProperty =
        DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(ViewModel))
    Public Shared ReadOnly ExportIFCProperty As DependencyProperty =
        DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(ViewModel))
    ''' <summary>
    ''' Resolved from a stored ElementId in GetAutoDimSettings and Nothing until then;
    ''' AutoDimWallType and AutoDimOpeningType below are filled the same way.
    ''' </summary>
    Public Shared ReadOnly AutoDimInteriorTypeProperty As DependencyProperty =
  DependencyProperty.Register("AutoDimInteriorType", GetType(DimensionType), GetType(ViewModel))
    Public Shared ReadOnly IntAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimHideDims", GetType(String), GetType(ViewModel))
    ''' <summary>
    ''' View-level interior wall mode. Its callback copies every new value into the wall types that
    ''' have no override of their own.
    ''' </summary>
    Public Shared ReadOnly IntAutoDimWallModeProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimWallMode", GetType(EnumModel), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnIntAutoDimWallModeChanged))
    ''' <summary>
    ''' Does nothing while IsLoading is set. Otherwise each wall type without a view-level check
    ''' gets the new mode, unless it has a project-level check and IgnoreProjIntAutoDimWallTypes is
    ''' False. For example, a type checked only at project level keeps its own mode until the ignore
    ''' flag is set.
    ''' </summary>
    Private Shared Sub OnIntAutoDimWallModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsLoading Then Return

        ' Walks whatever collection IntAutoDimWallTypes holds at this moment, so it must not be
        ' Nothing. Both constructors assign an empty collection to guarantee this.
        For Each wt As WallTypeModel In vm.IntAutoDimWallTypes
            If Not wt.IsCheckedViewLevel Then
                If Not wt.IsCheckedProjectLevel OrElse vm.IgnoreProjIntAutoDimWallTypes Then
                    wt.IntAutoDimWallMode = vm.IntAutoDimWallMode
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Per-view list of wall types. GetAutoDimSettings replaces it with a fresh list from the
    ''' document and marks view-level overrides on it.
    ''' </summary>
    Public Shared ReadOnly IntAutoDimWallTypesProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimWallTypes", GetType(ObservableCollection(Of WallTypeModel)), GetType(ViewModel))
    Public Shared ReadOnly SelIntAutoDimWallTypeProperty As DependencyProperty =
        DependencyProperty.Register("SelIntAutoDimWallType", GetType(WallTypeModel), GetType(ViewModel))
    ''' <summary>
    ''' When True, the view-level mode also reaches wall types that carry a project-level override,
    ''' both in the change callback above and in UpdateWallInstanceDimMode.
    ''' </summary>
    Public Shared ReadOnly IgnoreProjIntAutoDimWallTypesProperty As DependencyProperty =
        DependencyProperty.Register("IgnoreProjIntAutoDimWallTypes", GetType(Boolean), GetType(ViewModel))

    Public Shared ReadOnly AutoDimWallTypeProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimWallType", GetType(DimensionType), GetType(ViewModel))
    Public Shared ReadOnly AutoDimOpeningTypeProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimOpeningType", GetType(DimensionType), GetType(ViewModel))
    Public Shared AutoDimSpacingProperty As DependencyProperty =
        DependencyProperty.Register("AutoDimSpacing", GetType(AutoDimSpacing), GetType(ViewModel))
    Public Shared ReadOnly ExtOpgAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimHideDims", GetType(String), GetType(ViewModel))
    Public Shared ReadOnly ExtWallAutoDimHideDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimHideDims", GetType(String), GetType(ViewModel))
    ''' <summary>
    ''' On/off switch for interior relocation. Its callback resets the interior width factor when
    ''' the switch turns off.
    ''' </summary>
    Public Shared ReadOnly IntAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimRelocateDims", GetType(Boolean), GetType(ViewModel),
             New FrameworkPropertyMetadata(AddressOf OnIntAutoDimRelocateDimsChanged))
    ''' <summary>
    ''' Turning interior relocation off puts the width factor back to "1", and that assignment in
    ''' turn runs the width-factor callback. Turning it on leaves the stored factor as it is.
    ''' </summary>
    Private Shared Sub OnIntAutoDimRelocateDimsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IntAutoDimRelocateDims = False Then
            vm.IntAutoDimRelocateWidthFactor = "1"
        End If
    End Sub
    Public Shared ReadOnly ExtOpgAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateDims", GetType(Boolean), GetType(ViewModel),
             New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateDimsChanged))
    ''' <summary>
    ''' Same reset as the interior case, except that exterior opening relocation has both a width
    ''' factor and a height factor to reset.
    ''' </summary>
    Private Shared Sub OnExtOpgAutoDimRelocateDimsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.ExtOpgAutoDimRelocateDims = False Then
            vm.ExtOpgAutoDimRelocateWidthFactor = "1"
            vm.ExtOpgAutoDimRelocateHeightFactor = "1"
        End If
    End Sub
    Public Shared ReadOnly ExtWallAutoDimRelocateDimsProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimRelocateDims", GetType(Boolean), GetType(ViewModel),
             New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateDimsChanged))
    ''' <summary>
    ''' Resets both exterior wall factors to "1" when relocation is switched off; each reset then
    ''' passes through its own formatting callback.
    ''' </summary>
    Private Shared Sub OnExtWallAutoDimRelocateDimsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.ExtWallAutoDimRelocateDims = False Then
            vm.ExtWallAutoDimRelocateWidthFactor = "1"
            vm.ExtWallAutoDimRelocateHeightFactor = "1"
        End If
    End Sub
    ''' <summary>
    ''' The factor is kept as a string, and its callback reformats every value written to it,
    ''' whether by binding, a constructor or GetAutoDimSettings.
    ''' </summary>
    Public Shared ReadOnly IntAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("IntAutoDimRelocateWidthFactor", GetType(String), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnIntAutoDimRelocateWidthFactorChanged))
    ''' <summary>
    ''' Normalises the string just set by passing it through LotSpecDefaults.FormatStringToDecimal
    ''' with 6 as the second argument. Writing the result back raises this callback again, but
    ''' IsUserClick is False at that point, so the nested call does nothing and the recursion stops
    ''' after one level.
    ''' </summary>
    Private Shared Sub OnIntAutoDimRelocateWidthFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsUserClick Then
            vm.IsUserClick = False
            ' The write-back is itself a SetValue, so IsUserClick must be cleared before it and
            ' restored after it. If FormatStringToDecimal throws, IsUserClick stays False, and
            ' later writes to any of the five factors are no longer formatted.
            vm.IntAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(vm.IntAutoDimRelocateWidthFactor, 6)
            vm.IsUserClick = True
        End If
    End Sub
    Public Shared ReadOnly ExtOpgAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateWidthFactor", GetType(String), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateWidthFactorChanged))
    ''' <summary>
    ''' Same format-and-write-back pattern as the interior width factor, relying on the same single
    ''' IsUserClick guard.
    ''' </summary>
    Private Shared Sub OnExtOpgAutoDimRelocateWidthFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsUserClick Then
            vm.IsUserClick = False
            vm.ExtOpgAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateWidthFactor, 6)
            vm.IsUserClick = True
        End If
    End Sub
    Public Shared ReadOnly ExtOpgAutoDimRelocateHeightFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtOpgAutoDimRelocateHeightFactor", GetType(String), GetType(ViewModel),
             New FrameworkPropertyMetadata(AddressOf OnExtOpgAutoDimRelocateHeightFactorChanged))
    ''' <summary>
    ''' Height counterpart of the opening width callback. Because the guard is shared, any other
    ''' factor set while a format is in progress would also skip formatting.
    ''' </summary>
    Private Shared Sub OnExtOpgAutoDimRelocateHeightFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsUserClick Then
            vm.IsUserClick = False
            vm.ExtOpgAutoDimRelocateHeightFactor = LotSpecDefaults.FormatStringToDecimal(vm.ExtOpgAutoDimRelocateHeightFactor, 6)
            vm.IsUserClick = True
        End If
    End Sub
    Public Shared ReadOnly ExtWallAutoDimRelocateWidthFactorProperty As DependencyProperty =
        DependencyProperty.Register("ExtWallAutoDimRelocateWidthFactor", GetType(String), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateWidthFactorChanged))
    ''' <summary>
    ''' Exterior wall width factor, normalised with the same formatting call and guard.
    ''' </summary>
    Private Shared Sub OnExtWallAutoDimRelocateWidthFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsUserClick Then
            vm.IsUserClick = False
            vm.ExtWallAutoDimRelocateWidthFactor = LotSpecDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateWidthFactor, 6)
            vm.IsUserClick = True
        End If
    End Sub
    Public Shared ReadOnly ExtWallAutoDimRelocateHeightFactorProperty As DependencyProperty =
       DependencyProperty.Register("ExtWallAutoDimRelocateHeightFactor", GetType(String), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnExtWallAutoDimRelocateHeightFactorChanged))
    ''' <summary>
    ''' Exterior wall height factor, normalised in the same way; GetAutoDimSettings sets it right
    ''' after the matching width factor.
    ''' </summary>
    Private Shared Sub OnExtWallAutoDimRelocateHeightFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        If vm.IsUserClick Then
            vm.IsUserClick = False
            vm.ExtWallAutoDimRelocateHeightFactor = LotSpecDefaults.FormatStringToDecimal(vm.ExtWallAutoDimRelocateHeightFactor, 6)
            vm.IsUserClick = True
        End If
    End Sub
    Public Shared ReadOnly ParentSheetProperty As DependencyProperty =
        DependencyProperty.Register("ParentSheet", GetType(ViewSheet), GetType(ViewModel))
    Public Shared ReadOnly OptSetCodeProperty As DependencyProperty =
        DependencyProperty.Register("OptSetCode", GetType(String), GetType(ViewModel))
    Public Shared ReadOnly SourceViewNameProperty As DependencyProperty =
        DependencyProperty.Register("SourceViewName", GetType(String), GetType(ViewModel))
    ''' <summary>
    ''' Option-set filter selection. A Code of "*" acts as a wildcard in FilterView, and every
    ''' change rebuilds FilteredViewList.
    ''' </summary>
    Public Shared ReadOnly NewOptSetProperty As DependencyProperty =
        DependencyProperty.Register("NewOptSet", GetType(OptSet), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnNewOptSetChanged))
    Private Shared Sub OnNewOptSetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        FilterView(vm)
    End Sub
    ''' <summary>
    ''' Source-view filter selection, held as another ViewModel. Its ViewTitle is compared against
    ''' the SourceViewName stored on each candidate view, and a title of "*" is the wildcard.
    ''' </summary>
    Public Shared ReadOnly NewSourceViewProperty As DependencyProperty =
        DependencyProperty.Register("NewSourceView", GetType(ViewModel), GetType(ViewModel),
            New FrameworkPropertyMetadata(AddressOf OnNewSourceViewChanged))
    Private Shared Sub OnNewSourceViewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim vm As ViewModel = CType(d, ViewModel)
        FilterView(vm)
    End Sub
    ''' <summary>
    ''' Set by FilterView only when exactly one view survives two concrete selections; in every
    ''' other case it is left as it was.
    ''' </summary>
    Public Shared ReadOnly NewViewProperty As DependencyProperty =
        DependencyProperty.Register("NewView", GetType(View), GetType(ViewModel))
    ''' <summary>
    ''' FilterView reads this list, so it must already be assigned before NewOptSet or NewSourceView
    ''' changes, because the loop over it sits outside any Try.
    ''' </summary>
    Public Shared ReadOnly FullAvailableViewListProperty As DependencyProperty =
        DependencyProperty.Register("FullAvailableViewList", GetType(ObservableCollection(Of View)), GetType(ViewModel))
    Public Shared ReadOnly FilteredViewListProperty As DependencyProperty =
        DependencyProperty.Register("FilteredViewList", GetType(ObservableCollection(Of View)), GetType(ViewModel))
    ''' <summary>
    ''' Rebuilds FilteredViewList as a brand-new collection, so bindings see a property change
    ''' rather than item notifications. Each view's stored option-set code and source-view name come
    ''' from its MasterSetData entity. The selected code and title fall back to "" when their
    ''' selection is Nothing, because the empty Catch swallows the null access. An exception while
    ''' testing one view drops only that view.
    ''' </summary>
    Private Shared Sub FilterView(vm As ViewModel)
        vm.FilteredViewList = New ObservableCollection(Of View)
        For Each curView As View In vm.FullAvailableViewList
            Dim ent As Entity = curView.GetEntity(MySchemas.MasterSetDataSchema)
            Try
                Dim oldOptionSetCode As String = ""
                Dim oldSourceViewName As String = ""
                ' A view without the entity compares as "" for both values. It passes only when
                ' the opposing selection is "*", or in the single-selection branches when that
                ' selection's own code or title is "".
                If ent.IsValid Then
                    oldOptionSetCode = ent.Get(Of String)("OptionSetCode")
                    oldSourceViewName = ent.Get(Of String)("SourceViewName")
                End If

                Dim newOptionSetCode As String = ""
                Dim newSourceViewName As String = ""
                Try
                    newOptionSetCode = vm.NewOptSet.Code
                Catch ex As Exception
                End Try
                Try
                    newSourceViewName = vm.NewSourceView.ViewTitle
                Catch ex As Exception
                End Try

                ' With both selections present, a view passes when both values match exactly, when
                ' both selections are "*", or when one selection is "*" and the other matches.
                ' Example: Code "B" with title "*" keeps every view whose stored code is "B",
                ' whatever its source view.
                If vm.NewOptSet IsNot Nothing AndAlso vm.NewSourceView IsNot Nothing Then
                    If newOptionSetCode.CompareTo(oldOptionSetCode) = 0 AndAlso newSourceViewName.CompareTo(oldSourceViewName) = 0 Then
                        vm.FilteredViewList.Add(curView)
                    ElseIf newOptionSetCode = "*" AndAlso newSourceViewName = "*" Then 'Selected nothing in DropDown
                        vm.FilteredViewList.Add(curView)
                    ElseIf newOptionSetCode = "*" AndAlso newSourceViewName = oldSourceViewName Then 'Selected nothing in OptionSet DropDown and existing specific SourceView in SourceView DropDown 
                        vm.FilteredViewList.Add(curView)
                    ElseIf newOptionSetCode = oldOptionSetCode AndAlso newSourceViewName = "*" Then 'Selected existing specific OptionSet in OptionSet DropDown and nothing in SourceView DropDown
                        vm.FilteredViewList.Add(curView)
                    End If
                ElseIf vm.NewOptSet Is Nothing AndAlso vm.NewSourceView IsNot Nothing Then
                    If newSourceViewName.CompareTo(oldSourceViewName) = 0 Then
                        vm.FilteredViewList.Add(curView)
                    End If
                ElseIf vm.NewOptSet IsNot Nothing AndAlso vm.NewSourceView Is Nothing Then
                    If newOptionSetCode.CompareTo(oldOptionSetCode) = 0 Then
                        vm.FilteredViewList.Add(curView)
                    End If
                Else
                    vm.FilteredViewList.Add(curView)
                End If
            Catch ex As Exception
            End Try
        Next
        ' Picks the single survivor automatically only for two concrete, non-wildcard selections.
        ' NewOptSet.Code is read again here, outside the Try blocks, but the Nothing checks before
        ' it short-circuit first.
        If vm.FilteredViewList.Count = 1 AndAlso
            vm.NewOptSet IsNot Nothing AndAlso vm.NewSourceView IsNot Nothing AndAlso
            vm.NewOptSet.Code <> "*" AndAlso vm.NewSourceView.ViewTitle <> "*" Then
            vm.NewView = vm.FilteredViewList.Item(0)
        End If
    End Sub
    ''' <summary>
    ''' Both constructors set this to True, overriding the registered default of False.
    ''' </summary>
    Public Shared IsNotRemovedProperty As DependencyProperty =
        DependencyProperty.Register("IsNotRemoved", GetType(Boolean), GetType(ViewModel))
    ''' <summary>
    ''' Nullable like IsChecked, so it can also stay unset (Nothing), which is its registered
    ''' default; neither constructor sets it.
    ''' </summary>
    Public Shared IsPrimarySolveViewProperty As DependencyProperty =
        DependencyProperty.Register("IsPrimarySolveView", GetType(Boolean?), GetType(ViewModel))
    Public Shared ReadOnly RevitLinksProperty As DependencyProperty =
        DependencyProperty.Register("RevitLinks", GetType(ObservableCollection(Of RevitLinkModel)), GetType(ViewModel))

    ''' <summary>
    ''' WPF bindings set values through SetValue directly and skip these CLR wrappers, so any logic
    ''' tied to a property belongs in its registered callback, not in a setter. The getters return
    ''' GetValue's Object and rely on VB's implicit conversion to the declared type.
    ''' </summary>
    Public Property View As View
        Get
            Return GetValue(ViewProperty)
        End Get
        Set(ByVal value As View)
            SetValue(ViewProperty, value)
        End Set
    End Property
    Public Property ViewId As Integer
        Get
            Return GetValue(ViewIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(ViewIdProperty, value)
        End Set
    End Property
    Public Property ViewType As String
        Get
            Return GetValue(ViewTypeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ViewTypeProperty, value)
        End Set
    End Property
    Public Property ViewTitle As String
        Get
            Return GetValue(ViewTitleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ViewTitleProperty, value)
        End Set
    End Property
    Public Property ViewTypeAndTitle As String
        Get
            Return GetValue(ViewTypeAndTitleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ViewTypeAndTitleProperty, value)
        End Set
    End Property
    Public Property ToolTip As String
        Get
            Return GetValue(ToolTipProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ToolTipProperty, value)
        End Set
    End Property
    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property
    Public Property IsChecked As Boolean?
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(ByVal value As Boolean?)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property
    Public Property IsExpanded As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property
    Public Property ExportOptionSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(ExportOptionSetsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSet))
            SetValue(ExportOptionSetsProperty, value)
        End Set
    End Property
    Public Property ExportFBX As Boolean
        Get
            Return GetValue(ExportFBXProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExportFBXProperty, value)
        End Set
    End Property
    Public Property ExportIFC As Boolean
        Get
            Return GetValue(ExportIFCProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExportIFCProperty, value)
        End Set
    End Property

    Public Property AutoDimInteriorType() As DimensionType
        Get
            Return GetValue(AutoDimInteriorTypeProperty)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimInteriorTypeProperty, value)
        End Set
    End Property
    Public Property IntAutoDimHideDims As String
        Get
            Return GetValue(IntAutoDimHideDimsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(IntAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Property IntAutoDimWallMode As EnumModel
        Get
            Return GetValue(IntAutoDimWallModeProperty)
        End Get
        Set(ByVal value As EnumModel)
            SetValue(IntAutoDimWallModeProperty, value)
        End Set
    End Property
    Public Property IntAutoDimWallTypes As ObservableCollection(Of WallTypeModel)
        Get
            Return GetValue(IntAutoDimWallTypesProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of WallTypeModel))
            SetValue(IntAutoDimWallTypesProperty, value)
        End Set
    End Property
    Public Property SelIntAutoDimWallType As WallTypeModel
        Get
            Return GetValue(SelIntAutoDimWallTypeProperty)
        End Get
        Set(ByVal value As WallTypeModel)
            SetValue(SelIntAutoDimWallTypeProperty, value)
        End Set
    End Property
    Public Property IgnoreProjIntAutoDimWallTypes As Boolean
        Get
            Return GetValue(IgnoreProjIntAutoDimWallTypesProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IgnoreProjIntAutoDimWallTypesProperty, value)
        End Set
    End Property
    Public Property AutoDimWallType() As DimensionType
        Get
            Return GetValue(AutoDimWallTypeProperty)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimWallTypeProperty, value)
        End Set
    End Property
    Public Property AutoDimOpeningType() As DimensionType
        Get
            Return GetValue(AutoDimOpeningTypeProperty)
        End Get
        Set(ByVal value As DimensionType)
            SetValue(AutoDimOpeningTypeProperty, value)
        End Set
    End Property
    Public Property AutoDimSpacing() As AutoDimSpacing
        Get
            Return GetValue(AutoDimSpacingProperty)
        End Get
        Set(ByVal value As AutoDimSpacing)
            SetValue(AutoDimSpacingProperty, value)
        End Set
    End Property
    Public Property ExtOpgAutoDimHideDims As String
        Get
            Return GetValue(ExtOpgAutoDimHideDimsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Property ExtWallAutoDimHideDims As String
        Get
            Return GetValue(ExtWallAutoDimHideDimsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimHideDimsProperty, value)
        End Set
    End Property
    Public Property IntAutoDimRelocateDims() As Boolean
        Get
            Return GetValue(IntAutoDimRelocateDimsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IntAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Property ExtOpgAutoDimRelocateDims() As Boolean
        Get
            Return GetValue(ExtOpgAutoDimRelocateDimsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExtOpgAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Property ExtWallAutoDimRelocateDims() As Boolean
        Get
            Return GetValue(ExtWallAutoDimRelocateDimsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ExtWallAutoDimRelocateDimsProperty, value)
        End Set
    End Property
    Public Property IntAutoDimRelocateWidthFactor As String
        Get
            Return GetValue(IntAutoDimRelocateWidthFactorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(IntAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Property ExtOpgAutoDimRelocateWidthFactor As String
        Get
            Return GetValue(ExtOpgAutoDimRelocateWidthFactorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Property ExtOpgAutoDimRelocateHeightFactor As String
        Get
            Return GetValue(ExtOpgAutoDimRelocateHeightFactorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtOpgAutoDimRelocateHeightFactorProperty, value)
        End Set
    End Property
    Public Property ExtWallAutoDimRelocateWidthFactor As String
        Get
            Return GetValue(ExtWallAutoDimRelocateWidthFactorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimRelocateWidthFactorProperty, value)
        End Set
    End Property
    Public Property ExtWallAutoDimRelocateHeightFactor As String
        Get
            Return GetValue(ExtWallAutoDimRelocateHeightFactorProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExtWallAutoDimRelocateHeightFactorProperty, value)
        End Set
    End Property
    Public Property ParentSheet As ViewSheet
        Get
            Return GetValue(ParentSheetProperty)
        End Get
        Set(ByVal value As ViewSheet)
            SetValue(ParentSheetProperty, value)
        End Set
    End Property
    Public Property OptSetCode As String
        Get
            Return GetValue(OptSetCodeProperty)
        End Get
        Set(ByVal value As String)
            SetValue(OptSetCodeProperty, value)
        End Set
    End Property
    Public Property SourceViewName As String
        Get
            Return GetValue(SourceViewNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(SourceViewNameProperty, value)
        End Set
    End Property
    Public Property NewOptSet As OptSet
        Get
            Return GetValue(NewOptSetProperty)
        End Get
        Set(ByVal value As OptSet)
            SetValue(NewOptSetProperty, value)
        End Set
    End Property
    Public Property NewSourceView As ViewModel
        Get
            Return GetValue(NewSourceViewProperty)
        End Get
        Set(ByVal value As ViewModel)
            SetValue(NewSourceViewProperty, value)
        End Set
    End Property
    Public Property NewView As View
        Get
            Return GetValue(NewViewProperty)
        End Get
        Set(ByVal value As View)
            SetValue(NewViewProperty, value)
        End Set
    End Property
    Public Property FullAvailableViewList As ObservableCollection(Of View)
        Get
            Return GetValue(FullAvailableViewListProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of View))
            SetValue(FullAvailableViewListProperty, value)
        End Set
    End Property
    Public Property FilteredViewList As ObservableCollection(Of View)
        Get
            Return GetValue(FilteredViewListProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of View))
            SetValue(FilteredViewListProperty, value)
        End Set
    End Property
    Public Property IsNotRemoved As Boolean
        Get
            Return GetValue(IsNotRemovedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsNotRemovedProperty, value)
        End Set
    End Property
    Public Property IsPrimarySolveView As Boolean?
        Get
            Return GetValue(IsPrimarySolveViewProperty)
        End Get
        Set(ByVal value As Boolean?)
            SetValue(IsPrimarySolveViewProperty, value)
        End Set
    End Property
    Public Property RevitLinks As ObservableCollection(Of RevitLinkModel)
        Get
            Return GetValue(RevitLinksProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of RevitLinkModel))
            SetValue(RevitLinksProperty, value)
        End Set
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Loads this view's saved auto-dimension settings from extensible storage into the bound
    ''' properties. Each setting is assigned only when its entity on Me.View is valid; otherwise the
    ''' existing value stays, so on a new instance unsaved settings remain "" or "1".
    ''' </summary>
    Public Sub GetAutoDimSettings(doc As Document)
        ' The path is passed on only to the AutoDimSpacing constructor further down.
        Dim path As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim IntAutoDimTypeSch As Schema = MySchemas.AutoDimIntTypeSchema
        Dim ExtOpgAutoDimTypeSch As Schema = MySchemas.AutoDimOpeningTypeSchema
        Dim ExtWallAutoDimTypeSch As Schema = MySchemas.AutoDimWallTypeSchema
        Dim AutoDimSpacingSch As Schema = MySchemas.AutoDimSpacingSchema
        Dim ExtAutoDimHideOverallSch As Schema = MySchemas.ExtAutoDimHideOverallSchema
        Dim IntAutoDimHideDimsSch As Schema = MySchemas.IntAutoDimHideDimensionsSchema
        Dim ExtOpgAutoDimHideDimsSch = MySchemas.ExtOpgAutoDimHideDimensionsSchema
        Dim ExtWallAutoDimHideDimsSch = MySchemas.ExtWallAutoDimHideDimensionsSchema
        Dim IntAutoDimRelocateDimsSch As Schema = MySchemas.IntAutoDimRelocateDimensionsSchema
        Dim ExtOpgAutoDimRelocateDimsSch As Schema = MySchemas.ExtOpgAutoDimRelocateDimensionsSchema
        Dim ExtWallAutoDimRelocateDimsSch As Schema = MySchemas.ExtWallAutoDimRelocateDimensionsSchema
        Dim IntAutoDimWallModeSch As Schema = MySchemas.IntAutoDimWallModeSchema
        Dim IntAutoDimWallTypeOverridesSch As Schema = MySchemas.IntAutoDimWallTypeOverridesSchema
        Dim IntAutoDimWallTypeOverrideSch As Schema = MySchemas.IntAutoDimWallTypeOverrideSchema


        ' GetEntity returns an entity whose IsValid is False when the view holds no data for that
        ' schema, and every check below relies on this.
        Dim IntAutoDimEnt As Entity = Me.View.GetEntity(IntAutoDimTypeSch)
        Dim ExtOpgAutoDimEnt As Entity = Me.View.GetEntity(ExtOpgAutoDimTypeSch)
        Dim ExtWallAutoDimEnt As Entity = Me.View.GetEntity(ExtWallAutoDimTypeSch)
        Dim AutoDimSpacingEnt As Entity = Me.View.GetEntity(AutoDimSpacingSch)
        Dim ExtAutoDimHideOverallEnt As Entity = Me.View.GetEntity(ExtAutoDimHideOverallSch)
        Dim IntAutoDimHideDimsEnt As Entity = Me.View.GetEntity(IntAutoDimHideDimsSch)
        Dim ExtOpgAutoDimHideDimsEnt As Entity = Me.View.GetEntity(ExtOpgAutoDimHideDimsSch)
        Dim ExtWallAutoDimHideDimsEnt As Entity = Me.View.GetEntity(ExtWallAutoDimHideDimsSch)
        Dim IntAutoDimRelocateDimsEnt As Entity = Me.View.GetEntity(IntAutoDimRelocateDimsSch)
        Dim ExtOpgAutoDimRelocateDimsEnt As Entity = Me.View.GetEntity(ExtOpgAutoDimRelocateDimsSch)
        Dim ExtWallAutoDimRelocateDimsEnt As Entity = Me.View.GetEntity(ExtWallAutoDimRelocateDimsSch)
        Dim IntAutoDimWallModeEnt As Entity = Me.View.GetEntity(IntAutoDimWallModeSch)
        Dim IntAutoDimWallTypesOverridesEnt = Me.View.GetEntity(IntAutoDimWallTypeOverridesSch)


        ' Dimension types are stored as ElementIds and resolved against doc; if the element no
        ' longer exists, GetElement gives Nothing and the property becomes Nothing.
        If IntAutoDimEnt.IsValid Then
            Me.AutoDimInteriorType = CType(doc.GetElement(IntAutoDimEnt.Get(Of ElementId)(IntAutoDimTypeSch.GetField("Value"))), DimensionType)
        End If
        If ExtOpgAutoDimEnt.IsValid Then
            Me.AutoDimOpeningType = CType(doc.GetElement(ExtOpgAutoDimEnt.Get(Of ElementId)(ExtOpgAutoDimTypeSch.GetField("Value"))), DimensionType)
        End If
        If ExtWallAutoDimEnt.IsValid Then
            Me.AutoDimWallType = CType(doc.GetElement(ExtWallAutoDimEnt.Get(Of ElementId)(ExtWallAutoDimTypeSch.GetField("Value"))), DimensionType)
        End If
        If IntAutoDimHideDimsEnt.IsValid Then
            Me.IntAutoDimHideDims = IntAutoDimHideDimsEnt.Get(Of String)(IntAutoDimHideDimsSch.GetField("Value"))
        End If
        If IntAutoDimHideDimsEnt.IsValid Then
            Me.IntAutoDimHideDims = IntAutoDimHideDimsEnt.Get(Of String)(IntAutoDimHideDimsSch.GetField("Value"))
        End If
        If ExtOpgAutoDimHideDimsEnt.IsValid Then
            Me.ExtOpgAutoDimHideDims = ExtOpgAutoDimHideDimsEnt.Get(Of String)(ExtOpgAutoDimHideDimsSch.GetField("Value"))
        End If
        If ExtWallAutoDimHideDimsEnt.IsValid Then
            Me.ExtWallAutoDimHideDims = ExtWallAutoDimHideDimsEnt.Get(Of String)(ExtWallAutoDimHideDimsSch.GetField("Value"))
        End If
        ' A valid relocation entity means relocation is on. The interior entity stores only a
        ' width factor, which the width-factor callback then reformats.
        If IntAutoDimRelocateDimsEnt.IsValid Then
            Me.IntAutoDimRelocateDims = True
            Me.IntAutoDimRelocateWidthFactor = IntAutoDimRelocateDimsEnt.Get(Of String)(IntAutoDimRelocateDimsSch.GetField("Value"))
        End If
        ' Exterior opening relocation is stored as one "width,height" string; for example "1.5, 2"
        ' splits into "1.5" and " 2", which trim to "1.5" and "2". With no comma, arr(1) throws
        ' and the empty Catch swallows it, so the width is already updated while the height keeps
        ' its previous value.
        If ExtOpgAutoDimRelocateDimsEnt.IsValid Then
            Me.ExtOpgAutoDimRelocateDims = True
            Try
                Dim arr() As String = ExtOpgAutoDimRelocateDimsEnt.Get(Of String)(ExtOpgAutoDimRelocateDimsSch.GetField("Value")).Split(","c)
                Me.ExtOpgAutoDimRelocateWidthFactor = arr(0).Trim(",").Trim
                Me.ExtOpgAutoDimRelocateHeightFactor = arr(1).Trim(",").Trim
            Catch ex As Exception
            End Try
        End If
        ' Exterior wall relocation uses the same "width,height" layout, with the same behaviour
        ' when the comma is missing, as openings.
        If ExtWallAutoDimRelocateDimsEnt.IsValid Then
            Me.ExtWallAutoDimRelocateDims = True
            Try
                Dim arr() As String = ExtWallAutoDimRelocateDimsEnt.Get(Of String)(ExtWallAutoDimRelocateDimsSch.GetField("Value")).Split(","c)
                Me.ExtWallAutoDimRelocateWidthFactor = arr(0).Trim(",").Trim
                Me.ExtWallAutoDimRelocateHeightFactor = arr(1).Trim(",").Trim
            Catch ex As Exception
            End Try
        End If
        ' The wall mode is stored as an Integer and cast to the IntAutoDimWallMode enum, and the
        ' EnumModel takes the enum's name as its text. IsLoading is False here, so this assignment
        ' also pushes the mode into the wall types held at this moment, before the lines below
        ' replace that collection.
        If IntAutoDimWallModeEnt.IsValid Then
            Dim m As IntAutoDimWallMode = CType(IntAutoDimWallModeEnt.Get(Of Integer)(IntAutoDimWallModeSch.GetField("Value")), IntAutoDimWallMode)
            Me.IntAutoDimWallMode = New EnumModel(m.ToString, m)
        End If
        ' AutoDimSpacing is built from the view and the XML path when either the spacing entity or
        ' the hide-overall entity exists; otherwise it keeps its current value, which is Nothing
        ' on a new instance.
        If AutoDimSpacingEnt.IsValid OrElse ExtAutoDimHideOverallEnt.IsValid Then
            Me.AutoDimSpacing = New AutoDimSpacing(Me.View, path)
        End If
        ' The wall-type list is always rebuilt from the document, so each call applies view-level
        ' overrides to fresh wall-type models.
        Me.IntAutoDimWallTypes = New ObservableCollection(Of WallTypeModel)(SettingTools.GetWallTypes(doc))
        ' Overrides are a list of sub-entities, each pairing a WallTypeId with an Integer mode,
        ' matched by IntegerValue. An override whose wall type is not in the rebuilt list is
        ' skipped. A matching type is marked as checked at view level and given an EnumModel with
        ' empty text.
        If IntAutoDimWallTypesOverridesEnt.IsValid Then
            Me.IgnoreProjIntAutoDimWallTypes = IntAutoDimWallTypesOverridesEnt.Get(Of Boolean)(IntAutoDimWallTypeOverridesSch.GetField("IgnoreProjectWallTypeOverrides"))
            For Each ent As Entity In IntAutoDimWallTypesOverridesEnt.Get(Of IList(Of Entity))("WallTypeOverrides")
                Dim wtId As ElementId = ent.Get(Of ElementId)("WallTypeId")
                Dim wMode As Integer = ent.Get(Of Integer)("Value")
                For Each wt As WallTypeModel In Me.IntAutoDimWallTypes
                    If wt.WallType.Id.IntegerValue = wtId.IntegerValue Then
                        wt.IsCheckedViewLevel = True
                        wt.IntAutoDimWallMode = New EnumModel("", wMode)
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Works out which interior wall mode applies to one wall in this view and selects the matching
    ''' IntAutoDimWallModes entry as this object's IntAutoDimWallMode. elem must be a Wall, or the
    ''' cast throws. From weakest to strongest, the sources are the project mode, the wall type's
    ''' project-level override, and then, for this view's entry in IntAutoDimViewGroups, its
    ''' view-level wall-type override or its general view mode.
    ''' </summary>
    Public Sub UpdateWallInstanceDimMode(elem As Element,
                                         ProjIntAutoDimWallMode As IntAutoDimWallMode,
                                         ProjIntAutoDimWallTypes As List(Of WallTypeModel),
                                         IntAutoDimViewGroups As List(Of ViewGroup),
                                         IntAutoDimWallModes As List(Of EnumModel))
        Dim wallElem As Wall = CType(elem, Wall)
        Dim m As IntAutoDimWallMode = ProjIntAutoDimWallMode
        ' When this instance itself is checked, its own mode applies to every wall and none of the
        ' override lists is consulted. A Nothing IsChecked goes to the Else branch.
        If Me.IsChecked Then 'Get ViewModel Dimensioning override for all walls regardless of type
            m = CType(Me.IntAutoDimWallMode.Value, IntAutoDimWallMode)
        Else
            ' For the project-level wall-type override, the first type with the wall's type id
            ' decides. If that type is not checked at project level, the project mode stands.
            For Each wt As WallTypeModel In ProjIntAutoDimWallTypes
                If wt.WallType.Id.IntegerValue = wallElem.WallType.Id.IntegerValue Then
                    If wt.IsCheckedProjectLevel Then
                        m = CType(wt.IntAutoDimWallMode.Value, IntAutoDimWallMode)
                    End If
                    Exit For
                End If
            Next
            ' The view-group entry is found by view id and may be a different ViewModel object
            ' from Me; its IsChecked value and settings are the ones used. The Exit For at the
            ' bottom leaves only the inner loop, so a later group holding the same view can change
            ' m again.
            For Each vg As ViewGroup In IntAutoDimViewGroups
                For Each vm As ViewModel In vg.Views
                    If vm.View.Id.IntegerValue = Me.View.Id.IntegerValue Then
                        If vm.IsChecked Then
                            For Each wt As WallTypeModel In vm.IntAutoDimWallTypes
                                If wt.WallType.Id.IntegerValue = wallElem.WallType.Id.IntegerValue Then
                                    If wt.IsCheckedViewLevel Then
                                        m = CType(wt.IntAutoDimWallMode.Value, IntAutoDimWallMode)
                                    Else
                                        ' Example: the project mode is P, the wall type is checked
                                        ' at project level with mode X, the view entry is checked
                                        ' with mode V, and the type is not checked at view level.
                                        ' Then m is X, or V if the entry ignores project wall-type
                                        ' overrides.
                                        If Not wt.IsCheckedProjectLevel OrElse vm.IgnoreProjIntAutoDimWallTypes Then
                                            m = CType(vm.IntAutoDimWallMode.Value, IntAutoDimWallMode)
                                        End If
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                        Exit For
                    End If
                Next
            Next
        End If

        ' Maps the resolved value back to an EnumModel instance from the supplied list; with no
        ' match, IntAutoDimWallMode keeps its previous value. IsLoading is raised around the
        ' assignment so the change callback does not overwrite the wall types' own modes.
        For Each em As EnumModel In IntAutoDimWallModes
            If em.Value = m Then
                IsLoading = True
                Me.IntAutoDimWallMode = em
                IsLoading = False
                Exit For
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Parameterless form for entries without a Revit view: View stays Nothing and ViewId stays 0.
    ''' Text fields start empty, relocation factors start at "1", and collections start empty so
    ''' later loops never meet Nothing. The factor callbacks still format their "1" values here,
    ''' because they check IsUserClick, not IsLoading.
    ''' </summary>
    Public Sub New()
        IsLoading = True
        Me.IsEnabled = True
        Me.IsChecked = False
        Me.SourceViewName = ""
        Me.OptSetCode = ""
        Me.ViewType = ""
        Me.ViewTitle = ""
        Me.ViewTypeAndTitle = ""

        Me.IntAutoDimWallMode = New EnumModel("", -1)
        Me.IntAutoDimWallTypes = New ObservableCollection(Of WallTypeModel)
        Me.IntAutoDimHideDims = ""
        Me.ExtOpgAutoDimHideDims = ""
        Me.ExtWallAutoDimHideDims = ""
        Me.IntAutoDimRelocateWidthFactor = "1"
        Me.ExtOpgAutoDimRelocateWidthFactor = "1"
        Me.ExtWallAutoDimRelocateWidthFactor = "1"
        Me.ExtOpgAutoDimRelocateHeightFactor = "1"
        Me.ExtWallAutoDimRelocateHeightFactor = "1"

        Me.ExportOptionSets = New ObservableCollection(Of OptSet)

        Me.IsNotRemoved = True

        Me.RevitLinks = New ObservableCollection(Of RevitLinkModel)

        IsLoading = False
    End Sub

    ''' <summary>
    ''' Builds the model from a Revit view: ViewType comes from the text of the view's VIEW_FAMILY
    ''' parameter, and ViewId from its ElementId integer.
    ''' </summary>
    Public Sub New(ByVal v As View)
        IsLoading = True
        Me.ViewType = v.Parameter(BuiltInParameter.VIEW_FAMILY).AsString
        Me.View = v
        Me.ViewId = v.Id.IntegerValue

        ' Sheets are titled by number and name, so sheet number A101 named Plans gives "A101 -
        ' Plans"; other views use their name alone.
        If v.ViewType = Autodesk.Revit.DB.ViewType.DrawingSheet Then
            Me.ViewTitle = CType(v, ViewSheet).SheetNumber & " - " & v.Name
        Else
            Me.ViewTitle = v.Name
        End If

        ' Combined label: for example, type "Floor Plan" and title "Level 1" give "Floor Plan:
        ' Level 1".
        Me.ViewTypeAndTitle = Me.ViewType & ": " & Me.ViewTitle
        Me.SourceViewName = ""
        Me.OptSetCode = ""

        ' The remaining defaults match the parameterless constructor, so both kinds of instance
        ' start from the same auto-dimension state before GetAutoDimSettings runs.
        Me.IntAutoDimWallMode = New EnumModel("", -1)
        Me.IntAutoDimWallTypes = New ObservableCollection(Of WallTypeModel)
        Me.IntAutoDimHideDims = ""
        Me.ExtOpgAutoDimHideDims = ""
        Me.ExtWallAutoDimHideDims = ""
        Me.IntAutoDimRelocateWidthFactor = "1"
        Me.ExtOpgAutoDimRelocateWidthFactor = "1"
        Me.ExtWallAutoDimRelocateWidthFactor = "1"
        Me.ExtOpgAutoDimRelocateHeightFactor = "1"
        Me.ExtWallAutoDimRelocateHeightFactor = "1"


        Me.IsEnabled = True
        Me.IsChecked = False

        Me.ExportOptionSets = New ObservableCollection(Of OptSet)
        Me.IsNotRemoved = True

        Me.RevitLinks = New ObservableCollection(Of RevitLinkModel)

        IsLoading = False
    End Sub
End Class
End Namespace
