' A WPF dialog for picking which solved option-set views to insert, keeping all of its state in
' dependency properties on itself and binding to itself. Two filter panels, option sets and source
' view groups with their views, feed UpdateFilteredViews after every change. That method rebuilds
' SolvedOptionSetsFiltered from SolvedOptionSets, and the result tree has its own check and expand
' handlers, both as click events and as RelayCommands. The filtered tree is empty until
' UpdateFilteredViews runs. OK stays disabled until some view in that tree is checked, and the
' dialog result tells the caller which button closed it.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.Revit.DB
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Public Class InsertSheetView : Inherits Window

    Public lspecFile As String

#Region " MVVM "

    ''' <summary>
    ''' Each property below keeps its value in the WPF property system, so XAML bindings see every
    ''' assignment made here. None registers metadata, so each starts at its type default until the
    ''' constructor sets it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType (System.String), GetType(InsertSheetView))
    Public Shared ReadOnly ViewportTypesProperty As DependencyProperty = DependencyProperty.Register("ViewportTypes", GetType (ObservableCollection (Of Autodesk.Revit.DB.ElementType)), GetType (InsertSheetView))
    Public Shared ReadOnly SelViewportTypeProperty As DependencyProperty = DependencyProperty.Register("SelViewportType", GetType (Autodesk.Revit.DB.ElementType), GetType (InsertSheetView))
    Public Shared ReadOnly OptionSetsProperty As DependencyProperty = DependencyProperty.Register("OptionSets", GetType (ObservableCollection (Of LotSpec.Common.Models.OptSet)), GetType (InsertSheetView))
    Public Shared ReadOnly SolvedOptionSetsProperty As DependencyProperty = DependencyProperty.Register("SolvedOptionSets", GetType (ObservableCollection (Of LotSpec.Revit.Models.SolvedOptionSet)), GetType (InsertSheetView))
    Public Shared ReadOnly SolvedOptionSetsFilteredProperty As DependencyProperty = DependencyProperty.Register("SolvedOptionSetsFiltered", GetType (ObservableCollection (Of LotSpec.Revit.Models.SolvedOptionSet)), GetType (InsertSheetView))
    Public Shared ReadOnly SourceViewGroupsProperty As DependencyProperty = DependencyProperty.Register("SourceViewGroups", GetType (ObservableCollection (Of LotSpec.Revit.Models.ViewGroup)), GetType (InsertSheetView))
    Public Shared ReadOnly ShowAllOptSetsProperty As DependencyProperty = DependencyProperty.Register("ShowAllOptSets", GetType (System.Boolean), GetType(InsertSheetView))
    Public Shared ReadOnly ShowAllSourceViewsProperty As DependencyProperty = DependencyProperty.Register("ShowAllSourceViews", GetType (System.Boolean), GetType(InsertSheetView))
    Public Shared ReadOnly ShowPlacedViewsProperty As DependencyProperty = DependencyProperty.Register("ShowPlacedViews", GetType (System.Boolean), GetType (InsertSheetView))

    ''' <summary>
    ''' Written as a side effect of OkCommand_CanExecute, so the message appears and clears whenever
    ''' WPF re-queries the OK command.
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property ViewportTypes As ObservableCollection(Of Autodesk.Revit.DB.ElementType)
        Get
            Return GetValue(ViewportTypesProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Autodesk.Revit.DB.ElementType))
            SetValue(ViewportTypesProperty, value)
        End Set
    End Property

    Public Property SelViewportType As Autodesk.Revit.DB.ElementType
        Get
            Return GetValue(SelViewportTypeProperty)
        End Get
        Set(ByVal value As Autodesk.Revit.DB.ElementType)
            SetValue(SelViewportTypeProperty, value)
        End Set
    End Property

    Public Property OptionSets As ObservableCollection(Of LotSpec.Common.Models.OptSet)
        Get
            Return GetValue(OptionSetsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of LotSpec.Common.Models.OptSet))
            SetValue(OptionSetsProperty, value)
        End Set
    End Property

    Public Property SolvedOptionSets As ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet)
        Get
            Return GetValue(SolvedOptionSetsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet))
            SetValue(SolvedOptionSetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Never edited in place: UpdateFilteredViews replaces it with newly built copies. Check marks
    ''' set in this tree therefore do not flow back to SolvedOptionSets, and they are reset whenever
    ''' the filter is rebuilt.
    ''' </summary>
    Public Property SolvedOptionSetsFiltered As ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet)
        Get
            Return GetValue(SolvedOptionSetsFilteredProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet))
            SetValue(SolvedOptionSetsFilteredProperty, value)
        End Set
    End Property

    Public Property SourceViewGroups As ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)
        Get
            Return GetValue(SourceViewGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of LotSpec.Revit.Models.ViewGroup))
            SetValue(SourceViewGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Header flag for the option-set panel. It is true only while every option set is selected,
    ''' and the option-set handlers below keep it in step.
    ''' </summary>
    Public Property ShowAllOptSets As Boolean
        Get
            Return GetValue(ShowAllOptSetsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowAllOptSetsProperty, value)
        End Set
    End Property

    Public Property ShowAllSourceViews As Boolean
        Get
            Return GetValue(ShowAllSourceViewsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowAllSourceViewsProperty, value)
        End Set
    End Property

    Public Property ShowPlacedViews As Boolean
        Get
            Return GetValue(ShowPlacedViewsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowPlacedViewsProperty, value)
        End Set
    End Property

#End Region

#Region " EVENTS "

    ''' <summary>
    ''' Clearing DataContext detaches the window's self-bindings once it has closed.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        Me.DataContext = Nothing
    End Sub

    ''' <summary>
    ''' Reads ShowAllOptSets as the header checkbox now holds it and copies that value to every
    ''' option set before refiltering.
    ''' </summary>
    Private Sub ShowAllOptSets_Click(sender As Object, e As RoutedEventArgs)
        For Each ost As LotSpec.Common.Models.OptSet In Me.OptionSets
            ost.IsSelected = ShowAllOptSets
        Next
        UpdateFilteredViews()

    End Sub

    ''' <summary>
    ''' Recomputes the header flag after a single option set is toggled. It stays true only if no
    ''' set is unselected, so an empty OptionSets list also gives true.
    ''' </summary>
    Private Sub OptionSet_Click(sender As Object, e As RoutedEventArgs)
        ShowAllOptSets = True
        For Each ost As LotSpec.Common.Models.OptSet In Me.OptionSets
            If (Not ost.IsSelected) Then
                ShowAllOptSets = False
                Exit For
            End If
        Next
        UpdateFilteredViews()
    End Sub

    Private Sub CheckAllOptSets_Click(sender As Object, e As RoutedEventArgs)
        ShowAllOptSets = True
        For Each ost As LotSpec.Common.Models.OptSet In Me.OptionSets
            ost.IsSelected = True
        Next
        UpdateFilteredViews()
    End Sub

    Private Sub UncheckAllOptSets_Click(sender As Object, e As RoutedEventArgs)
        ShowAllOptSets = False
        For Each ost As LotSpec.Common.Models.OptSet In Me.OptionSets
            ost.IsSelected = False
        Next
        UpdateFilteredViews()
    End Sub

    ''' <summary>
    ''' Cascades the header value down two levels, to every group and to every view in it, then
    ''' refilters.
    ''' </summary>
    Private Sub ShowAllSourceViews_Click(sender As Object, e As RoutedEventArgs)
        For Each vg As ViewGroup In Me.SourceViewGroups
            vg.IsChecked = Me.ShowAllSourceViews
            For Each v As ViewModel In vg.Views
                v.IsChecked = Me.ShowAllSourceViews
            Next
        Next
        UpdateFilteredViews()
    End Sub

    Private Sub CheckAllSourceViews_Click(sender As Object, e As RoutedEventArgs)
        For Each vg As ViewGroup In Me.SourceViewGroups
            vg.IsChecked = True
            For Each v As ViewModel In vg.Views
                v.IsChecked = True
            Next
        Next
        Me.ShowAllSourceViews = True
        UpdateFilteredViews()
    End Sub

    Private Sub UncheckAllSourceViews_Click(sender As Object, e As RoutedEventArgs)
        For Each vg As ViewGroup In Me.SourceViewGroups
            vg.IsChecked = False
            For Each v As ViewModel In vg.Views
                v.IsChecked = False
            Next
        Next
        Me.ShowAllSourceViews = False
        UpdateFilteredViews()
    End Sub

    ''' <summary>
    ''' The clicked checkbox's DataContext is the ViewGroup. Its new state is pushed to its views,
    ''' then the header flag is recomputed over all groups and views.
    ''' </summary>
    Private Sub SourceViewGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim chkTmp As CheckBox = CType(sender, CheckBox)
        Dim vgTmp As ViewGroup = CType(chkTmp.DataContext, ViewGroup)
        For Each vm As ViewModel In vgTmp.Views
            vm.isChecked = vgTmp.isChecked
        Next

        ' An Exit For in the inner loop leaves only that loop. checkAll is already false by then
        ' and never becomes true again, so the result is still right.
        Dim checkAll As Boolean = True
        For Each vg As ViewGroup In SourceViewGroups
            If (Not vg.IsChecked) Then
                checkAll = False
                Exit For
            End If
            For Each vmTmp As ViewModel In vg.Views
                If (Not vmTmp.IsChecked) Then
                    checkAll = False
                    Exit For
                End If
            Next
        Next
        Me.ShowAllSourceViews = checkAll
        UpdateFilteredViews()
    End Sub

    ''' <summary>
    ''' A single view changed, so every group's state is recomputed from its views, not just the
    ''' clicked one. A group with no views counts as checked.
    ''' </summary>
    Private Sub SourceView_Click(sender As Object, e As RoutedEventArgs)
        For Each vg As ViewGroup In SourceViewGroups
            Dim vgCheckAll As Boolean = True
            For Each v As ViewModel In vg.Views
                If (Not v.isChecked) Then
                    vgCheckAll = False
                    Exit For
                End If
            Next
            vg.isChecked = vgCheckAll
        Next

        Dim checkAll As Boolean = True
        For Each vg As ViewGroup In SourceViewGroups
            If (Not vg.IsChecked) Then
                checkAll = False
                Exit For
            End If
            For Each vmTmp As ViewModel In vg.Views
                If (Not vmTmp.IsChecked) Then
                    checkAll = False
                    Exit For
                End If
            Next
        Next
        Me.ShowAllSourceViews = checkAll
        UpdateFilteredViews()
    End Sub

    ''' <summary>
    ''' Acts on the result tree, not the filters, so no refilter follows. Views with IsEnabled false
    ''' keep their current check state, while the groups always follow the option set.
    ''' </summary>
    Private Sub SolvedOptionSet_Click(sender As Object, e As RoutedEventArgs)
        Dim chkTmp As CheckBox = CType(sender, CheckBox)
        Dim solvedOptSet As SolvedOptionSet = CType(chkTmp.DataContext, SolvedOptionSet)
        For Each solvedViewGroup As ViewGroup In solvedOptSet.ViewGroups
            solvedViewGroup.isChecked = solvedOptSet.isChecked
            For Each solvedView As ViewModel In solvedViewGroup.Views
                If (solvedView.IsEnabled) Then
                    solvedView.isChecked = solvedOptSet.isChecked
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same cascade one level lower. Disabled views are skipped.
    ''' </summary>
    Private Sub SolvedViewGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim chkTmp As CheckBox = CType(sender, CheckBox)
        Dim vgTmp As ViewGroup = CType(chkTmp.DataContext, ViewGroup)
        For Each vmTmp As ViewModel In vgTmp.Views
            If (vmTmp.IsEnabled) Then
                vmTmp.isChecked = vgTmp.isChecked
            End If
        Next
    End Sub

    ''' <summary>
    ''' Check and uncheck are not symmetric: this skips disabled views, but UncheckAll_Click clears
    ''' every view, disabled ones included.
    ''' </summary>
    Private Sub CheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsChecked = True
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsChecked = True
                For Each solvedV As ViewModel In solvedVG.Views
                    If (solvedV.IsEnabled) Then
                        solvedV.IsChecked = True
                    End If
                Next
            Next
        Next
    End Sub

    Private Sub UncheckAll_Click(sender As Object, e As RoutedEventArgs)
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsChecked = False
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsChecked = False
                For Each solvedV As ViewModel In solvedVG.Views
                    solvedV.IsChecked = False
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Expansion is delegated to SolvedOptionSet.ExpandAll. ExpandAllCommand instead sets
    ''' IsExpanded on the sets and groups directly.
    ''' </summary>
    Private Sub ExpandAll_Click(sender As Object, e As RoutedEventArgs)
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.ExpandAll(True)
        Next
    End Sub

    Private Sub CollapseAll_Click(sender As Object, e As RoutedEventArgs)
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.ExpandAll(False)
        Next
    End Sub

    ''' <summary>
    ''' Placed-view visibility is decided only while the filtered tree is rebuilt, so toggling it
    ''' needs a full rebuild.
    ''' </summary>
    Private Sub ShowPlacedViews_Click(sender As Object, e As RoutedEventArgs)
        UpdateFilteredViews()
    End Sub

    ''' <summary>
    ''' A solved set is kept only if a selected OptSet has the same code, ignoring case. Each of its
    ''' groups is kept only if a source group has the same name, and each view only if that source
    ''' group holds a checked view whose ViewTitle equals the view's SourceViewName. Example: set
    ''' "A1" with group "Plans" holds views from sources "L1" and "L2", and only "L1" is checked.
    ''' The copy then holds "Plans" with one view. With neither checked, the group is empty and "A1"
    ''' is dropped.
    ''' </summary>
    Sub UpdateFilteredViews()
        Dim solvedOptSetsFiltered As New List(Of SolvedOptionSet)
        For Each solvedOptSet As SolvedOptionSet In SolvedOptionSets
            ' Compares with ToLower on both sides, so codes that differ only in case match. A
            ' Nothing Code on either side would throw here.
            Dim solvedOptSets As IEnumerable(Of LotSpec.Common.Models.OptSet) = Me.OptionSets.Where(Function(ostTmp) ostTmp.Code.ToLower = solvedOptSet.OptionSet.Code.ToLower AndAlso ostTmp.IsSelected)
            If (solvedOptSets.Count < 1) Then Continue For
            Dim osNew As New LotSpec.Revit.Models.SolvedOptionSet()
            ' The copy carries only the code and name of the option set, not the original OptSet
            ' object.
            osNew.OptionSet = New LotSpec.Common.Models.OptSet(solvedOptSet.OptionSet.Code, solvedOptSet.OptionSet.Name)
            For Each solvedVG As ViewGroup In solvedOptSet.ViewGroups
                Dim vgSource As IEnumerable(Of ViewGroup) = Me.SourceViewGroups.Where(Function(svgTmp) svgTmp.Name.ToLower = solvedVG.Name.ToLower)
                If (vgSource.Count < 1) Then Continue For
                ' When several source groups share a name, only the first one's views decide which
                ' views pass.
                Dim vg As ViewGroup = vgSource.ElementAtOrDefault(0)
                Dim vgNew As New ViewGroup(solvedVG.Name)
                For Each solvedView As ViewModel In solvedVG.Views
                    Dim vSource As IEnumerable(Of ViewModel) = vg.Views.Where(Function(svmTmp) svmTmp.ViewTitle.ToLower = solvedView.SourceViewName.ToLower AndAlso (svmTmp.isChecked Or False))
                    If (vSource.Count > 0) Then
                        ' This runs after the source match, so a disabled view (IsEnabled false)
                        ' is dropped only when ShowPlacedViews is off. With it on, the view is
                        ' copied and keeps IsEnabled false, so the cascades above leave it alone.
                        If (Not ShowPlacedViews AndAlso Not solvedView.IsEnabled) Then Continue For
                        ' Only the View, SourceViewName, IsEnabled and ToolTip are copied. The new
                        ' view's check state is not taken from the original.
                        Dim vNew As New ViewModel(solvedView.View)
                        vNew.SourceViewName = solvedView.SourceViewName
                        vNew.IsEnabled = solvedView.IsEnabled
                        vNew.ToolTip = solvedView.ToolTip
                        vgNew.Views.Add(vNew)
                    End If
                Next
                If (vgNew.Views.Count > 0) Then osNew.ViewGroups.Add(vgNew) 'Needed to exclude view groups that aren't selected
            Next
            If (osNew.ViewGroups.Count > 0) Then solvedOptSetsFiltered.Add(osNew) 'Needed to exclude opt sets that aren't selected
        Next
        ' Assigning a new collection rather than editing the old one makes the bound tree reload
        ' in full.
        Me.SolvedOptionSetsFiltered = New ObservableCollection(Of SolvedOptionSet)(solvedOptSetsFiltered)
    End Sub

#End Region

#Region " COMMANDS "

    ''' <summary>
    ''' Each read builds a new RelayCommand wrapping the paired Execute and CanExecute methods
    ''' below. The other command properties follow the same pattern.
    ''' </summary>
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Returns at the first checked view found anywhere in the filtered tree. If the tree is empty
    ''' or nothing is checked, it sets the prompt and disables OK.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                For Each solvedV As ViewModel In solvedVG.Views
                    If (solvedV.IsChecked) Then
                        ErrorMessage = ""
                        Return True
                    End If
                Next
            Next
        Next
        ErrorMessage = "Please select view(s) to insert."
        Return False
    End Function

    ''' <summary>
    ''' Setting DialogResult ends a window opened with ShowDialog and hands True back to the caller.
    ''' On a window not shown modally, WPF throws InvalidOperationException instead.
    ''' </summary>
    Private Sub OkCommand_Execute()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Cancel is always available and hands False back to the caller.
    ''' </summary>
    Private Sub CancelCommand_Execute()
        Me.DialogResult = False
        Me.Close()
    End Sub

    Public ReadOnly Property ViewGroupClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ViewGroupClickCommand_Execute, AddressOf ViewGroupClickCommand_CanExecute)
        End Get
    End Property

    Private Function ViewGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The command parameter must be a ViewGroup. Its IsChecked is read through .Value, so it must
    ''' not be Nothing when the command fires.
    ''' </summary>
    Private Sub ViewGroupClickCommand_Execute(vg As ViewGroup)
        vg.CheckAllViews(vg.IsChecked.Value, True)
    End Sub

    Public ReadOnly Property ExpandAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property

    Private Function ExpandAllCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Sets IsExpanded on option sets and their groups only. Views are not touched.
    ''' </summary>
    Private Sub ExpandAllCommand_Execute()
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsExpanded = True
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsExpanded = True
            Next
        Next
    End Sub

    Public ReadOnly Property CollapseAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property

    Private Function CollapseAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CollapseAllCommand_Execute()
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsExpanded = False
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsExpanded = False
            Next
        Next
    End Sub

    Public ReadOnly Property CheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Unlike CheckAll_Click, which skips disabled views itself, this leaves the handling of views
    ''' to ViewGroup.CheckAllViews.
    ''' </summary>
    Private Sub CheckAllCommand_Execute()
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsChecked = True
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsChecked = True
                solvedVG.CheckAllViews(True, False)
            Next
        Next
    End Sub

    Public ReadOnly Property UncheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Mirror of CheckAllCommand_Execute, passing False to CheckAllViews for every group.
    ''' </summary>
    Private Sub UncheckAllCommand_Execute()
        For Each solvedOS As SolvedOptionSet In SolvedOptionSetsFiltered
            solvedOS.IsChecked = False
            For Each solvedVG As ViewGroup In solvedOS.ViewGroups
                solvedVG.IsChecked = False
                solvedVG.CheckAllViews(False, False)
            Next
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Every collection starts empty, so the loops and bindings above never meet Nothing before the
    ''' caller fills them. Both filter headers start true, and ShowPlacedViews stays False, so
    ''' placed views are hidden until it is turned on. DataContext = Me points the XAML bindings at
    ''' the properties of this window.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.ViewportTypes = New ObservableCollection(Of Autodesk.Revit.DB.ElementType)
        Me.SolvedOptionSets = New ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet)
        Me.SolvedOptionSetsFiltered = New ObservableCollection(Of LotSpec.Revit.Models.SolvedOptionSet)
        Me.OptionSets = New ObservableCollection(Of LotSpec.Common.Models.OptSet)
        Me.SourceViewGroups = New ObservableCollection(Of LotSpec.Revit.Models.ViewGroup)
        Me.ShowAllOptSets = True
        Me.ShowAllSourceViews = True
        Me.DataContext = Me
    End Sub

End Class
End Namespace
