' A Revit dialog where the user picks option sets, project files, export flags and solve-on-server
' settings. The constructor creates every bound collection and then sets DataContext to the window
' itself, so the XAML binds straight to the dependency properties and command properties declared
' here. The dialog offers two ways to choose: a grouped option-set tree built by OptSetsGrouped,
' and a sheet, view and option-set tree that UpdateFilteredUsedRefs rebuilds from SheetGroups
' using the source-view and option-set checkbox filters. IsUserCheck is shared by the "show all"
' callbacks and the item click handlers so that syncing one side does not push changes back into
' the other. OK is enabled only when at least one project file and at least one option set or view
' is chosen.
Imports System.Windows

Namespace Views
Public Class SolveOptionSets

    ''' <summary>
    ''' Copied into OptSetsGrouped.lspecFile by Window_Loaded, so it has to be assigned before the
    ''' window loads; a later assignment does not reach the grouping object.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Revit document passed to the constructor. The constructor uses it to read the settings XML,
    ''' and SelectUsed_Click uses it to collect sheets and resolve placed views.
    ''' </summary>
    Public doc As Autodesk.Revit.DB.Document

    ''' <summary>
    ''' Guards against re-entry between the two "show all" checkboxes and their item lists. While it
    ''' is False, the ShowAll change callbacks do nothing, so code can set ShowAllSourceViews or
    ''' ShowAllOptSets to mirror the items without rewriting every item and rebuilding the tree a
    ''' second time. Every path that clears it sets it back to True.
    ''' </summary>
    Private IsUserCheck As Boolean = True

    ''' <summary>
    ''' Each property below pairs a registered DependencyProperty with a CLR wrapper that goes
    ''' through GetValue and SetValue, so XAML bindings and code share one value store. Without
    ''' metadata the default is the type default: False for Booleans and Nothing for reference
    ''' types. That is why the constructor assigns every collection before any binding reads it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = _
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProjectSettingsProperty As DependencyProperty = _
            DependencyProperty.Register("ProjectSettings", GetType(LotSpec.Common.Models.ProjectSettings), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ProjectSettings As LotSpec.Common.Models.ProjectSettings
        Get
            Return GetValue(ProjectSettingsProperty)
        End Get
        Set(value As LotSpec.Common.Models.ProjectSettings)
            SetValue(ProjectSettingsProperty, value)
        End Set
    End Property

    'Flags for X-Ray Export.
    Public Shared ReadOnly IsXrayInstalledProperty As DependencyProperty = _
            DependencyProperty.Register("IsXrayInstalled", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    ''' <summary>
    ''' Set once in the constructor from SettingTools.IsXrayInstalled. ExportFBX, ExportXray,
    ''' ExportIFC, Mirror and ExecuteRoutines below are plain Boolean flags with no change callback,
    ''' and none of them is read inside this class.
    ''' </summary>
    Public Property IsXrayInstalled As Boolean
        Get
            Return GetValue(IsXrayInstalledProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsXrayInstalledProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportFBXProperty As DependencyProperty = _
        DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ExportFBX As Boolean
        Get
            Return GetValue(ExportFBXProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportFBXProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportXrayProperty As DependencyProperty = _
        DependencyProperty.Register("ExportXray", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ExportXray As Boolean
        Get
            Return GetValue(ExportXrayProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportXrayProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportIFCProperty As DependencyProperty = _
        DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ExportIFC As Boolean
        Get
            Return GetValue(ExportIFCProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportIFCProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MirrorProperty As DependencyProperty = _
        DependencyProperty.Register("Mirror", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExecuteRoutinesProperty As DependencyProperty = _
        DependencyProperty.Register("ExecuteRoutines", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ExecuteRoutines As Boolean
        Get
            Return GetValue(ExecuteRoutinesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExecuteRoutinesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Source of group names: the entry at index i names the i-th group added to OptSetGroups.
    ''' AddOptSetGroupCommand_CanExecute also uses its count as the upper limit on
    ''' OptSetGroups.Count.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("OptGroups", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property OptGroups As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The full option-set list. OkCommand_CanExecute reads IsEnabled and IsSelected on each item
    ''' when the first tab is active, and SelectUsed_Click clears and then re-marks IsSelected on
    ''' every item.
    ''' </summary>
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = _
        DependencyProperty.Register("OptSets", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property OptSets As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Builds the grouped option-set tree. It receives lspecFile on load and is rebuilt by
    ''' ReloadOptSets from OptSets and OptSetGroups.
    ''' </summary>
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = _
        DependencyProperty.Register("OptSetsGrouped", GetType(LotSpec.Common.Models.OptSetGroup), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property OptSetsGrouped As LotSpec.Common.Models.OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As LotSpec.Common.Models.OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The grouping levels the user has chosen, in order. Items are appended by Window_Loaded and
    ''' AddOptSetGroupCommand and removed from the end by RemoveOptSetGroupCommand.
    ''' </summary>
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("OptSetGroups", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property OptSetGroups As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' OkCommand_CanExecute requires at least one item with IsChecked. SolveOnServerCommand_Execute
    ''' disables and unchecks the items flagged IsCloudModel.
    ''' </summary>
    Public Shared ReadOnly ProjectFilesProperty As DependencyProperty = _
        DependencyProperty.Register("ProjectFiles", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ProjectFile)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property ProjectFiles As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ProjectFile)
        Get
            Return GetValue(ProjectFilesProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ProjectFile))
            SetValue(ProjectFilesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The unfiltered sheet tree. UpdateFilteredUsedRefs only reads it and builds copies, so
    ''' widening a filter can bring back views that an earlier filter removed.
    ''' </summary>
    Public Shared ReadOnly SheetGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("SheetGroups", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property SheetGroups As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup)
        Get
            Return GetValue(SheetGroupsProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup))
            SetValue(SheetGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The tree the user checks and expands. UpdateFilteredUsedRefs replaces it wholesale with
    ''' fresh copies, so expand state set by the commands below does not survive a rebuild. View
    ''' selection does survive, because it is carried over by option-set code.
    ''' </summary>
    Public Shared ReadOnly SheetGroupsFilteredProperty As DependencyProperty = _
        DependencyProperty.Register("SheetGroupsFiltered", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property SheetGroupsFiltered As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup)
        Get
            Return GetValue(SheetGroupsFilteredProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.SheetSortGroup))
            SetValue(SheetGroupsFilteredProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Source-view filter items. A view in SheetGroups passes when some item here has IsChecked set
    ''' and the same SourceViewName, compared case-insensitively.
    ''' </summary>
    Public Shared ReadOnly SourceViewsFilterProperty As DependencyProperty = _
        DependencyProperty.Register("SourceViewsFilter", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ViewModel)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property SourceViewsFilter As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ViewModel)
        Get
            Return GetValue(SourceViewsFilterProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.ViewModel))
            SetValue(SourceViewsFilterProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowAllSourceViewsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowAllSourceViews", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets), _
                                    New FrameworkPropertyMetadata(AddressOf OnShowAllSourceViewPropertyChanged))

    Public Property ShowAllSourceViews As Boolean
        Get
            Return GetValue(ShowAllSourceViewsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowAllSourceViewsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs only when the value actually changes, because dependency-property callbacks do not fire
    ''' on an equal assignment. When the user toggles the master checkbox, it copies the new state
    ''' into every source-view item and rebuilds the filtered tree once. IsUserCheck stays False
    ''' during the loop and the rebuild, so any nested change to ShowAllSourceViews cannot start a
    ''' second pass.
    ''' </summary>
    Private Shared Sub OnShowAllSourceViewPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim soModule = CType(d, SolveOptionSets)
        If soModule.IsUserCheck Then
            soModule.IsUserCheck = False
            For Each sv As Models.ViewModel In soModule.SourceViewsFilter
                sv.IsChecked = soModule.ShowAllSourceViews
            Next
            soModule.UpdateFilteredUsedRefs()
            soModule.IsUserCheck = True
        End If
    End Sub

    ''' <summary>
    ''' Option-set filter items. A view passes when some item here has IsSelected set and the same
    ''' Code as the view's OptSetCode, compared case-insensitively.
    ''' </summary>
    Public Shared ReadOnly UsedOptSetsFilterProperty As DependencyProperty = _
        DependencyProperty.Register("UsedOptSetsFilter", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet)), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property UsedOptSetsFilter As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet)
        Get
            Return GetValue(UsedOptSetsFilterProperty)
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptSet))
            SetValue(UsedOptSetsFilterProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowAllOptSetsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowAllOptSets", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets), _
                                    New FrameworkPropertyMetadata(AddressOf OnShowAllOptSetsPropertyChanged))

    Public Property ShowAllOptSets As Boolean
        Get
            Return GetValue(ShowAllOptSetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowAllOptSetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the source-view callback: it pushes the master state into every option-set
    ''' filter item, rebuilds once, and is skipped while IsUserCheck is False.
    ''' </summary>
    Private Shared Sub OnShowAllOptSetsPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim soModule = CType(d, SolveOptionSets)
        If soModule.IsUserCheck Then
            soModule.IsUserCheck = False
            For Each os As Common.Models.OptSet In soModule.UsedOptSetsFilter
                os.IsSelected = soModule.ShowAllOptSets
            Next
            soModule.UpdateFilteredUsedRefs()
            soModule.IsUserCheck = True
        End If
    End Sub

    ''' <summary>
    ''' SolveOnServerCommand_CanExecute forces this back to False whenever the DispatchQueue folder
    ''' cannot be confirmed to exist.
    ''' </summary>
    Public Shared ReadOnly SolveOnServerProperty As DependencyProperty = _
        DependencyProperty.Register("SolveOnServer", GetType(Boolean), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property SolveOnServer As Boolean
        Get
            Return GetValue(SolveOnServerProperty)
        End Get
        Set(value As Boolean)
            SetValue(SolveOnServerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Folder path that SolveOnServerCommand_CanExecute tests for existence before any server
    ''' feature is allowed.
    ''' </summary>
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = _
        DependencyProperty.Register("DispatchQueue", GetType(String), GetType(LotSpec.Revit.Views.SolveOptionSets))

    Public Property DispatchQueue As String
        Get
            Return GetValue(DispatchQueueProperty)
        End Get
        Set(value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Adds the first grouping level. It is named from OptGroups at index OptSetGroups.Count, which
    ''' is 0 when OptSetGroups is still as the constructor left it (empty).
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        'Initailize the OptSetGrouping Object
        'Set the location of the LSPEC XML File
        OptSetsGrouped.lspecFile = lspecFile
        'Add the first Group
        Dim newGroup As New LotSpec.Common.Models.OptGroup
        ' If OptGroups has no entry at that index, the exception is swallowed and a group with the
        ' default name is still added.
        Try
            newGroup.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception

        End Try
        OptSetGroups.Add(newGroup)
    End Sub

#Region "Reload Routine for the Program"
    ''' <summary>
    ''' Rebuilds the grouped option-set tree from the current option sets and grouping levels. In
    ''' this class it is called only after a grouping level is removed.
    ''' </summary>
    Private Sub ReloadOptSets()
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
    End Sub

#End Region

#Region "Populate Filtered Used Ref Values"

    ''' <summary>
    ''' Rebuilds SheetGroupsFiltered in three passes. First it records the option-set codes of views
    ''' selected in the current filtered tree. Then it builds pruned copies from SheetGroups that
    ''' pass both filters. Finally it reselects views in the new tree by code. Selection is
    ''' remembered per code, not per view. For example, if one view with code A was selected, then
    ''' after the rebuild every view with code A is selected, including ones that were just filtered
    ''' back in. The first pass has to run before SheetGroupsFiltered is replaced, or the selection
    ''' is lost.
    ''' </summary>
    Public Sub UpdateFilteredUsedRefs()
        'We need to create a new filtered list to reload the used references based on the new filter.
        Dim ostFilter As New List(Of LotSpec.Common.Models.OptSet)
        'Step 1. Get the Optsets in the current SheetGroups (Unfiltered).
        For Each ssg As Models.SheetSortGroup In SheetGroupsFiltered
            For Each sssg As Models.SheetSubsortGroup In ssg.SheetSubsorts
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    For Each av As LotSpec.Revit.Models.ViewModel In vsm.Views
                        If av.IsSelected Then
                            ' The match is case-insensitive through ToLower, so codes "A1" and
                            ' "a1" are recorded once.
                            Dim osTemp = From ostTmp In ostFilter Where ostTmp.Code.ToLower = av.OptSetCode.ToLower
                            If osTemp.Count < 1 Then
                                ' Only the Code of these placeholder OptSet objects is compared
                                ' later.
                                ostFilter.Add(New Common.Models.OptSet(av.OptSetCode, ""))
                            End If
                        End If
                    Next
                Next
            Next
        Next
        'Step 2. Filter the Sheet Groups to only used sets. 
        Dim ssgFilter As New List(Of LotSpec.Revit.Models.SheetSortGroup)
        For Each ssg As Models.SheetSortGroup In SheetGroups
            ' Builds new objects rather than removing items in place, so SheetGroups keeps every
            ' view for later rebuilds.
            Dim ssgTemp As New Models.SheetSortGroup(ssg.Name)

            For Each sssg As Models.SheetSubsortGroup In ssg.SheetSubsorts
                ' Subsort and sheet copies start expanded. The sort-group copy's IsExpanded is
                ' left at whatever the constructor gives it.
                Dim sssgTemp As New Models.SheetSubsortGroup(sssg.Name) With {
                    .IsExpanded = True
                }

                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    ' The copy carries only ViewSheet, Name and IsExpanded. IsSelected is not
                    ' copied, and view selection is restored in the third pass instead.
                    Dim vsmTemp As New LotSpec.Revit.Models.ViewSheetModel(vsm.ViewSheet) With {
                        .Name = vsm.Name,
                        .IsExpanded = True
                    }

                    For Each av As LotSpec.Revit.Models.ViewModel In vsm.Views
                        'Filter for selected Source Views.
                        Dim vs = From sv In SourceViewsFilter Where sv.IsChecked AndAlso sv.SourceViewName.ToLower = av.SourceViewName.ToLower
                        If vs.Count > 0 Then
                            Dim os = From ostTmp In UsedOptSetsFilter Where ostTmp.IsSelected AndAlso ostTmp.Code.ToLower = av.OptSetCode.ToLower
                            If os.Count > 0 Then
                                ' A fresh ViewModel wrapping the same Revit View, with its code,
                                ' source-view name and title copied across.
                                Dim avTemp As New LotSpec.Revit.Models.ViewModel(av.View) With {
                                    .OptSetCode = av.OptSetCode,
                                    .SourceViewName = av.SourceViewName,
                                    .ViewTitle = av.ViewTitle
                                }
                                vsmTemp.Views.Add(avTemp)
                            End If
                        End If
                    Next
                    ' Empty levels are pruned bottom-up. For example, if both views on a sheet
                    ' have unchecked source views, the sheet gets no copy. If that was its
                    ' subsort's only sheet, the subsort is dropped, and so on up to the sort
                    ' group.
                    If vsmTemp.Views.Count > 0 Then
                        sssgTemp.Sheets.Add(vsmTemp)
                    End If
                Next
                If sssgTemp.Sheets.Count > 0 Then
                    ssgTemp.SheetSubsorts.Add(sssgTemp)
                End If
            Next
            If ssgTemp.SheetSubsorts.Count > 0 Then
                ' Subsorts are re-ordered by Name with the default string comparer. Sort groups
                ' keep the order they have in SheetGroups, and sheets and views keep their
                ' original order.
                ssgTemp.SheetSubsorts = New System.Collections.ObjectModel.ObservableCollection(Of Models.SheetSubsortGroup)(ssgTemp.SheetSubsorts.OrderBy(Function(sssgTmp) sssgTmp.Name).ToList)
                ssgFilter.Add(ssgTemp)
            End If
        Next

        ' Assigning a new collection to the dependency property makes bindings pick up the rebuilt
        ' tree. The previous copies and their expand state are discarded.
        SheetGroupsFiltered = New System.Collections.ObjectModel.ObservableCollection(Of Models.SheetSortGroup)(ssgFilter)

        ' Only view-level IsSelected is restored here. For example, if the recorded codes are
        ' {"A"}, a rebuilt view with code "a" is selected, and its sheet, subsort and sort-group
        ' IsSelected are left as constructed.
        For Each ssg As Models.SheetSortGroup In SheetGroupsFiltered
            For Each sssg As Models.SheetSubsortGroup In ssg.SheetSubsorts
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    For Each av As LotSpec.Revit.Models.ViewModel In vsm.Views
                        Dim osTemp = From ostTmp In ostFilter Where ostTmp.Code.ToLower = av.OptSetCode.ToLower
                        If osTemp.Count > 0 Then
                            av.IsSelected = True
                        End If
                    Next
                Next
            Next
        Next
    End Sub

#End Region

#Region "Filter the Used References List using the Used Opt Sets and Used Source View"
    ''' <summary>
    ''' Runs after a single option-set filter item is clicked. It rebuilds the tree, then syncs the
    ''' master checkbox: True only if every item is selected, otherwise False. For example, with
    ''' three items and one unchecked, ShowAllOptSets becomes False. An empty list yields True.
    ''' IsUserCheck is cleared first so that setting the master does not rewrite the items.
    ''' </summary>
    Private Sub UsedOptSets_Click(sender As Object, e As RoutedEventArgs)
        UpdateFilteredUsedRefs()
        IsUserCheck = False
        For Each os As Common.Models.OptSet In UsedOptSetsFilter
            If Not os.IsSelected Then
                ShowAllOptSets = False
                IsUserCheck = True
                ' Restores IsUserCheck before the early exit. Leaving it False would make the
                ' master checkbox ignore the user from then on.
                Exit Sub
            End If
        Next
        ShowAllOptSets = True
        IsUserCheck = True
    End Sub

    ''' <summary>
    ''' Same sync as UsedOptSets_Click, applied to the source-view filter and ShowAllSourceViews.
    ''' </summary>
    Private Sub UsedSourceView_Click(sender As Object, e As RoutedEventArgs)
        UpdateFilteredUsedRefs()
        IsUserCheck = False
        For Each sv As LotSpec.Revit.Models.ViewModel In SourceViewsFilter
            If Not sv.IsChecked Then
                ShowAllSourceViews = False
                IsUserCheck = True
                Exit Sub
            End If
        Next
        ShowAllSourceViews = True
        IsUserCheck = True
    End Sub

    ''' <summary>
    ''' Replaces the option-set selection with the sets actually used in the document. It clears
    ''' every IsSelected, collects codes from views placed on any sheet, and then selects the
    ''' matching OptSets. Unlike the filtered tree, matching here compares Code exactly, so the case
    ''' must agree.
    ''' </summary>
    Private Sub SelectUsed_Click(sender As Object, e As RoutedEventArgs)
        For Each os As LotSpec.Common.Models.OptSet In OptSets
            os.IsSelected = False
        Next

        Dim usedSets As New List(Of Common.Models.OptSet)
        Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(doc)
        collector.OfClass(GetType(Autodesk.Revit.DB.ViewSheet))

        'Check Used Sets in the project
        For Each vs As Autodesk.Revit.DB.ViewSheet In collector
            'Check all Views on the sheets
            For Each aID As Autodesk.Revit.DB.ElementId In vs.GetAllPlacedViews()
                ' A view placed on several sheets is visited once per sheet. Duplicate codes in
                ' usedSets do no harm because matching only tests Count > 0.
                Dim av As Autodesk.Revit.DB.Element = doc.GetElement(aID)
                'Check for LotSpec Settings
                Dim lotView As Autodesk.Revit.DB.ExtensibleStorage.Entity = av.GetEntity(MySchemas.MasterSetViewSchema)
                Dim lotData As Autodesk.Revit.DB.ExtensibleStorage.Entity = av.GetEntity(MySchemas.MasterSetDataSchema)
                ' Only views carrying a valid entity of the view schema contribute. The code
                ' itself is read from the data schema entity, and any exception from that read is
                ' swallowed, so such a view simply adds no code.
                If lotView.IsValid Then
                    Try
                        usedSets.Add(New Common.Models.OptSet(lotData.Get(Of String)("OptionSetCode"), ""))
                    Catch ex As Exception

                    End Try
                End If
            Next
        Next

        'Find the Matching Way Sets
        For Each ostTemp As Common.Models.OptSet In OptSets
            ' Exact, case-sensitive equality on Code.
            Dim ost = From os In usedSets Where os.Code = ostTemp.Code
            If ost.Count > 0 Then
                ostTemp.IsSelected = True
            End If
        Next

    End Sub
#End Region

#Region "OK / Cancel Routines"
    ''' <summary>
    ''' Each read of the property builds a new RelayCommand. A binding keeps the instance it read,
    ''' and the same applies to every command property below.
    ''' </summary>
    Public ReadOnly Property OkCommand As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' First requires at least one checked project file. Then, on tab index 0, it requires an
    ''' option set that is both enabled and selected; on any other tab, it requires a selected view
    ''' anywhere in SheetGroupsFiltered. For example, with one checked file on tab 1 and no view
    ''' selected, it returns False.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Dim bProjFil As Boolean = False
        For Each pf As LotSpec.Revit.Models.ProjectFile In ProjectFiles
            If pf.IsChecked = True Then
                bProjFil = True
                Exit For
            End If
        Next
        If bProjFil = False Then
            Return False
        End If
        'Get Opt Set Checks.
        'Based on which tab is selected, check either the filter refs list or selected opt sets. 
        If tabs.SelectedIndex = 0 Then
            'This Tab we'll check the Opt Sets 
            Dim bOptSet As Boolean = False
            For Each ost As LotSpec.Common.Models.OptSet In OptSets
                If ost.IsEnabled Then
                    If ost.IsSelected Then
                        Return True
                    End If
                End If
            Next
        Else
            'This one we'll check the ViewList
            For Each ssg As Models.SheetSortGroup In SheetGroupsFiltered

                For Each sssg As Models.SheetSubsortGroup In ssg.SheetSubsorts
                    For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                        For Each av As LotSpec.Revit.Models.ViewModel In vsm.Views
                            If av.IsSelected Then
                                Return True
                            End If
                        Next
                    Next
                Next
            Next
        End If
        Return False
    End Function

    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' Setting DialogResult to True closes a window opened with ShowDialog and makes ShowDialog
        ' return True. Cancel only calls Close, so its ShowDialog result is False.
        DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Me.Close()
    End Sub


#End Region

#Region "Optional Set Grouping Commands"
    Public ReadOnly Property AddOptSetGroupCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Caps the number of grouping levels at the number of available group names. For example, with
    ''' 3 OptGroups and 3 OptSetGroups it returns False. While this check is honoured, the index
    ''' used by the Execute method stays in range.
    ''' </summary>
    Private Function AddOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
        'check for too many groups
        If OptGroups.Count < 1 Then
            Return False
        End If

        If OptSetGroups.Count >= OptGroups.Count Then
            Return False
        End If
        Return True
    End Function

    Private Sub AddOptSetGroupCommand_Execute(ByVal obj As Object)
        Dim newGroup As New LotSpec.Common.Models.OptGroup
        Try
            ' Same naming rule as Window_Loaded: the new level takes the name at index
            ' OptSetGroups.Count, and a missing entry leaves the default name.
            newGroup.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception

        End Try
        OptSetGroups.Add(newGroup)
    End Sub

    Public ReadOnly Property RemoveOptSetGroupCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
        If OptSetGroups.Count <= 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes the most recent grouping level, then rebuilds the grouped tree so it stops using
    ''' that level.
    ''' </summary>
    Private Sub RemoveOptSetGroupCommand_Execute(ByVal obj As Object)
        If OptSetGroups.Count > 0 Then
            Dim idx As Integer = OptSetGroups.Count - 1
            OptSetGroups.RemoveAt(idx)
            ReloadOptSets()
        End If
    End Sub

    Public ReadOnly Property OptSetGroupClickCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf OptSetGroupClickCommand_Execute, AddressOf OptSetGroupClickCommand_CanExecute)
        End Get
    End Property

    Private Function OptSetGroupClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads the group's IsSelected as it stands when the command runs and cascades that state to
    ''' its sets through SelAllSets. The RelayCommand passes an Object, which is converted to
    ''' OptSetGroup here.
    ''' </summary>
    Private Sub OptSetGroupClickCommand_Execute(ByVal osg As LotSpec.Common.Models.OptSetGroup)
        If osg.IsSelected Then
            'The Parameter is checked.
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
    End Sub

    Public ReadOnly Property CheckAllCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The TypeOf test ignores any other parameter, including Nothing. The Uncheck, Expand and
    ''' Collapse commands below use the same guard.
    ''' </summary>
    Private Sub CheckAllCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is LotSpec.Common.Models.OptSetGroup Then
            Dim osg As LotSpec.Common.Models.OptSetGroup = obj
            osg.SelAllSets(True)
        End If
    End Sub

    Public ReadOnly Property UncheckAllCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckAllCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is LotSpec.Common.Models.OptSetGroup Then
            Dim osg As LotSpec.Common.Models.OptSetGroup = obj
            osg.SelAllSets(False)
        End If
    End Sub

    Public ReadOnly Property ExpandAllCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub ExpandAllCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is LotSpec.Common.Models.OptSetGroup Then
            Dim osg As LotSpec.Common.Models.OptSetGroup = obj
            osg.ExpandAllSets(True)
        End If
    End Sub

    Public ReadOnly Property CollapseAllCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CollapseAllCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is LotSpec.Common.Models.OptSetGroup Then
            Dim osg As LotSpec.Common.Models.OptSetGroup = obj
            osg.ExpandAllSets(False)
        End If
    End Sub

#End Region

#Region "Project File Commands"
    Public ReadOnly Property CheckAllProjectFilesCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CheckAllProjectFilesCommand_Execute, AddressOf CheckAllProjectFilesCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllProjectFilesCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only enabled files are checked, so cloud models disabled by solve-on-server stay unchecked.
    ''' Uncheck-all below clears every file regardless of IsEnabled.
    ''' </summary>
    Private Sub CheckAllProjectFilesCommand_Execute(ByVal obj As Object)
        For Each pf As LotSpec.Revit.Models.ProjectFile In ProjectFiles
            If pf.IsEnabled Then
                pf.IsChecked = True
            End If
        Next
    End Sub

    Public ReadOnly Property UncheckAllProjectFilesCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UncheckAllProjectFilesCommand_Execute, AddressOf UncheckAllProjectFilesCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllProjectFilesCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckAllProjectFilesCommand_Execute(ByVal obj As Object)
        For Each pf As LotSpec.Revit.Models.ProjectFile In ProjectFiles
            pf.IsChecked = False
        Next
    End Sub

#End Region

#Region "Used References Commands"
    Public ReadOnly Property CheckAllUsedCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CheckAllUsedCommand_Execute, AddressOf CheckAllUsedCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllUsedCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Marks each sort group and cascades to its children with SelAllSets. These commands act on
    ''' the filtered copies, and the views selected here are carried into the next rebuild by code.
    ''' </summary>
    Private Sub CheckAllUsedCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            ssg.IsSelected = True
            ssg.SelAllSets(True)
        Next
    End Sub

    Public ReadOnly Property UncheckAllUsedCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UncheckAllUsedCommand_Execute, AddressOf UncheckAllUsedCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllUsedCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckAllUsedCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            ssg.IsSelected = False
            ssg.SelAllSets(False)
        Next
    End Sub

    Public ReadOnly Property ExpandAllUsedCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf ExpandAllUsedCommand_Execute, AddressOf ExpandAllUsedCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllUsedCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Expands all three levels of the filtered tree. ExpandAllSheetsCommand further down touches
    ''' only the sheet level.
    ''' </summary>
    Private Sub ExpandAllUsedCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            ssg.IsExpanded = True
            For Each sssg As LotSpec.Revit.Models.SheetSubsortGroup In ssg.SheetSubsorts
                sssg.IsExpanded = True
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    vsm.IsExpanded = True
                Next
            Next
        Next
    End Sub

    Public ReadOnly Property CollapseAllUsedCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CollapseAllUsedCommand_Execute, AddressOf CollapseAllUsedCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllUsedCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CollapseAllUsedCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            ssg.IsExpanded = False
            For Each sssg As LotSpec.Revit.Models.SheetSubsortGroup In ssg.SheetSubsorts
                sssg.IsExpanded = False
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    vsm.IsExpanded = False
                Next
            Next
        Next
    End Sub
#End Region
#Region "Used Reference Sheets Check Command"
    Public ReadOnly Property UsedRefSheetClickCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UsedRefSheetClickCommand_Execute, AddressOf UsedRefSheetClickCommand_CanExecute)
        End Get
    End Property

    Private Function UsedRefSheetClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as the group click: it cascades the sheet's current IsSelected to its views
    ''' through SelAllSets.
    ''' </summary>
    Private Sub UsedRefSheetClickCommand_Execute(ByVal vsm As LotSpec.Revit.Models.ViewSheetModel)
        If vsm.IsSelected Then
            'The Parameter is checked.
            vsm.SelAllSets(True)
        Else
            vsm.SelAllSets(False)
        End If
    End Sub
#End Region

#Region "Used Reference Subsort Commands"
    Public ReadOnly Property UsedRefSubsortClickCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UsedRefSubsortClickCommand_Execute, AddressOf UsedRefSubsortClickCommand_CanExecute)
        End Get
    End Property

    Private Function UsedRefSubsortClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub UsedRefSubsortClickCommand_Execute(ByVal sssg As LotSpec.Revit.Models.SheetSubsortGroup)
        If sssg.IsSelected Then
            'The Parameter is checked.
            sssg.SelAllSets(True)
        Else
            sssg.SelAllSets(False)
        End If
    End Sub
#End Region

#Region "Used Refernce Sort Commands"
    Public ReadOnly Property UsedRefSortClickCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UsedRefSortClickCommand_Execute, AddressOf UsedRefSortClickCommand_CanExecute)
        End Get
    End Property

    Private Function UsedRefSortClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub UsedRefSortClickCommand_Execute(ByVal ssg As LotSpec.Revit.Models.SheetSortGroup)
        If ssg.IsSelected Then
            'The Parameter is checked.
            ssg.SelAllSets(True)
        Else
            ssg.SelAllSets(False)
        End If
    End Sub
#End Region

#Region "ExpandAll/CollapseAll of Sheets"
    Public ReadOnly Property ExpandAllSheetsCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf ExpandAllSheetsCommand_Execute, AddressOf ExpandAllSheetsCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllSheetsCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Changes only sheet-level IsExpanded and leaves sort groups and subsorts as they are.
    ''' </summary>
    Private Sub ExpandAllSheetsCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            For Each sssg As LotSpec.Revit.Models.SheetSubsortGroup In ssg.SheetSubsorts
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    vsm.IsExpanded = True
                Next
            Next
        Next
    End Sub
    Public ReadOnly Property CollapseAllSheetsCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CollapseAllSheetsCommand_Execute, AddressOf CollapseAllSheetsCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllSheetsCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CollapseAllSheetsCommand_Execute(ByVal obj As Object)
        For Each ssg As LotSpec.Revit.Models.SheetSortGroup In SheetGroupsFiltered
            For Each sssg As LotSpec.Revit.Models.SheetSubsortGroup In ssg.SheetSubsorts
                For Each vsm As LotSpec.Revit.Models.ViewSheetModel In sssg.Sheets
                    vsm.IsExpanded = False
                Next
            Next
        Next
    End Sub
#End Region

#Region "Server Based Configuration Settings Commands"
    Public ReadOnly Property SolveOnServerCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf SolveOnServerCommand_Execute, AddressOf SolveOnServerCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The DirectoryInfo constructor throws for a Nothing or malformed path, and that lands in the
    ''' Catch. Both that case and a folder that does not exist return False and also force
    ''' SolveOnServer to False. WPF re-queries CanExecute repeatedly, so the flag is cleared as soon
    ''' as the folder becomes unavailable.
    ''' </summary>
    Private Function SolveOnServerCommand_CanExecute(ByVal obj As Object) As Boolean
        'We need to confirm there's a valid path to a log folder before allowing the users to select any server features (Solve on Server, etc.)
        'First Confirm there's a log folder path. If not disable the check.
        Try
            Dim di As New IO.DirectoryInfo(DispatchQueue)
            If di.Exists Then
                Return True
            End If
        Catch ex As Exception

        End Try
        SolveOnServer = False
        Return False
    End Function

    ''' <summary>
    ''' Touches only files with IsCloudModel set. Turning solve-on-server on unchecks and disables
    ''' them. Turning it off re-enables them but does not re-check them.
    ''' </summary>
    Private Sub SolveOnServerCommand_Execute(ByVal obj As Object)
        For Each pf As LotSpec.Revit.Models.ProjectFile In ProjectFiles
            If pf.IsCloudModel Then
                If SolveOnServer Then
                    pf.IsChecked = False
                    pf.IsEnabled = False
                Else
                    pf.IsEnabled = True
                End If
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' The order here matters. Every collection is created before DataContext is set, so bindings
    ''' never see Nothing, and IsUserCheck is cleared around the first ShowAll assignments.
    ''' </summary>
    Public Sub New(_doc As Autodesk.Revit.DB.Document)
        ' This call is required by the designer.
        InitializeComponent()
        doc = _doc
        ' Add any initialization after the InitializeComponent() call.
        OptGroups = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
        OptSetGroups = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Common.Models.OptGroup)
        OptSetsGrouped = New LotSpec.Common.Models.OptSetGroup
        ProjectFiles = New System.Collections.ObjectModel.ObservableCollection(Of Models.ProjectFile)
        SheetGroups = New System.Collections.ObjectModel.ObservableCollection(Of Models.SheetSortGroup)
        SheetGroupsFiltered = New System.Collections.ObjectModel.ObservableCollection(Of Models.SheetSortGroup)
        SourceViewsFilter = New System.Collections.ObjectModel.ObservableCollection(Of Models.ViewModel)
        UsedOptSetsFilter = New System.Collections.ObjectModel.ObservableCollection(Of Common.Models.OptSet)
        ' Reads the document's settings XML and enables the solve-routines control only if at
        ' least one routine is enabled. The loop stops at the first enabled one.
        IsXrayInstalled = SettingTools.IsXrayInstalled()
        'Get the solve Routines
        Dim lspecxml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim enableSR As Boolean = False
        For Each sr As Models.RevitSolveRoutine In SettingTools.GetSolveRoutines(lspecxml)
            If sr.IsEnabled Then
                enableSR = True
                Exit For
            End If
        Next
        cbSolveRoutines.IsEnabled = enableSR
        ErrorMessage = ""
        ' Setting ShowAllSourceViews and ShowAllOptSets from their default False to True is a
        ' change, so their callbacks would fire. With the flag cleared, they skip looping over the
        ' empty filter lists and skip rebuilding an empty tree.
        IsUserCheck = False
        ShowAllSourceViews = True
        ShowAllOptSets = True
        IsUserCheck = True
        ' Binds the XAML to this window's own dependency and command properties. It is set last so
        ' the bindings find every collection and flag already initialised.
        DataContext = Me
    End Sub
End Class
End Namespace
