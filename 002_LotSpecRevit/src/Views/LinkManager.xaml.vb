' Builds a Revit add-in window that lists the document's Revit and CAD links, re-paths or reloads
' the selected ones, and edits which Revit links are hidden in which views. Link visibility is
' held in two mirrored trees: by link (link, then view group, then view) and by view (view group,
' then view, then link). The tree on the active tab is copied into the other by name matching, and
' the parent checkboxes are then recomputed from their children. Saving writes the active tree
' back to the views in one transaction. Re-pathing and reloading act on the grid rows selected on
' the active link tab, then rebuild that tab's list.
#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Styles
Imports LotSpec.Revit.Models

#End Region

Namespace Views

    Public Class LinkManager
        ''' <summary>
        ''' Revit document that every collector, transaction, link lookup and report path in this
        ''' window uses; it is set once in the constructor.
        ''' </summary>
        Private doc As Document

#Region " Constructor "

        ''' <summary>
        ''' InitializeComponent must run first because RefreshAllVisibility ends in
        ''' EvalAllRevitLinksVisibility, which reads the tcLinkVisibility tab control. The window
        ''' then becomes its own DataContext, so the grids bind to the dependency properties below.
        ''' </summary>
        Public Sub New(_doc As Autodesk.Revit.DB.Document)
            InitializeComponent()

            Me.doc = _doc
            RefreshAllPaths()
            RefreshAllVisibility()
            Me.DataContext = (Me) '  Set the window as the datacontext.
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' These are dependency properties, so each Refresh method can replace a whole collection
        ''' and the bound grids pick up the new instance. No metadata is passed, so each value
        ''' starts as Nothing until the constructor fills it.
        ''' </summary>
        Public Shared ReadOnly RevitLinksProperty As DependencyProperty =
            DependencyProperty.Register("RevitLinks", GetType(ObservableCollection(Of RevitLinkModel)),
            GetType(LinkManager))
        Public Property RevitLinks As ObservableCollection(Of RevitLinkModel)
            Get
                Return GetValue(RevitLinksProperty)
            End Get
            Set(value As ObservableCollection(Of RevitLinkModel))
                SetValue(RevitLinksProperty, value)
            End Set
        End Property

        Public Shared ReadOnly CADLinksProperty As DependencyProperty =
            DependencyProperty.Register("CADLinks", GetType(ObservableCollection(Of CADLinkModel)),
            GetType(LinkManager))
        Public Property CADLinks As ObservableCollection(Of CADLinkModel)
            Get
                Return GetValue(CADLinksProperty)
            End Get
            Set(value As ObservableCollection(Of CADLinkModel))
                SetValue(CADLinksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This is the by-link tree. Each RevitLinkModel owns its own ViewGroup and ViewModel
        ''' copies, so a view's checkbox under one link is independent of the same view under
        ''' another link.
        ''' </summary>
        Public Shared ReadOnly RevitLinksVisibilityByLinkProperty As DependencyProperty =
            DependencyProperty.Register("RevitLinksVisibilityByLink", GetType(ObservableCollection(Of RevitLinkModel)),
            GetType(LinkManager))
        Public Property RevitLinksVisibilityByLink As ObservableCollection(Of RevitLinkModel)
            Get
                Return GetValue(RevitLinksVisibilityByLinkProperty)
            End Get
            Set(value As ObservableCollection(Of RevitLinkModel))
                SetValue(RevitLinksVisibilityByLinkProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This is the by-view tree. Each ViewModel holds its own RevitLinkModel copies, one for
        ''' each link that can be hidden in that view.
        ''' </summary>
        Public Shared ReadOnly RevitLinksVisibilityByViewProperty As DependencyProperty =
            DependencyProperty.Register("RevitLinksVisibilityByView", GetType(ObservableCollection(Of ViewGroup)),
            GetType(LinkManager))
        Public Property RevitLinksVisibilityByView As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(RevitLinksVisibilityByViewProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(RevitLinksVisibilityByViewProperty, value)
            End Set
        End Property

#End Region

#Region " Events "

#Region " Events - Visibility By Link "

        ''' <summary>
        ''' When a link row is toggled on the by-link tab, the link's state is pushed down to every
        ''' group and view beneath it before the two trees are synced.
        ''' </summary>
        Private Sub RevitLinkByLink_Click(sender As Object, e As RoutedEventArgs)
            Dim chkbox As CheckBox = CType(sender, CheckBox)
            Dim rlmTmp As RevitLinkModel = chkbox.DataContext
            For Each vg As ViewGroup In rlmTmp.ViewGroups
                vg.IsChecked = rlmTmp.IsChecked
                For Each vm As ViewModel In vg.Views
                    vm.IsChecked = rlmTmp.IsChecked
                Next
            Next
            ' The sync runs after the cascade, so the by-view tree receives the final per-view
            ' states rather than the state from before the click.
            EvalAllRevitLinksVisibility()
        End Sub

        ''' <summary>
        ''' When a view-group checkbox is toggled under a link, all its views take the group's new
        ''' state. The views of other links are left untouched.
        ''' </summary>
        Private Sub ViewGroupByLink_Click(sender As Object, e As RoutedEventArgs)
            Dim chkbox As CheckBox = CType(sender, CheckBox)
            Dim vg As ViewGroup = chkbox.DataContext '  Parent Checkbox
            For Each vm In vg.Views
                vm.IsChecked = vg.IsChecked
            Next
            EvalAllRevitLinksVisibility()
        End Sub

        ''' <summary>
        ''' A single view was toggled, so there is nothing to cascade; only the sync and the parent
        ''' recompute are needed.
        ''' </summary>
        Private Sub ViewByLink_Click(sender As Object, e As RoutedEventArgs)
            EvalAllRevitLinksVisibility()
        End Sub

#End Region

#Region " Events - Visibility By View "

        ''' <summary>
        ''' On the by-view tab, toggling a group sets every view in it and every link copy under
        ''' those views. After that, every link in the group is either visible or hidden.
        ''' </summary>
        Private Sub ViewGroupByView_Click(sender As Object, e As RoutedEventArgs)
            Dim chkbox As CheckBox = CType(sender, CheckBox)
            Dim vg As ViewGroup = chkbox.DataContext '  Parent Checkbox
            For Each vm In vg.Views
                vm.IsChecked = vg.IsChecked
                For Each rlm In vm.RevitLinks
                    ' RevitLinkModel.IsChecked is assigned from .Value here, while the group's
                    ' state is nullable. The group state is read after the click has already
                    ' changed it.
                    rlm.IsChecked = vg.IsChecked.Value
                Next
            Next
            EvalAllRevitLinksVisibility()
        End Sub

        ''' <summary>
        ''' Toggling a view applies its state to each link copy listed under that view.
        ''' </summary>
        Private Sub ViewByView_Click(sender As Object, e As RoutedEventArgs)
            Dim chkbox As CheckBox = CType(sender, CheckBox)
            Dim vm As ViewModel = chkbox.DataContext '  Parent Checkbox

            For Each rlm In vm.RevitLinks
                rlm.IsChecked = vm.IsChecked.Value
            Next

            EvalAllRevitLinksVisibility()
        End Sub

        ''' <summary>
        ''' A single link under a view was toggled; the sync and recompute derive the view and group
        ''' states from it.
        ''' </summary>
        Private Sub RevitLinkByView_Click(sender As Object, e As RoutedEventArgs)
            EvalAllRevitLinksVisibility()
        End Sub

#End Region

#Region " Functions "

#Region " Functions - Update Visibility "

        ''' <summary>
        ''' Copies the by-link tree into the by-view tree. Entries are matched by lower-cased group
        ''' name, view name and link type name. Example: link "Site" unchecked for view "L1" in
        ''' group "Plans" sets the "Site" copy under "L1" in "Plans" to False. Entries with no match
        ''' are left as they are.
        ''' </summary>
        Private Sub UpdateVisibilityByView()
            '  Visibility by Link collection is the Template/Parent collection to update.
            For Each rlmLink In RevitLinksVisibilityByLink
                For Each vgLink In rlmLink.ViewGroups
                    For Each vmLink In vgLink.Views
                        For Each vgView In RevitLinksVisibilityByView
                            If vgView.Name.ToLower = vgLink.Name.ToLower Then
                                For Each vmView In vgView.Views
                                    If vmView.View.Name.ToLower = vmLink.View.Name.ToLower Then
                                        For Each rlmByLink In vmView.RevitLinks
                                            If rlmByLink.RevitLinkType.Name.ToLower = rlmLink.RevitLinkType.Name.ToLower Then
                                                rlmByLink.IsChecked = vmLink.IsChecked.Value
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' This is the reverse copy, from the by-view tree into the by-link tree. It uses the same
        ''' lower-cased name matching, so views or groups whose names differ only by case are
        ''' treated as one.
        ''' </summary>
        Private Sub UpdateVisibilityByLink()
            '  Visibility by View collection is the Template/Parent collection to update.
            For Each vgView In RevitLinksVisibilityByView
                For Each vmView In vgView.Views
                    For Each rlmView In vmView.RevitLinks
                        For Each rlmLink In RevitLinksVisibilityByLink
                            If rlmLink.RevitLinkType.Name.ToLower = rlmView.RevitLinkType.Name.ToLower Then
                                For Each vgLink In rlmLink.ViewGroups
                                    If vgLink.Name.ToLower = vgView.Name.ToLower Then
                                        For Each vmLink In vgLink.Views
                                            If vmLink.View.Name.ToLower = vmView.View.Name.ToLower Then
                                                vmLink.IsChecked = rlmView.IsChecked
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' The source of the sync is chosen by the active tab. Index 0 edits the by-link tree, so
        ''' it is copied to by-view; index 1 copies the other way. The parent checkboxes of both
        ''' trees are then rebuilt bottom-up from their children.
        ''' </summary>
        Private Sub EvalAllRevitLinksVisibility()
            '  Sync Visibility by Link and Visibility by View collections.
            If tcLinkVisibility.SelectedIndex = 0 Then
                UpdateVisibilityByView()
            ElseIf tcLinkVisibility.SelectedIndex = 1 Then
                UpdateVisibilityByLink()
            End If

            '  Eval RevitLink status for VisibilityByLink dgNestedGrouping
            For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                ' A link is checked only when every one of its groups is fully checked. A link
                ' with no groups keeps True.
                Dim linkAllChecked As Boolean = True
                '  Eval ViewGroupModel status for VisibilityByLink dgNestedGrouping
                For Each vg In rlm.ViewGroups
                    Dim vgAllChecked As Boolean = True
                    '  Eval ViewModel status for VisibilityByLink dgNestedGrouping
                    For Each vm In vg.Views
                        ' A nullable IsChecked of Nothing makes Not yield Nothing, which does not
                        ' enter this branch, so an unset view counts as checked. Example: views
                        ' L1=True and L2=False leave the group False and its link False.
                        If Not vm.IsChecked Then
                            vgAllChecked = False
                            Exit For
                        End If
                    Next
                    '  Set NestedGrouping VisibilityByLink, ViewGroup IsChecked = ViewGroup IsChecked.
                    If vgAllChecked Then
                        vg.IsChecked = True
                    Else
                        linkAllChecked = False
                        vg.IsChecked = False
                    End If
                Next
                If linkAllChecked Then
                    rlm.IsChecked = True
                Else
                    rlm.IsChecked = False
                End If
            Next

            '  Eval ViewGroup status for VisibilityByView dgNestedGrouping
            For Each vg In Me.RevitLinksVisibilityByView
                ' This uses the same rule for the by-view tree: a view is checked only if all its
                ' link copies are, and a group is checked only if all its views are. A view with
                ' no hideable links counts as checked.
                Dim vgAllChecked As Boolean = True
                '  Eval ViewModel status for VisibilityByView dgNestedGrouping
                For Each vm In vg.Views
                    Dim vmAllChecked As Boolean = True
                    '  Eval RevitLink status for VisibilityByView dgNestedGrouping
                    For Each rlm In vm.RevitLinks
                        If Not rlm.IsChecked Then
                            vmAllChecked = False
                            Exit For
                        End If
                    Next
                    '  Set NestedGrouping VisibilityByView, View IsChecked = vm IsChecked.
                    If vmAllChecked Then
                        vm.IsChecked = True
                    Else
                        vgAllChecked = False
                        vm.IsChecked = False
                    End If
                Next
                '  Set NestedGrouping VisibilityByView, ViewGroup IsChecked = vg IsChecked.
                If vgAllChecked Then
                    vg.IsChecked = True
                Else
                    vg.IsChecked = False
                End If
            Next
        End Sub

#End Region

#Region " Functions - Visibility Check All Hyperlink "

        Private Sub CheckAllVisibility_Click(sender As Object, e As RoutedEventArgs)
            CheckAllVisibility(True)
        End Sub

        Private Sub UncheckAllVisibility_Click(sender As Object, e As RoutedEventArgs)
            CheckAllVisibility(False)
        End Sub

        ''' <summary>
        ''' Sets every level of both trees directly instead of syncing one tree into the other. This
        ''' keeps views that have no link copies in the by-view tree in step with the chosen state.
        ''' </summary>
        Private Sub CheckAllVisibility(chk As Boolean)
            '  Visibility by Link collection is used as the template/parent collection to update.
            For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                rlm.IsChecked = chk
                For Each vg As ViewGroup In rlm.ViewGroups
                    vg.IsChecked = chk
                    For Each vm As ViewModel In vg.Views
                        vm.IsChecked = chk
                    Next
                Next
            Next

            '  Visibility by View collection is updated to follow the Visibility by Link collection,
            '  otherwise it will hide views with no Revit Links in Eval for Visibility by View collection.
            For Each vg As ViewGroup In RevitLinksVisibilityByView
                vg.IsChecked = chk
                For Each vm As ViewModel In vg.Views
                    vm.IsChecked = chk
                    For Each rlm As RevitLinkModel In vm.RevitLinks
                        rlm.IsChecked = chk
                    Next
                Next
            Next
        End Sub

#End Region

        ''' <summary>
        ''' Sets each link's per-view state from option-set codes. A view with no code is hidden
        ''' when the link's option set has a code, and left unchanged when neither has one. When the
        ''' codes match, ignoring case, the view is shown only if it contains no ImportInstance
        ''' elements. Any other code is hidden.
        ''' </summary>
        Private Sub HideAndShowByOptionSet_Click(sender As Object, e As RoutedEventArgs)
            For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                For Each vg As ViewGroup In rlm.ViewGroups
                    For Each vm As ViewModel In vg.Views
                        '  If View is not coded, Elements should not be hidden by Option Set.
                        If String.IsNullOrEmpty(vm.OptSetCode) Then
                            '  If View is not code but Option Set is coded, hide all elements in View.
                            If Not String.IsNullOrEmpty(rlm.OptionSet.Code) Then
                                vm.IsChecked = False
                            End If
                        Else
                            If vm.OptSetCode.ToLower = rlm.OptionSet.Code.ToLower Then
                                ' A FilteredElementCollector scoped to a view id gathers only
                                ' elements visible in that view. Example: one imported CAD
                                ' instance in the view gives Count 1, so the link is unchecked for
                                ' it.
                                Dim [imports] = New FilteredElementCollector(doc, vm.View.Id)
                                [imports].OfClass(GetType(ImportInstance))
                                If [imports].Count < 1 Then
                                    vm.IsChecked = True
                                Else
                                    vm.IsChecked = False
                                End If
                            Else
                                vm.IsChecked = False
                            End If
                        End If
                    Next
                Next
            Next

            '  Update current View for all Link Visibility.
            UpdateVisibilityByView()
            ' The by-view copy runs first, so both trees match before this call. If the by-view
            ' tab is active, the Eval then copies by-view back to by-link without losing the
            ' option-set result.
            EvalAllRevitLinksVisibility()
        End Sub

#End Region

#Region " Events - Visibility Menu Buttons "

        ''' <summary>
        ''' Discards unsaved checkbox edits by rebuilding both trees from the current hidden state
        ''' of the views.
        ''' </summary>
        Private Sub ResetLinkVisibility_Click(sender As Object, e As RoutedEventArgs)
            RefreshAllVisibility()
        End Sub

        ''' <summary>
        ''' The confirmation appears after SaveLinkVisibility returns. If the save throws, no
        ''' confirmation is shown.
        ''' </summary>
        Private Sub SaveLinkVisibility_Click(sender As Object, e As RoutedEventArgs)
            SaveLinkVisibility()
            System.Windows.MessageBox.Show("Revit Link Visiblity changes saved.", "LotSpec",
                MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        Private Sub SaveAndCloseLinkVisibility_Click(sender As Object, e As RoutedEventArgs)
            SaveLinkVisibility()
            Me.Close()
        End Sub

        ''' <summary>
        ''' Writes only the tree of the active visibility tab, because both trees are assumed to be
        ''' synced already. All changes go into one transaction, and with any other tab index an
        ''' empty transaction is committed.
        ''' </summary>
        Private Sub SaveLinkVisibility()
            Using t As New Transaction(doc, "Save Revit Link Visiblity")
                t.Start()
                If tcLinkVisibility.SelectedIndex = 0 Then
                    For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                        For Each vg As ViewGroup In rlm.ViewGroups
                            For Each vm As ViewModel In vg.Views
                                ' Views where the link type cannot be hidden are skipped. Hide or
                                ' unhide is called only when the current state differs from the
                                ' checkbox, so unchanged views are not modified.
                                If rlm.RevitLinkType.CanBeHidden(vm.View) Then
                                    If vm.IsChecked Then
                                        If rlm.RevitLinkType.IsHidden(vm.View) Then
                                            Dim lst As New List(Of ElementId)
                                            lst.Add(rlm.RevitLinkType.Id)
                                            vm.View.UnhideElements(lst)
                                        End If
                                    Else
                                        If Not rlm.RevitLinkType.IsHidden(vm.View) Then
                                            Dim lst As New List(Of ElementId)
                                            lst.Add(rlm.RevitLinkType.Id)
                                            vm.View.HideElements(lst)
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next
                ElseIf tcLinkVisibility.SelectedIndex = 1 Then
                    ' This is the by-view branch. It applies the same per-view rule, reading each
                    ' link copy's state under its view.
                    For Each vg As ViewGroup In RevitLinksVisibilityByView
                        For Each vm As ViewModel In vg.Views
                            For Each rlm As RevitLinkModel In vm.RevitLinks
                                If rlm.RevitLinkType.CanBeHidden(vm.View) Then
                                    If rlm.IsChecked = True Then
                                        If rlm.RevitLinkType.IsHidden(vm.View) Then
                                            Dim lst As New List(Of ElementId)
                                            lst.Add(rlm.RevitLinkType.Id)
                                            vm.View.UnhideElements(lst)
                                        End If
                                    Else
                                        If Not rlm.RevitLinkType.IsHidden(vm.View) Then
                                            Dim lst As New List(Of ElementId)
                                            lst.Add(rlm.RevitLinkType.Id)
                                            vm.View.HideElements(lst)
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next
                End If
                ' The commit is reached only when no call above throws. Leaving the Using block
                ' without a commit disposes the open transaction.
                t.Commit()
            End Using
        End Sub

#End Region

#Region " Events - Visibility Expand All Menu Items "

        Private Sub ExpandAllVisibilityByLinks_Click(sender As Object, e As RoutedEventArgs)
            ExpandAllVisibilityByLinks(True)
        End Sub

        Private Sub CollapseAllVisibilityByLinks_Click(sender As Object, e As RoutedEventArgs)
            ExpandAllVisibilityByLinks(False)
        End Sub

        ''' <summary>
        ''' Expands or collapses the link rows and their group rows. View rows in this tree are
        ''' leaves and are left unchanged.
        ''' </summary>
        Private Sub ExpandAllVisibilityByLinks(exp As Boolean)
            For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                rlm.IsExpanded = exp
                For Each vg In rlm.ViewGroups
                    vg.IsExpanded = exp
                Next
            Next
        End Sub

        Private Sub ExpandAllVisibilityByViews_Click(sender As Object, e As RoutedEventArgs)
            ExpandAllVisibilityByViews(True)
        End Sub

        Private Sub CollapseAllVisibilityByViews_Click(sender As Object, e As RoutedEventArgs)
            ExpandAllVisibilityByViews(False)
        End Sub

        ''' <summary>
        ''' Expands or collapses the group rows and view rows; the link rows under each view are
        ''' leaves.
        ''' </summary>
        Private Sub ExpandAllVisibilityByViews(exp As Boolean)
            For Each vg As ViewGroup In RevitLinksVisibilityByView
                vg.IsExpanded = exp
                For Each vm As ViewModel In vg.Views
                    vm.IsExpanded = exp
                Next
            Next
        End Sub

#End Region

#Region " Functions - Refresh Data "

        ''' <summary>
        ''' Reloads the path grids on both tabs; it does not touch the visibility trees.
        ''' </summary>
        Private Sub RefreshAllPaths()
            RefreshCADLinks()
            RefreshRevitLinks()
        End Sub

        ''' <summary>
        ''' Replaces the Revit link collection so the grid shows paths and state after a reload or
        ''' re-path.
        ''' </summary>
        Private Sub RefreshRevitLinks()
            '  Revit Link Types has no filtering option (class or category) and return all elements.
            RevitLinks = New ObservableCollection(Of RevitLinkModel)(ProjectTools.GetRevitLinks(doc))
        End Sub

        ''' <summary>
        ''' Rebuilds both trees from the document and then recomputes the parent checkboxes. The
        ''' recompute relies on both trees existing, so the order matters.
        ''' </summary>
        Private Sub RefreshAllVisibility()
            RefreshLinksVisibilityByLink()
            RefreshLinksVisibilityByView()
            EvalAllRevitLinksVisibility()
        End Sub

        ''' <summary>
        ''' Builds the by-link tree. All non-type views are collected, the excluded view types and
        ''' templates are skipped, and the views are grouped by ViewGroup name. Each link then gets
        ''' its own copy of those groups, limited to the views where it can be hidden.
        ''' </summary>
        Private Sub RefreshLinksVisibilityByLink()
            Dim sch As Schema = MySchemas.MasterSetDataSchema
            Dim rlms As List(Of RevitLinkModel) = ProjectTools.GetRevitLinks(doc)
            ' Links are ordered by type name so the grid order stays stable between refreshes.
            RevitLinksVisibilityByLink = New ObservableCollection(Of RevitLinkModel)(rlms.OrderBy(Function(rlmTmp) rlmTmp.RevitLinkType.Name))

            Dim cl As New FilteredElementCollector(doc)
            ' WhereElementIsNotElementType leaves only view instances, so the TryCast below always
            ' yields a View.
            Dim views As New List(Of Element)(cl.OfClass(GetType(View)).WhereElementIsNotElementType)
            Dim vgs As New List(Of ViewGroup)
            For Each e As Element In views
                Dim vw = TryCast(e, View)
                '  Exclude View Types.
                If (vw.IsTemplate OrElse vw.ViewType = ViewType.ColumnSchedule OrElse
                   vw.ViewType = ViewType.CostReport OrElse vw.ViewType = ViewType.DraftingView OrElse
                   vw.ViewType = ViewType.DrawingSheet OrElse CInt(vw.ViewType) = 214 OrElse
                   vw.ViewType = ViewType.Legend OrElse vw.ViewType = ViewType.LoadsReport OrElse
                   vw.ViewType = ViewType.PanelSchedule OrElse vw.ViewType = ViewType.PresureLossReport OrElse
                   vw.ViewType = ViewType.Report) OrElse
                   vw.ViewType = ViewType.Schedule Then Continue For
                ' The group name comes from ViewGroup's constructor. Views that give an empty name
                ' are dropped from both trees.
                Dim vgModel As ViewGroup = New ViewGroup(vw)
                If String.IsNullOrEmpty(vgModel.Name) Then Continue For
                ' Groups are merged case-insensitively. The first group created for a name keeps
                ' receiving the views, so a second ViewGroup built for the same name is discarded.
                Dim newVGs = vgs.Where(Function(vgTmp) vgTmp.Name.ToLower = vgModel.Name.ToLower)
                If newVGs.Count < 1 Then
                    vgs.Add(vgModel)
                Else
                    vgModel = newVGs(0)
                End If

                Dim vmModel As New ViewModel(vw)
                ' The option-set code is read from the MasterSetDataSchema entity on the view, if
                ' one exists. Otherwise OptSetCode stays at the ViewModel default.
                Dim ent = e.GetEntity(sch)
                If ent.IsValid Then
                    vmModel.OptSetCode = ent.Get(Of String)("OptionSetCode")
                End If
                vgModel.Views.Add(vmModel)
            Next
            For Each vg In vgs
                ' Views inside each group are reordered by view name after all views have been
                ' added.
                vg.Views = New ObservableCollection(Of ViewModel)(vg.Views.OrderBy(Function(vmTmp) vmTmp.View.Name))
            Next

            For Each rlm As RevitLinkModel In RevitLinksVisibilityByLink
                Dim newVGs As New List(Of ViewGroup)
                For Each vg As ViewGroup In vgs
                    ' New ViewGroup and ViewModel objects are made for each link, so the links
                    ' never share checkbox state.
                    Dim vgModel As New ViewGroup(vg.Name)
                    vgModel.IsExpanded = False
                    For Each v As ViewModel In vg.Views
                        Dim vmModel As New ViewModel(v.View)
                        vmModel.OptSetCode = v.OptSetCode
                        ' A view is listed under a link only if the link type can be hidden there.
                        ' It starts checked when the link is currently visible in that view.
                        If rlm.RevitLinkType.CanBeHidden(vmModel.View) Then
                            If Not rlm.RevitLinkType.IsHidden(vmModel.View) Then vmModel.IsChecked = True
                            vgModel.Views.Add(vmModel)
                        End If
                    Next
                    ' Groups with no hideable views for this link are omitted, so a link can have
                    ' fewer groups than the document.
                    If vgModel.Views.Count > 0 Then
                        newVGs.Add(vgModel)
                    End If
                Next
                rlm.ViewGroups = New ObservableCollection(Of ViewGroup)(newVGs)
            Next
        End Sub

        ''' <summary>
        ''' Builds the by-view tree. It uses the same view filtering, grouping and option-set lookup
        ''' as the by-link build, but nests a fresh link copy under each view.
        ''' </summary>
        Private Sub RefreshLinksVisibilityByView()
            Dim sch As Schema = MySchemas.MasterSetDataSchema
            Dim rlms = ProjectTools.GetRevitLinks(doc)
            Dim rlmsSorted = rlms.OrderBy(Function(rlmTmp) rlmTmp.RevitLinkType.Name)
            Dim rlmsSortedList = rlmsSorted.ToList

            Dim cl As New FilteredElementCollector(doc)
            Dim views As New List(Of Element)(cl.OfClass(GetType(View)).WhereElementIsNotElementType)
            Dim vgs As New List(Of ViewGroup)
            For Each e As Element In views
                Dim vw = TryCast(e, View)
                '  Exclude View Types.
                If (vw.IsTemplate OrElse vw.ViewType = ViewType.ColumnSchedule OrElse
                   vw.ViewType = ViewType.CostReport OrElse vw.ViewType = ViewType.DraftingView OrElse
                   vw.ViewType = ViewType.DrawingSheet OrElse CInt(vw.ViewType) = 214 OrElse
                   vw.ViewType = ViewType.Legend OrElse vw.ViewType = ViewType.LoadsReport OrElse
                   vw.ViewType = ViewType.PanelSchedule OrElse vw.ViewType = ViewType.PresureLossReport OrElse
                   vw.ViewType = ViewType.Report) OrElse
                   vw.ViewType = ViewType.Schedule Then Continue For
                Dim vgModel As ViewGroup = New ViewGroup(vw)
                ' Only the group created first for a name is set collapsed; views merged into it
                ' reuse that instance.
                vgModel.IsExpanded = False
                If String.IsNullOrEmpty(vgModel.Name) Then Continue For
                Dim newVGs = vgs.Where(Function(vgTmp) vgTmp.Name.ToLower = vgModel.Name.ToLower)
                If newVGs.Count < 1 Then
                    vgs.Add(vgModel)
                Else
                    vgModel = newVGs(0)
                End If

                Dim vmModel As New ViewModel(vw)
                Dim ent = e.GetEntity(sch)
                If ent.IsValid Then
                    vmModel.OptSetCode = ent.Get(Of String)("OptionSetCode")
                End If
                ' The sorted link list is materialised once, so the ordering is not re-run for
                ' every view.
                For Each rlm As RevitLinkModel In rlmsSortedList
                    If rlm.RevitLinkType.CanBeHidden(vmModel.View) Then
                        ' Each view receives a new RevitLinkModel that shares the link type and
                        ' option set. Its IsChecked therefore belongs to this view alone.
                        Dim newRLM As New RevitLinkModel(rlm.RevitLinkType, rlm.OptionSet)
                        If Not newRLM.RevitLinkType.IsHidden(vmModel.View) Then newRLM.IsChecked = True
                        vmModel.RevitLinks.Add(newRLM)
                    End If
                Next
                ' Views are added even when no link can be hidden in them. The by-link build, by
                ' contrast, drops such views.
                vgModel.Views.Add(vmModel)
            Next
            For Each vg In vgs
                vg.Views = New ObservableCollection(Of ViewModel)(vg.Views.OrderBy(Function(vmTmp) vmTmp.View.Name))
            Next

            ' The property is assigned only after the tree is complete, so the bound grid receives
            ' the finished collection in one change.
            RevitLinksVisibilityByView = New ObservableCollection(Of ViewGroup)(vgs)
        End Sub


        ''' <summary>
        ''' Replaces the CAD link collection shown on the second link tab.
        ''' </summary>
        Private Sub RefreshCADLinks()
            CADLinks = New ObservableCollection(Of CADLinkModel)(ProjectTools.GetCADLinks(doc))
        End Sub

#End Region

#Region " Events - Close "

        Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

#End Region

#End Region

#Region " Find and Replace "

        ''' <summary>
        ''' Writes a plain-text re-path report next to the open document and opens it with the
        ''' default program. Any file error is shown in a warning box instead of being thrown.
        ''' </summary>
        Private Sub ShowErrorReport(Header As String, NumSelected As Integer, NumUpdated As Integer,
                                   ReportMessages As List(Of String))
            Dim fi As FileInfo = New FileInfo(doc.PathName)
            ' The path is built from the document's directory. Each run overwrites the previous
            ' report, because the file is deleted first.
            Dim errPath As String = fi.DirectoryName & "\Repath Link Errors.txt"

            Try
                If File.Exists(errPath) Then
                    System.IO.File.Delete(errPath)
                End If
                Using sr As StreamWriter = File.CreateText(errPath)
                    sr.WriteLine("User = " & Environment.UserName)
                    sr.WriteLine("Date = " & Date.Now.ToString("M-dd-yy HH-mm-ss"))
                    sr.WriteLine(Header)
                    sr.WriteLine(NumUpdated & " of " & NumSelected & " link paths updated.")
                    sr.WriteLine()
                    For Each r As String In ReportMessages
                        sr.WriteLine(r)
                    Next
                End Using
                ' Process.Start on a file path opens it with the application associated with .txt.
                Process.Start(errPath)
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        End Sub

#Region " Find and Replace Link Paths "

        ''' <summary>
        ''' Each read of the property returns a new RelayCommand that wraps the Execute and
        ''' CanExecute methods below.
        ''' </summary>
        Public ReadOnly Property FindReplaceLinksCommand As System.Windows.Input.ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf FindReplaceLinksCommand_Execute, AddressOf FindReplaceLinksCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled only when the active link tab has at least one selected row and every selected
        ''' row is an external file reference. One non-external row disables the command.
        ''' </summary>
        Private Function FindReplaceLinksCommand_CanExecute(ByVal obj As Object) As Boolean
            If tcLinks.SelectedIndex = 0 Then
                If dgRevitLinks.SelectedItems.Count > 0 Then
                    For Each rlm As RevitLinkModel In dgRevitLinks.SelectedItems
                        If Not rlm.IsExternalFileReference Then
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return False
                End If
            ElseIf tcLinks.SelectedIndex = 1 Then
                If dgCADLinks.SelectedItems.Count > 0 Then
                    For Each clm As CADLinkModel In dgCADLinks.SelectedItems
                        If Not clm.IsExternalFileReference Then
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Asks for find and replace text, then rewrites the path of each selected link. A link is
        ''' reloaded only when the new path differs, ignoring case, and the file exists. Every
        ''' outcome is logged, and the counts are offered as a report.
        ''' </summary>
        Private Sub FindReplaceLinksCommand_Execute(cond As GlobalParameterOptCond)
            Dim fr As LotSpec.Common.Views.FindAndReplace = New LotSpec.Common.Views.FindAndReplace
            Dim dr As Nullable(Of Boolean) = fr.ShowDialog
            If dr = False Or dr = Nothing Then
                '  Cancel plugin.
            ElseIf dr = True Then
                ' An empty FindWhat does nothing, which avoids a String.Replace with an empty
                ' search string.
                If String.IsNullOrEmpty(fr.FindWhat) Then
                    '  Cancel plugin.
                Else
                    Dim report As New List(Of String)
                    Dim numSelected As Integer = 0
                    Dim numUpdated As Integer = 0
                    ' Revit link loads run outside any transaction here, unlike the CAD branch
                    ' below.
                    If tcLinks.SelectedIndex = 0 Then
                        numSelected = dgRevitLinks.SelectedItems.Count
                        '  RevitLink
                        For Each rlm As RevitLinkModel In dgRevitLinks.SelectedItems
                            Dim newOptionSetPath As String = ""
                            Try
                                Dim rlt = rlm.RevitLinkType
                                Dim oldOptionSetPath As String = ""
                                ' Revit links that are not external references are skipped with no
                                ' report entry and are not counted as updated.
                                If rlt.IsExternalFileReference Then
                                    oldOptionSetPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath)
                                    ' String.Replace is case-sensitive and replaces every
                                    ' occurrence. Example: "C:\Old\Site.rvt" with find "Old" and
                                    ' replace "D:/New" gives "D:\New\Site.rvt" after the slash
                                    ' step.
                                    newOptionSetPath = oldOptionSetPath.Replace(fr.FindWhat, fr.ReplaceWith)
                                    '  replace Forward slash with Backslash
                                    newOptionSetPath = newOptionSetPath.Replace("/", "\")
                                    report.Add("Old path = " & oldOptionSetPath)
                                    report.Add("New path = " & newOptionSetPath)
                                    ' A case-only difference counts as no change, so the link is
                                    ' not reloaded for it.
                                    If Not oldOptionSetPath.ToLower = newOptionSetPath.ToLower Then
                                        If File.Exists(newOptionSetPath) Then
                                            ' The user-visible path is converted back to a
                                            ' ModelPath for the load; Nothing is passed for the
                                            ' second argument.
                                            rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newOptionSetPath), Nothing)
                                            numUpdated += 1
                                            report.Add("SUCCESS: Link path updated.")
                                        Else
                                            report.Add("FAILED: File not found at New path, link path was NOT updated.")
                                        End If
                                    Else
                                        report.Add("NO CHANGE: Old and New path are the same.")
                                    End If
                                    report.Add("")
                                End If
                            Catch ex As Exception
                                ' An exception is logged with the error message, and the loop
                                ' moves on to the next link. That link is not counted as updated.
                                report.Add(ex.Message)
                                report.Add("FAILED: Unknown Error")
                                Continue For
                            End Try
                        Next
                        ' Rebuilds the grid so it shows the new paths. The selection is lost
                        ' because the collection is replaced.
                        RefreshRevitLinks()
                    ElseIf tcLinks.SelectedIndex = 1 Then
                        numSelected = dgCADLinks.SelectedItems.Count
                        '  CADLink
                        Using t As New Transaction(doc, "Find and Replace CAD Links")
                            ' All CAD loads share one transaction. A failure on one link is caught
                            ' inside the loop, so the others still commit.
                            t.Start()
                            For Each clm As CADLinkModel In dgCADLinks.SelectedItems
                                Dim newOptionSetPath As String = ""
                                Try
                                    Dim rlt = clm.CADLinkType
                                    Dim oldOptionSetPath As String = ""
                                    If rlt.IsExternalFileReference Then
                                        oldOptionSetPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath)
                                    Else
                                        ' For a CAD link that is not an external file reference,
                                        ' the in-session path of its external resource reference
                                        ' is used as the old path.
                                        oldOptionSetPath = rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink).InSessionPath
                                    End If
                                    newOptionSetPath = oldOptionSetPath.Replace(fr.FindWhat, fr.ReplaceWith)
                                    '  replace Forward slash with Backslash
                                    newOptionSetPath = newOptionSetPath.Replace("/", "\")
                                    report.Add("Old path = " & oldOptionSetPath)
                                    report.Add("New path = " & newOptionSetPath)
                                    If Not oldOptionSetPath.ToLower = newOptionSetPath.ToLower Then
                                        If File.Exists(newOptionSetPath) Then
                                            rlt.LoadFrom(newOptionSetPath)
                                            numUpdated += 1
                                            report.Add("SUCCESS: Link path updated.")
                                        Else
                                            report.Add("FAILED: File not found at New path, link path was NOT updated.")
                                        End If
                                    Else
                                        report.Add("NO CHANGE: Old and New path are the same.")
                                    End If
                                    report.Add("")
                                Catch ex As Exception
                                    report.Add(ex.Message)
                                    report.Add("FAILED: Unknown Error")
                                    Continue For
                                End Try
                            Next
                            ' The transaction commits whether or not any link was updated.
                            t.Commit()
                        End Using
                        RefreshCADLinks()
                    End If
                    If MessageBox.Show(numUpdated & " of " & numSelected & " link paths updated. Would you like to view report?",
                                       "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                        ShowErrorReport("Find what = " & fr.FindWhat & vbNewLine & "Replace with = " & fr.ReplaceWith,
                                              numSelected, numUpdated, report)
                    End If
                End If
            End If
        End Sub

#End Region

#Region " Pick New Folder "

        ''' <summary>
        ''' Each read of the property creates a new command, using the same pattern as the find and
        ''' replace command.
        ''' </summary>
        Public ReadOnly Property PickNewFolderCommand As System.Windows.Input.ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf PickNewFolderCommand_Execute, AddressOf PickNewFolderCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same enabling rule as find and replace: a non-empty selection that contains
        ''' only external file references.
        ''' </summary>
        Private Function PickNewFolderCommand_CanExecute(ByVal obj As Object) As Boolean
            If tcLinks.SelectedIndex = 0 Then
                If dgRevitLinks.SelectedItems.Count > 0 Then
                    For Each rlm As RevitLinkModel In dgRevitLinks.SelectedItems
                        If Not rlm.IsExternalFileReference Then
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return False
                End If
            ElseIf tcLinks.SelectedIndex = 1 Then
                If dgCADLinks.SelectedItems.Count > 0 Then
                    For Each clm As CADLinkModel In dgCADLinks.SelectedItems
                        If Not clm.IsExternalFileReference Then
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Moves each selected link to the same file name inside a folder the user picks. The flow
        ''' matches find and replace, except that the new path is built as folder plus old file
        ''' name.
        ''' </summary>
        Private Sub PickNewFolderCommand_Execute(cond As GlobalParameterOptCond)

            Dim fiLocal As FileInfo = Nothing
            ' For a workshared model, the dialog starts in the folder of the central model;
            ' otherwise it starts in the folder of the local document.
            If doc.IsWorkshared Then
                fiLocal = New FileInfo(ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath))
            Else
                fiLocal = New FileInfo(doc.PathName)
            End If
            Dim fbd As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
            fbd.SelectedPath = fiLocal.DirectoryName
            If fbd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim report As New List(Of String)
                Dim numSelected As Integer = 0
                Dim numUpdated As Integer = 0
                If tcLinks.SelectedIndex = 0 Then
                    numSelected = dgRevitLinks.SelectedItems.Count
                    '  RevitLink
                    For Each rlm As RevitLinkModel In dgRevitLinks.SelectedItems
                        ' The trailing backslash lets the old file name be appended directly.
                        ' Example: folder "D:\Lots" and old path "C:\Old\Site.rvt" give
                        ' "D:\Lots\Site.rvt".
                        Dim newOptionSetPath As String = fbd.SelectedPath & "\"
                        Try
                            Dim rlt = rlm.RevitLinkType
                            Dim oldOptionSetPath As String = ""
                            If rlt.IsExternalFileReference Then
                                oldOptionSetPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath)
                                newOptionSetPath = newOptionSetPath & New FileInfo(oldOptionSetPath).Name
                                '  replace Forward slash with Backslash
                                newOptionSetPath = newOptionSetPath.Replace("/", "\")
                                report.Add("Old path = " & oldOptionSetPath)
                                report.Add("New path = " & newOptionSetPath)
                                If Not oldOptionSetPath.ToLower = newOptionSetPath.ToLower Then
                                    If File.Exists(newOptionSetPath) Then
                                        rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newOptionSetPath), Nothing)
                                        numUpdated += 1
                                        report.Add("SUCCESS: Link path updated.")
                                    Else
                                        report.Add("FAILED: File not found at New path, link path was NOT updated.")
                                    End If
                                Else
                                    report.Add("NO CHANGE: Old and New path are the same.")
                                End If
                                report.Add("")
                            End If
                        Catch ex As Exception
                            report.Add(ex.Message)
                            report.Add("FAILED: Unknown Error")
                            Continue For
                        End Try
                    Next
                    RefreshRevitLinks()
                ElseIf tcLinks.SelectedIndex = 1 Then
                    numSelected = dgCADLinks.SelectedItems.Count
                    '  CADLink
                    Using t As New Transaction(doc, "Find and Replace CAD Links")
                        t.Start()
                        For Each clm As CADLinkModel In dgCADLinks.SelectedItems
                            ' In the CAD branch, the new path is reset for each link before its
                            ' own file name is appended.
                            Dim newOptionSetPath As String = fbd.SelectedPath & "\"
                            Try
                                Dim rlt = clm.CADLinkType
                                Dim oldOptionSetPath As String = ""
                                If rlt.IsExternalFileReference Then
                                    oldOptionSetPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath)
                                Else
                                    oldOptionSetPath = rlt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink).InSessionPath
                                End If
                                ' FileInfo.Name takes only the file name from the old path, so the
                                ' old folder is dropped.
                                newOptionSetPath = newOptionSetPath & New FileInfo(oldOptionSetPath).Name
                                '  replace Forward slash with Backslash
                                newOptionSetPath = newOptionSetPath.Replace("/", "\")
                                report.Add("Old path = " & oldOptionSetPath)
                                report.Add("New path = " & newOptionSetPath)
                                If Not oldOptionSetPath.ToLower = newOptionSetPath.ToLower Then
                                    If File.Exists(newOptionSetPath) Then
                                        rlt.LoadFrom(newOptionSetPath)
                                        numUpdated += 1
                                        report.Add("SUCCESS: Link path updated.")
                                    Else
                                        report.Add("FAILED: File not found at New path, link path was NOT updated.")
                                    End If
                                Else
                                    report.Add("NO CHANGE: Old and New path are the same.")
                                End If
                                report.Add("")
                            Catch ex As Exception
                                report.Add(ex.Message)
                                report.Add("FAILED: Unknown Error")
                                Continue For
                            End Try
                        Next
                        t.Commit()
                    End Using
                    RefreshCADLinks()
                End If
                If MessageBox.Show(numUpdated & " of " & numSelected & " link paths updated. Would you like to view report?",
                                   "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    ShowErrorReport("New folder = " & fbd.SelectedPath,
                                   numSelected, numUpdated, report)
                End If
            End If
        End Sub

#End Region

#End Region

#Region " Select All and Reload Links "

#Region " Select All Links "

        ''' <summary>
        ''' Each read of the property creates a new command that selects every row on the active
        ''' link tab.
        ''' </summary>
        Public ReadOnly Property SelectAllLinksCommand As System.Windows.Input.ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf SelectAllLinksCommand_Execute, AddressOf SelectAllLinksCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Always enabled; an empty grid simply selects nothing.
        ''' </summary>
        Private Function SelectAllLinksCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        Private Sub SelectAllLinksCommand_Execute(cond As GlobalParameterOptCond)
            If tcLinks.SelectedIndex = 0 Then
                dgRevitLinks.SelectAll()
                ' The grid takes focus so the selection shows as active, and the path commands
                ' that read SelectedItems now see every row.
                dgRevitLinks.Focus()
            ElseIf tcLinks.SelectedIndex = 1 Then
                dgCADLinks.SelectAll()
                dgCADLinks.Focus()
            End If
        End Sub

#End Region

#Region " Reload Links "

        ''' <summary>
        ''' Each read of the property creates a new command that reloads the selected links from
        ''' their current paths.
        ''' </summary>
        Public ReadOnly Property ReloadLinksCommand As System.Windows.Input.ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf ReloadLinksCommand_Execute, AddressOf ReloadLinksCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled only when the active tab has at least one selected row. Unlike re-pathing, it
        ''' does not require external file references.
        ''' </summary>
        Private Function ReloadLinksCommand_CanExecute(ByVal obj As Object) As Boolean
            If tcLinks.SelectedIndex = 0 Then
                If dgRevitLinks.SelectedItems.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            ElseIf tcLinks.SelectedIndex = 1 Then
                If dgCADLinks.SelectedItems.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Revit links reload outside a transaction, and CAD links reload inside one. Either way,
        ''' the grid is rebuilt afterwards.
        ''' </summary>
        Private Sub ReloadLinksCommand_Execute(cond As GlobalParameterOptCond)
            If tcLinks.SelectedIndex = 0 Then
                ' The single Try encloses the whole loop, so the first failing reload stops the
                ' remaining selected links. The error is shown and the list is still refreshed.
                Try
                    For Each rlm As RevitLinkModel In dgRevitLinks.SelectedItems
                        rlm.RevitLinkType.Reload()
                    Next
                Catch ex As Exception
                    System.Windows.MessageBox.Show(ex.Message, "Reload Revit Links",
                            MessageBoxButton.OK, MessageBoxImage.None)
                End Try
                RefreshRevitLinks()
            ElseIf tcLinks.SelectedIndex = 1 Then
                ' No exception handling surrounds the CAD reloads. If one throws, the transaction
                ' is disposed without a commit, and the refresh below is skipped.
                Using t As New Transaction(doc, "Reload CAD Links")
                    t.Start()
                    For Each clm As CADLinkModel In dgCADLinks.SelectedItems
                        clm.CADLinkType.Reload()
                    Next
                    t.Commit()
                End Using
                RefreshCADLinks()
            End If
        End Sub

#End Region

#End Region

    End Class

End Namespace
