' Builds a Revit dialog for picking views from linked models, where each link belongs to a LotSpec
' option set. RefreshAll reads the option groups and option sets from the project's LotSpec XML.
' It then scans the host document's Revit links and each loaded link's views, and gathers the view
' groups that appear across them. RefreshSolvedOptionSets turns those full lists into
' SolvedOptionSetsFiltered, based on the option, option-set and view checkboxes. Every checkbox
' handler and the filter-mode property end by calling it, so the filtered tree always reflects the
' current ticks. The create command only closes the dialog with a True result when at least one
' filtered view is checked.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Imports LSPECCommon = LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views

    ''' <summary>
    ''' Interaction logic for CreateSolvedRevitLinkViews.xaml
    ''' </summary>
    Public Class CreateSolvedRevitLinkViews

        ''' <summary>
        ''' Path of the LotSpec XML, reset on every RefreshAll and used to read option groups and
        ''' option sets.
        ''' </summary>
        Private lspecfile As String = ""
        Private diProject As DirectoryInfo
        Private diSolvedSets As DirectoryInfo

        ''' <summary>
        ''' Host document; RefreshAll needs it, so the constructor must set it before the first
        ''' refresh.
        ''' </summary>
        Public doc As Document

        ''' <summary>
        ''' Complete list of solved option sets from the last RefreshAll, each holding copies of the
        ''' matching linked files and their views; RefreshSolvedOptionSets only reads it.
        ''' </summary>
        Public Shared ReadOnly SolvedOptionSetsProperty As DependencyProperty =
        DependencyProperty.Register("SolvedOptionSets", GetType(ObservableCollection(Of SolvedOptionSet)), GetType(CreateSolvedRevitLinkViews))

        Public Property SolvedOptionSets As ObservableCollection(Of SolvedOptionSet)
            Get
                Return GetValue(SolvedOptionSetsProperty)
            End Get
            Set(value As ObservableCollection(Of SolvedOptionSet))
                SetValue(SolvedOptionSetsProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Filtered copy rebuilt by RefreshSolvedOptionSets; the check-all, expand and
        ''' create-command code works on this list, not on SolvedOptionSets.
        ''' </summary>
        Public Shared ReadOnly SolvedOptionSetsFilteredProperty As DependencyProperty =
        DependencyProperty.Register("SolvedOptionSetsFiltered", GetType(ObservableCollection(Of SolvedOptionSet)), GetType(CreateSolvedRevitLinkViews))

        Public Property SolvedOptionSetsFiltered As ObservableCollection(Of SolvedOptionSet)
            Get
                Return GetValue(SolvedOptionSetsFilteredProperty)
            End Get
            Set(value As ObservableCollection(Of SolvedOptionSet))
                SetValue(SolvedOptionSetsFilteredProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OptionSetsProperty As DependencyProperty =
        DependencyProperty.Register("OptionSets", GetType(ObservableCollection(Of OptSet)), GetType(CreateSolvedRevitLinkViews))

        Public Property OptionSets As ObservableCollection(Of OptSet)
            Get
                Return GetValue(OptionSetsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSet))
                SetValue(OptionSetsProperty, value)
            End Set
        End Property


        Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
        DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(CreateSolvedRevitLinkViews))

        Public Property OptGroups As ObservableCollection(Of OptGroup)
            Get
                Return GetValue(OptGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Union of view groups gathered in RefreshAll; the views checked here decide which views
        ''' survive in the filtered list.
        ''' </summary>
        Public Shared ReadOnly ViewGroupsProperty As DependencyProperty =
        DependencyProperty.Register("ViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(CreateSolvedRevitLinkViews))

        Public Property ViewGroups As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(ViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(ViewGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Selects how solved sets are filtered: 0 keeps sets sharing a code with a selected
        ''' option, 1 keeps sets whose option set is selected, and any other value applies no set
        ''' filter.
        ''' </summary>
        Public Shared ReadOnly SelOptFilterIndexProperty As DependencyProperty =
            DependencyProperty.Register("SelOptFilterIndex", GetType(Integer), GetType(CreateSolvedRevitLinkViews), New FrameworkPropertyMetadata(AddressOf OnSelOptFilterIndexChanged))

        ''' <summary>
        ''' Fires on any change of the filter index, so switching modes rebuilds the filtered list
        ''' at once.
        ''' </summary>
        Private Shared Sub OnSelOptFilterIndexChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim dialog As CreateSolvedRevitLinkViews = DirectCast(d, CreateSolvedRevitLinkViews)
            dialog.RefreshSolvedOptionSets()
        End Sub

        Public Property SelOptFilterIndex As Integer
            Get
                Return GetValue(SelOptFilterIndexProperty)
            End Get
            Set(value As Integer)
                SetValue(SelOptFilterIndexProperty, value)
            End Set
        End Property

        Private Sub OptionSet_Click(sender As Object, e As RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub CheckAllOptSets_Click(sender As Object, e As RoutedEventArgs)

            For Each projectSet As OptSet In OptionSets
                projectSet.IsSelected = True
            Next

            RefreshSolvedOptionSets()

        End Sub

        Private Sub UncheckAllOptSets_Click(sender As Object, e As RoutedEventArgs)

            For Each projectSet As OptSet In OptionSets
                projectSet.IsSelected = False
            Next

            RefreshSolvedOptionSets()

        End Sub

        ''' <summary>
        ''' Pushes the group checkbox state down to every option in the group before refiltering.
        ''' </summary>
        Private Sub OptionGroup_Click(sender As Object, e As RoutedEventArgs)
            Dim chkOptGroup As CheckBox = CType(sender, CheckBox)
            Dim grp As OptGroup = CType(chkOptGroup.DataContext, OptGroup)
            For Each sel As OptSel In grp.OptSels
                sel.IsSelected = grp.IsSelected
            Next
            RefreshSolvedOptionSets()
        End Sub

        Private Sub OptSel_Click(sender As Object, e As RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub CheckAllOpts_Click(sender As Object, e As RoutedEventArgs)
            CheckAllOpts(True)
        End Sub

        Private Sub UncheckAllOpts_Click(sender As Object, e As RoutedEventArgs)
            CheckAllOpts(False)
        End Sub

        Private Sub CheckAllOpts(chk As Boolean)
            For Each grp As OptGroup In OptGroups
                grp.SelAllOpts(chk)
            Next
            RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' The False argument is passed through to ViewGroup.CheckAllViews along with the group's
        ''' new state.
        ''' </summary>
        Private Sub ViewGroup_Click(sender As Object, e As RoutedEventArgs)
            Dim chkOptGroup As CheckBox = CType(sender, CheckBox)
            Dim grp As ViewGroup = CType(chkOptGroup.DataContext, ViewGroup)
            grp.CheckAllViews(grp.IsChecked, False)
            RefreshSolvedOptionSets()
        End Sub


        Private Sub View_Click(sender As Object, e As RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub


        Private Sub CheckAllViews_Click(sender As Object, e As RoutedEventArgs)

            CheckAllViews(True)

        End Sub

        Private Sub UncheckAllViews_Click(sender As Object, e As RoutedEventArgs)

            CheckAllViews(False)

        End Sub

        ''' <summary>
        ''' Sets each group's own flag as well as its views, so the group checkboxes match the bulk
        ''' action.
        ''' </summary>
        Private Sub CheckAllViews(chk As Boolean)

            For Each group In ViewGroups
                group.IsChecked = chk
                group.CheckAllViews(chk, False)
            Next
            RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' Changes only check state inside the filtered tree, so no refresh is needed.
        ''' </summary>
        Private Sub SolvedOptionSet_Click(sender As Object, e As RoutedEventArgs)
            Dim chkOptGroup As CheckBox = CType(sender, CheckBox)
            Dim grp As SolvedOptionSet = CType(chkOptGroup.DataContext, SolvedOptionSet)
            grp.CheckAll(grp.IsChecked)
        End Sub

        Private Sub SolvedRevitFile_Click(sender As Object, e As RoutedEventArgs)
            Dim chkOptGroup As CheckBox = CType(sender, CheckBox)
            Dim grp As SolvedRevitFile = CType(chkOptGroup.DataContext, SolvedRevitFile)
            grp.CheckAll(grp.IsChecked)
        End Sub

        ''' <summary>
        ''' Views with IsEnabled False are skipped, so views that already exist in the host keep
        ''' their current state.
        ''' </summary>
        Private Sub SolvedViewGroup_Click(sender As Object, e As RoutedEventArgs)
            Dim chkOptGroup As CheckBox = CType(sender, CheckBox)
            Dim grp As ViewGroup = CType(chkOptGroup.DataContext, ViewGroup)
            For Each vm As ViewModel In grp.Views
                If vm.IsEnabled = True Then
                    vm.IsChecked = grp.IsChecked
                End If

            Next
        End Sub


        Private Sub CheckAll_Click(sender As Object, e As RoutedEventArgs)

            For Each solvedSet As SolvedOptionSet In SolvedOptionSetsFiltered
                solvedSet.CheckAll(True)
            Next
        End Sub

        Private Sub UncheckAll_Click(sender As Object, e As RoutedEventArgs)

            For Each solvedSet As SolvedOptionSet In SolvedOptionSetsFiltered
                solvedSet.CheckAll(False)
            Next
        End Sub

        Private Sub ExpandAll_Click(sender As Object, e As RoutedEventArgs)

            For Each solvedSet In SolvedOptionSetsFiltered
                solvedSet.ExpandAll(True)
            Next
        End Sub

        Private Sub CollapseAll_Click(sender As Object, e As RoutedEventArgs)

            For Each solvedSet In SolvedOptionSetsFiltered
                solvedSet.ExpandAll(False)
            Next
        End Sub


        ''' <summary>
        ''' A False result tells the caller no views are to be created.
        ''' </summary>
        Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()

        End Sub

        ''' <summary>
        ''' After links are inserted, RefreshAll rebuilds every list from scratch, so earlier ticks
        ''' and filters are replaced by fresh objects.
        ''' </summary>
        Private Sub AddLink_Click(sender As Object, e As RoutedEventArgs)
            Dim irl As New InsertSolvedRevitLinks(doc)
            If irl.ShowDialog Then
                MasterSetTools.InsertSolvedRevitLinks(doc, irl.SolvedOptionSets.ToList)
                RefreshAll()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds SolvedOptionSetsFiltered from SolvedOptionSets with new SolvedOptionSet,
        ''' SolvedRevitFile, ViewGroup and ViewModel objects, so checks made on the previous
        ''' filtered items are not carried over.
        ''' </summary>
        Private Sub RefreshSolvedOptionSets()

            Dim optList As New List(Of SolvedOptionSet)

            For Each solvedSet As SolvedOptionSet In SolvedOptionSets

                ' Mode 0: the set stays if any option code in its option set matches an option
                ' that is selected in any OptGroup.
                If SelOptFilterIndex = 0 Then

                    Dim hasSelectedOpts As Boolean = False

                    For Each sel As OptSel In solvedSet.OptionSet.OptSels
                        For Each grp As OptGroup In OptGroups
                            For Each sel2 As OptSel In grp.OptSels
                                If sel2.Code = sel.Code AndAlso sel2.IsSelected = True Then
                                    hasSelectedOpts = True
                                    Exit For
                                End If
                            Next
                        Next
                    Next
                    If hasSelectedOpts = False Then
                        Continue For
                    End If

                ElseIf SelOptFilterIndex = 1 Then

                    ' Mode 1: the set stays only if a selected OptSet has the same code, compared
                    ' case-sensitively here.
                    Dim query = From ost In OptionSets
                                Where ost.Code = solvedSet.OptionSet.Code And ost.IsSelected = True

                    If query.Count < 1 Then
                        Continue For
                    End If


                End If

                Dim sos As New SolvedOptionSet
                sos.OptionSet = solvedSet.OptionSet

                For Each srf In solvedSet.SolvedRevitFiles

                    Dim x As New SolvedRevitFile(srf.FileInfo)
                    Dim viewGroupList As New List(Of ViewGroup)

                    For Each gp In srf.ViewGroups

                        Dim ngp As New ViewGroup(gp.Name)

                        ' A linked view stays only if the same-named group in ViewGroups holds a
                        ' checked view with the same name. For example, if "Plans" has "Level 1"
                        ' checked and "Level 2" unchecked, a linked "Plans" group with both views
                        ' keeps only "Level 1".
                        For Each vm In gp.Views
                            For Each lv In ViewGroups
                                If lv.Name = gp.Name Then
                                    Dim query = From tmp In lv.Views Where tmp.View.Name = vm.View.Name AndAlso tmp.IsChecked = True
                                    If query.Count > 0 Then
                                        Dim newvm As New ViewModel(vm.View)
                                        ' Only IsEnabled is copied from the source view model, so
                                        ' views that already exist in the host stay disabled in
                                        ' the filtered tree.
                                        newvm.IsEnabled = vm.IsEnabled
                                        ngp.Views.Add(newvm)
                                    End If
                                End If
                            Next
                        Next

                        ' Empty groups are dropped, then empty files, then empty sets, so the tree
                        ' never shows branches with no views.
                        If ngp.Views.Count > 0 Then
                            viewGroupList.Add(ngp)
                        End If

                    Next

                    If viewGroupList.Count > 0 Then
                        x.ViewGroups = New ObservableCollection(Of ViewGroup)(viewGroupList)
                        sos.SolvedRevitFiles.Add(x)
                    End If

                Next

                If sos.SolvedRevitFiles.Count > 0 Then
                    optList.Add(sos)
                End If
            Next

            ' Assigning a new collection, rather than editing the old one, is what raises the
            ' dependency property change for bindings.
            SolvedOptionSetsFiltered = New ObservableCollection(Of SolvedOptionSet)(optList)

        End Sub

        ''' <summary>
        ''' Reloads all data from the document and the XML, then calls RefreshSolvedOptionSets so
        ''' the filtered list matches the new data.
        ''' </summary>
        Public Sub RefreshAll()
            Dim masterSchema As Schema = MySchemas.MasterSetDataSchema

            Dim collector As New FilteredElementCollector(doc)
            Dim linkedFiles As List(Of Element) = collector.OfClass(GetType(RevitLinkInstance)).ToList

            ' One filter set for plan, schedule and section views is used both for host views
            ' (duplicate check) and for views inside each linked document.
            Dim vplTmp As New List(Of ElementFilter)
            vplTmp.Add(New ElementClassFilter(GetType(ViewPlan)))
            vplTmp.Add(New ElementClassFilter(GetType(ViewSchedule)))
            vplTmp.Add(New ElementClassFilter(GetType(ViewSection)))

            Dim viewParameterFilter = New FilteredElementCollector(doc)
            viewParameterFilter.WherePasses(New LogicalOrFilter(vplTmp))

            lspecfile = LotSpecDefaults.GetLotSpecXML(doc)
            diProject = LotSpecDefaults.GetProjectDir(doc)
            ' Builds the project's option-sets folder path from the project directory.
            diSolvedSets = New DirectoryInfo(diProject.FullName & "\" & LSPECCommon.LotSpecDefaults.OptionSetsCategory)

            ' The True argument and the two Nothing arguments are passed unchanged to
            ' LotSpecXml.GetOptGroups.
            OptGroups = LSPECCommon.LotSpecXml.GetOptGroups(lspecfile, Nothing, Nothing, True)

            Dim projectOptSets As ObservableCollection(Of OptSet) = LSPECCommon.LotSpecXml.GetOptSets(lspecfile)
            OptionSets = New ObservableCollection(Of OptSet)(projectOptSets)

            SolvedOptionSets = New ObservableCollection(Of SolvedOptionSet)

            For Each projectSet As OptSet In projectOptSets

                Dim sos As New SolvedOptionSet
                sos.OptionSet = projectSet

                For Each link As RevitLinkInstance In linkedFiles

                    Dim linkEntity As Entity = link.GetEntity(masterSchema)

                    ' Links without master-set data in the schema are ignored.
                    If linkEntity.IsValid Then

                        ' Codes are compared in lower case, so a link tagged "A1" matches an
                        ' option set coded "a1".
                        Dim setCode As String = linkEntity.Get(Of String)("OptionSetCode").ToLower()
                        If setCode = projectSet.Code.ToLower() Then
                            Dim linkType As RevitLinkType = DirectCast(doc.GetElement(link.GetTypeId()), RevitLinkType)
                            Dim filePath As String = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkType.GetExternalFileReference().GetAbsolutePath())
                            Dim fi As New FileInfo(filePath)
                            ' Several instances of one linked file are merged by comparing full
                            ' paths case-insensitively, so each file appears once per set.
                            Dim query = From tmp In sos.SolvedRevitFiles Where tmp.FileInfo.FullName.ToLower = fi.FullName.ToLower
                            If query.Count < 1 Then

                                Dim newFile As New SolvedRevitFile(fi)
                                sos.SolvedRevitFiles.Add(newFile)
                                Dim linkDoc As Document = link.GetLinkDocument()
                                ' An unloaded link has no document; its file is still listed but
                                ' disabled and gets no views.
                                If linkDoc Is Nothing Then
                                    newFile.IsEnabled = False
                                    Continue For
                                End If
                                Dim viewParameterCollector As New FilteredElementCollector(linkDoc)
                                viewParameterCollector.WherePasses(New LogicalOrFilter(vplTmp))

                                ' Templates are skipped, and only views whose OwnerViewId is
                                ' InvalidElementId are kept.
                                Dim vrtlinkviews = From v As View In viewParameterCollector
                                                   Where (Not v.IsTemplate) AndAlso v.OwnerViewId = ElementId.InvalidElementId

                                Dim linkviews As List(Of View) = vrtlinkviews.ToList

                                Dim vgList As New List(Of ViewGroup)

                                For Each vp As View In linkviews

                                    Dim myvm As New ViewModel(vp)

                                    ' A linked view is disabled when the host already has a view
                                    ' of the same type named view name, "-", set code. For
                                    ' example, linked "Level 1" in set "A1" is disabled if host
                                    ' "Level 1-A1" exists.
                                    Dim allInstances = (From vpTmp As View In viewParameterFilter Where vpTmp.ViewType = vp.ViewType AndAlso vpTmp.Name = vp.Name & "-" & sos.OptionSet.Code).ToList

                                    If allInstances.Count > 0 Then
                                        myvm.IsEnabled = False
                                    End If


                                    ' Views are grouped by their VIEW_GROUP_NAME parameter value;
                                    ' the first view in each group builds the ViewGroup.
                                    Dim querygpx = From g In vgList Where g.Name = vp.Parameter(BuiltInParameter.VIEW_GROUP_NAME).AsString

                                    If querygpx.Count < 1 Then
                                        Dim gp As New ViewGroup(vp)
                                        gp.Views.Add(myvm)
                                        vgList.Add(gp)
                                    Else
                                        querygpx(0).Views.Add(myvm)
                                    End If

                                Next

                                ' Groups are sorted by name, and views within each group by view
                                ' name, for a stable display order.
                                newFile.ViewGroups = New ObservableCollection(Of ViewGroup)(vgList.OrderBy(Function(x) x.Name))

                                For Each vg As ViewGroup In newFile.ViewGroups
                                    vg.Views = New ObservableCollection(Of ViewModel)(vg.Views.OrderBy(Function(x) x.View.Name))
                                Next

                            End If
                        End If

                    End If
                Next


                If sos.SolvedRevitFiles.Count > 0 Then
                    SolvedOptionSets.Add(sos)
                End If
            Next

            ' Builds the shared view group list from all solved files, merging groups by name and
            ' views by name, so each name appears once whatever number of links contain it.
            ViewGroups = New ObservableCollection(Of ViewGroup)

            For Each sos As SolvedOptionSet In SolvedOptionSets
                For Each srf As SolvedRevitFile In sos.SolvedRevitFiles
                    ' Linked section and elevation groups are left out; the following loop adds
                    ' host sections instead.
                    For Each vg As ViewGroup In srf.ViewGroups.Where(Function(vgTmp) vgTmp.ViewType <> ViewType.Section And vgTmp.ViewType <> ViewType.Elevation).ToList
                        For Each vm As ViewModel In vg.Views
                            Dim vgCol = ViewGroups.Where(Function(vgTmp) vgTmp.Name = vg.Name)

                            If vgCol.Count > 0 Then
                                Dim vgx As ViewGroup = vgCol(0)
                                Dim add = vgx.Views.Where(Function(x) x.View.Name = vm.View.Name)
                                If add.Count < 1 Then
                                    ' Fresh ViewModels are made, so checking a view here does not
                                    ' change the per-file view models.
                                    vgx.Views.Add(New ViewModel(vm.View))
                                End If
                            Else
                                Dim vgx As ViewGroup = New ViewGroup(vg.Name)
                                vgx.Views.Add(New ViewModel(vm.View))
                                ViewGroups.Add(vgx)
                            End If
                        Next
                    Next
                Next
            Next

            Dim collector2 As New FilteredElementCollector(doc)
            collector2.OfClass(GetType(ViewSection))

            ' Host sections without master-set data are added to ViewGroups by their
            ' VIEW_GROUP_NAME value, skipping names already present in that group.
            For Each vs As ViewSection In collector2
                If vs.IsTemplate Then Continue For
                If vs.GetEntity(masterSchema).IsValid Then Continue For
                Dim vgc = ViewGroups.Where(Function(vg) vg.Name = vs.Parameter(BuiltInParameter.VIEW_GROUP_NAME).AsString)
                If vgc.Count > 0 Then
                    Dim vgx = vgc(0)
                    Dim vm = vgx.Views.Where(Function(x) x.View.Name = vs.Name)
                    If vm.Count < 1 Then
                        vgx.Views.Add(New ViewModel(vs))
                    End If
                Else
                    Dim vgx As New ViewGroup(vs)
                    vgx.Views.Add(New ViewModel(vs))
                    ViewGroups.Add(vgx)
                End If
            Next

            RefreshSolvedOptionSets()

        End Sub

        ''' <summary>
        ''' A new RelayCommand is returned on every read, wired to the CanExecute and Execute
        ''' methods below.
        ''' </summary>
        Public ReadOnly Property CreateSelectedViewsCommand() As System.Windows.Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf CreateSelectedViewsCommand_Execute, AddressOf CreateSelectedViewsCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enables the command only while at least one view in the filtered tree is checked; the
        ''' unfiltered list is not consulted.
        ''' </summary>
        Private Function CreateSelectedViewsCommand_CanExecute(obj As Object) As Boolean

            For Each sos As SolvedOptionSet In SolvedOptionSetsFiltered
                For Each srf As SolvedRevitFile In sos.SolvedRevitFiles
                    For Each vg As ViewGroup In srf.ViewGroups
                        For Each vm As ViewModel In vg.Views
                            If vm.IsChecked = True Then
                                Return True
                            End If
                        Next
                    Next
                Next
            Next

            Return False


        End Function

        ''' <summary>
        ''' Only sets a True result and closes the dialog.
        ''' </summary>
        Private Sub CreateSelectedViewsCommand_Execute(obj As Object)

            Me.DialogResult = True
            Me.Close()


        End Sub

        Public Sub New(_doc As Document)

            InitializeComponent()

            doc = _doc
            ' RefreshAll runs before DataContext is set, so the first bindings see the loaded
            ' lists.
            RefreshAll()

            Me.DataContext = Me

        End Sub

    End Class


End Namespace
