' Lets the user choose, from the solved option sets found on disk, which exported views to work
' with before confirming the dialog. The constructor reads option groups and option sets from the
' LotSpec XML and keeps only sets that have a folder of solved output. For each remaining set it
' builds a SolvedOptionSet, plus one merged, sorted master list of view groups. Every filter
' checkbox (option selections or option sets, and master views) ends in RefreshSolvedOptionSets.
' That method rebuilds SolvedOptionSetsFiltered from SolvedOptionSets, using cloned views. Create
' sets DialogResult to True.
Imports Autodesk.Revit.DB
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Linq
Imports LotSpec.Revit.Models

Namespace Views
    ''' <summary>
    ''' Its collections are dependency properties, so replacing a whole collection notifies the XAML
    ''' bindings. The constructor ends by making the window its own DataContext.
    ''' </summary>
    Public Class CreateSolvedCADLinkViews

        ''' <summary>
        ''' Filled once in the constructor and never replaced afterwards. RefreshSolvedOptionSets
        ''' only reads it, so it stays the unfiltered source for every refresh.
        ''' </summary>
        Public Shared ReadOnly SolvedOptionSetsProperty As DependencyProperty = _
            DependencyProperty.Register("SolvedOptionSets", _
            GetType(ObservableCollection(Of SolvedOptionSet)), GetType(CreateSolvedCADLinkViews))

        Public Property SolvedOptionSets As ObservableCollection(Of SolvedOptionSet)
            Get
                Return GetValue(SolvedOptionSetsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of SolvedOptionSet))
                SetValue(SolvedOptionSetsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Replaced by a new collection on each refresh rather than edited in place. The list the
        ''' bindings show is therefore always a fresh set of objects.
        ''' </summary>
        Public Shared ReadOnly SolvedOptionSetsFilteredProperty As DependencyProperty = _
            DependencyProperty.Register("SolvedOptionSetsFiltered", _
            GetType(ObservableCollection(Of SolvedOptionSet)), GetType(CreateSolvedCADLinkViews))

        Public Property SolvedOptionSetsFiltered As ObservableCollection(Of SolvedOptionSet)
            Get
                Return GetValue(SolvedOptionSetsFilteredProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of SolvedOptionSet))
                SetValue(SolvedOptionSetsFilteredProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Copied from the full XML list before sets without a solved folder are removed. So this
        ''' filter can list sets that have no entry in SolvedOptionSets.
        ''' </summary>
        Public Shared ReadOnly OptionSetsProperty As DependencyProperty = _
            DependencyProperty.Register("OptionSets", _
            GetType(ObservableCollection(Of Common.Models.OptSet)), GetType(CreateSolvedCADLinkViews))

        Public Property OptionSets As ObservableCollection(Of Common.Models.OptSet)
            Get
                Return GetValue(OptionSetsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of Common.Models.OptSet))
                SetValue(OptionSetsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filter mode 0 matches each selection's Code here against the selections of every solved
        ''' set.
        ''' </summary>
        Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", _
            GetType(ObservableCollection(Of Common.Models.OptGroup)), GetType(CreateSolvedCADLinkViews))

        Public Property OptGroups As ObservableCollection(Of Common.Models.OptGroup)
            Get
                Return GetValue(OptGroupsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of Common.Models.OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Master view list: one group per view type name, each view listed once by ViewName.
        ''' Groups are sorted by name and views by ViewName.
        ''' </summary>
        Public Shared ReadOnly ViewGroupsProperty As DependencyProperty = DependencyProperty.Register("ViewGroups", _
            GetType(ObservableCollection(Of ExportedViewGroup)), GetType(CreateSolvedCADLinkViews))

        Public Property ViewGroups As ObservableCollection(Of ExportedViewGroup)
            Get
                Return GetValue(ViewGroupsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of ExportedViewGroup))
                SetValue(ViewGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' 0 filters by option selections, 1 by option sets, and any other value skips option
        ''' filtering. The change callback refreshes, so switching modes reapplies the filter at
        ''' once.
        ''' </summary>
        Public Shared ReadOnly SelOptFilterIndexProperty As DependencyProperty = DependencyProperty.Register( _
            "SelOptFilterIndex", GetType(Integer), GetType(CreateSolvedCADLinkViews), _
            New FrameworkPropertyMetadata(AddressOf OnSelOptFilterIndexChanged))

        Public Property SelOptFilterIndex() As Integer
            Get
                Return CInt(GetValue(SelOptFilterIndexProperty))
            End Get
            Set(value As Integer)
                SetValue(SelOptFilterIndexProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Shared callback: casts the sender back to the window to reach its instance refresh.
        ''' </summary>
        Private Shared Sub OnSelOptFilterIndexChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim theWindow As CreateSolvedCADLinkViews = CType(d, CreateSolvedCADLinkViews)
            theWindow.RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' Path of the LotSpec XML, the project folder, and the folder holding one subfolder per
        ''' solved option set code.
        ''' </summary>
        Private lspecfile As String = ""
        Private diProject As DirectoryInfo
        Private diSolvedSets As DirectoryInfo

        ''' <summary>
        ''' Builds the first filtered list; until then SolvedOptionSetsFiltered is only set if the
        ''' index callback has run.
        ''' </summary>
        Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub OptionSet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub CheckAllOptSets_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            CheckAllOptSets(True)
        End Sub

        Private Sub UncheckAllOptSets_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            CheckAllOptSets(False)
        End Sub

        ''' <summary>
        ''' Sets IsSelected on every option set, then refreshes once rather than once per item.
        ''' </summary>
        Private Sub CheckAllOptSets(chk As Boolean)
            For Each ost In OptionSets
                ost.IsSelected = chk
            Next
            RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' Copies the group's IsSelected to each of its selections, so the mode 0 filter sees the
        ''' whole group switched.
        ''' </summary>
        Private Sub OptionGroup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            Dim chkBox As CheckBox = sender
            Dim optGroup As Common.Models.OptGroup = chkBox.DataContext
            For Each optSel In optGroup.OptSels
                optSel.IsSelected = optGroup.IsSelected
            Next
            RefreshSolvedOptionSets()
        End Sub

        Private Sub OptSel_Click(sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub CheckAllOpts_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            CheckAllOpts(True)
        End Sub

        Private Sub UncheckAllOpts_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            CheckAllOpts(False)
        End Sub

        Private Sub CheckAllOpts(chk As Boolean)
            For Each optGrp In OptGroups
                optGrp.SelAllOpts(chk)
            Next
            RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' Applies the master group's IsChecked to all its views before refiltering.
        ''' </summary>
        Private Sub ExportedViewGroup_Click(sender As Object, e As RoutedEventArgs)
            Dim chkBox As CheckBox = sender
            Dim viewGrp As ExportedViewGroup = chkBox.DataContext
            viewGrp.CheckAll(viewGrp.IsChecked)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub ExportedView_Click(sender As Object, e As RoutedEventArgs)
            RefreshSolvedOptionSets()
        End Sub

        Private Sub CheckAllViews_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each viewGrp In ViewGroups
                viewGrp.CheckAll(True)
            Next
            RefreshSolvedOptionSets()
        End Sub

        Private Sub UncheckAllViews_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each viewGrp In ViewGroups
                viewGrp.CheckAll(False)
            Next
            RefreshSolvedOptionSets()
        End Sub

        ''' <summary>
        ''' Handlers from here to ExpandAll act only on items of the filtered list and do not
        ''' refresh. A later refresh builds new items from SolvedOptionSets, so check and expand
        ''' states set here are not carried over.
        ''' </summary>
        Private Sub SolvedOptionSet_Click(sender As Object, e As RoutedEventArgs)
            Dim chkBox As CheckBox = sender
            Dim optSet As SolvedOptionSet = chkBox.DataContext
            optSet.CheckAll(optSet.IsChecked)
        End Sub

        Private Sub SolvedViewGroup_Click(sender As Object, e As RoutedEventArgs)
            Dim chkBox As CheckBox = sender
            Dim viewGroup As ExportedViewGroup = chkBox.DataContext
            viewGroup.CheckAll(viewGroup.IsChecked)
        End Sub

        Private Sub CheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each solSet In SolvedOptionSetsFiltered
                solSet.CheckAll(True)
            Next
        End Sub

        Private Sub UncheckAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each solSet In SolvedOptionSetsFiltered
                solSet.CheckAll(False)
            Next
        End Sub

        Private Sub ExpandAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each solSet In SolvedOptionSetsFiltered
                solSet.ExpandAll(True)
            Next
        End Sub

        Private Sub CollapseAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            For Each solSet In SolvedOptionSetsFiltered
                solSet.ExpandAll(False)
            Next
        End Sub

        ''' <summary>
        ''' Setting DialogResult on a window shown as a dialog also ends it; the window's
        ''' collections stay readable after closing.
        ''' </summary>
        Private Sub Create_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            Me.DialogResult = True
            Close()
        End Sub

        ''' <summary>
        ''' Filters the option sets first and then the views within each set. A set is dropped when
        ''' it passes the option filter but has no view left.
        ''' </summary>
        Private Sub RefreshSolvedOptionSets()
            Dim filteredSolSets As New List(Of SolvedOptionSet)
            For Each solSet In SolvedOptionSets
                ' Keeps the set if any of its selection codes matches a selected selection in any
                ' group. Exit For leaves only the innermost loop, but isAdded stays True, so the
                ' outcome is the same.
                If SelOptFilterIndex = 0 Then
                    Dim isAdded As Boolean = False
                    For Each opSel In solSet.OptionSet.OptSels
                        For Each optGrp In OptGroups
                            For Each sOpSel In optGrp.OptSels
                                If sOpSel.Code = opSel.Code AndAlso sOpSel.IsSelected Then
                                    isAdded = True
                                    Exit For
                                End If
                            Next
                        Next
                    Next
                    If Not isAdded Then Continue For
                ElseIf SelOptFilterIndex = 1 Then
                    ' Keeps the set only if some checked option set has the same Code.
                    Dim osts = From ost In OptionSets Where ost.Code = solSet.OptionSet.Code And ost.IsSelected = True
                    If osts.Count < 1 Then Continue For
                End If
                ' A view survives if the master group with the same Name has a checked view of the
                ' same ViewName. For example, with views L1 and L2 in a set and only L1 checked in
                ' the master list, only a clone of L1 is kept.
                Dim filteredEvgs As New List(Of ExportedViewGroup)
                For Each evg In solSet.ExportedViewGroups
                    ' A new group is built for each original group, so the originals in
                    ' SolvedOptionSets are never altered.
                    Dim filtEvg As New ExportedViewGroup(evg.ViewType)
                    For Each ev In evg.ExportedViews
                        For Each savEvg In ViewGroups
                            If savEvg.Name = evg.Name Then
                                Dim savEvs = savEvg.ExportedViews
                                Dim selEvs = From evTmp In savEvs Where evTmp.ViewName = ev.ViewName AndAlso evTmp.IsChecked = True
                                If selEvs.Count > 0 Then
                                    filtEvg.ExportedViews.Add(ev.Clone(True))
                                End If
                            End If
                        Next
                    Next
                    ' Empty groups are discarded, so a set whose views were all filtered out fails
                    ' the check below.
                    If filtEvg.ExportedViews.Count > 0 Then
                        filteredEvgs.Add(filtEvg)
                    End If
                Next
                If filteredEvgs.Count > 0 Then
                    ' The new set shares the original OptionSet object but holds its own view
                    ' groups.
                    Dim solvedOptSet = New SolvedOptionSet
                    solvedOptSet.OptionSet = solSet.OptionSet
                    solvedOptSet.ExportedViewGroups = New ObservableCollection(Of ExportedViewGroup)(filteredEvgs)
                    filteredSolSets.Add(solvedOptSet)
                End If
            Next
            ' A new collection is assigned rather than clearing the old one, so the binding
            ' reattaches to it.
            SolvedOptionSetsFiltered = New ObservableCollection(Of SolvedOptionSet)(filteredSolSets)
        End Sub

        ''' <summary>
        ''' Reads the LotSpec XML and scans the solved set folders; this must finish before the
        ''' first refresh at Loaded.
        ''' </summary>
        Public Sub New(ByVal doc As Document)
            InitializeComponent()

            ' Plan views already in the model; an exported view whose drawing name matches one is
            ' shown disabled.
            Dim cols As New FilteredElementCollector(doc)
            cols.OfClass(GetType(ViewPlan))

            lspecfile = LotSpecDefaults.GetLotSpecXML(doc)
            diProject = LotSpecDefaults.GetProjectDir(doc)
            ' For example, with OptionSetsCategory "Sets", set "A" is looked for in
            ' <project>\Sets\A.
            diSolvedSets = New DirectoryInfo(diProject.FullName & "\" & Common.LotSpecDefaults.OptionSetsCategory)
            OptGroups = Common.LotSpecXml.GetOptGroups(lspecfile, Nothing, Nothing, True)
            Dim optSets As ObservableCollection(Of Common.Models.OptSet) = Common.LotSpecXml.GetOptSets(lspecfile)
            OptionSets = New ObservableCollection(Of Common.Models.OptSet)(optSets)

            ' Removal is deferred to a second loop because a collection cannot be changed while
            ' For Each walks it.
            Dim setsToRemove As New List(Of Common.Models.OptSet)
            For Each optSet In optSets
                Dim diOptSet As New DirectoryInfo(diSolvedSets.FullName & "\" & optSet.Code)
                If Not diOptSet.Exists Then
                    setsToRemove.Add(optSet)
                End If
            Next
            For Each st In setsToRemove
                optSets.Remove(st)
            Next

            SolvedOptionSets = New ObservableCollection(Of SolvedOptionSet)

            Dim solvedVgs As New List(Of ExportedViewGroup)

            ' Only sets whose folder existed reach this loop.
            For Each optSet In optSets
                Dim solOptSet As New SolvedOptionSet
                solOptSet.OptionSet = optSet
                Dim diOptSet As New DirectoryInfo(diSolvedSets.FullName & "\" & optSet.Code)
                ' Each solved set folder is <project>\<OptionSetsCategory>\<code>. An XML file
                ' counts only if its root is ExportedView and <DrawingFileName>.dwg sits beside
                ' it; for example, "A1" needs A1.dwg. A missing attribute or unreadable XML
                ' throws, and the Catch reports that file to the user and skips it.
                Dim viewFiles = diOptSet.GetFiles("*.xml")
                For Each vf In viewFiles
                    Try
                        Dim xDoc As XDocument = XDocument.Load(vf.FullName)
                        Dim xRoot As XElement = xDoc.Root
                        If xRoot.Name = "ExportedView" Then
                            Dim fiDwg As New FileInfo(diOptSet.FullName & "\" & _
                                xDoc.Root.Attribute("DrawingFileName").Value & ".dwg")
                            If fiDwg.Exists Then
                                Dim evw As New ExportedView(xDoc.Root)
                                evw.DrawingFilePath = fiDwg.FullName
                                evw.DrawingFileName = xDoc.Root.Attribute("DrawingFileName").Value
                                ' The collector is enumerated again for every view file, comparing
                                ' ViewPlan names with the drawing file name.
                                Dim vps = (From vpTmp As View In cols Where vpTmp.Name = evw.DrawingFileName).ToList()
                                If vps.Count > 0 Then
                                    evw.IsEnabled = False
                                End If
                                ' Within a set, views are grouped by ViewType.ToString(); that
                                ' string is also the group Name used for matching in the refresh.
                                Dim conExpVg = From evgTmp In solOptSet.ExportedViewGroups Where evgTmp.Name = evw.ViewType.ToString()
                                If conExpVg.Count > 0 Then
                                    conExpVg(0).ExportedViews.Add(evw)
                                Else
                                    Dim expVg As New ExportedViewGroup(evw.ViewType)
                                    expVg.ExportedViews.Add(evw)
                                    solOptSet.ExportedViewGroups.Add(expVg)
                                End If
                                ' The master list gets one unselected-state clone (Clone(False))
                                ' per view type and ViewName, however many sets contain that view.
                                Dim addedEvgs = From ev In solvedVgs Where ev.Name = evw.ViewType.ToString()
                                If addedEvgs.Count > 0 Then
                                    Dim addExpVg As ExportedViewGroup = addedEvgs.ElementAtOrDefault(0)
                                    Dim addedEvws = From ev In addExpVg.ExportedViews Where ev.ViewName = evw.ViewName
                                    If addedEvws.Count < 1 Then
                                        addExpVg.ExportedViews.Add(evw.Clone(False))
                                    End If
                                Else
                                    Dim addExpVg As New ExportedViewGroup(evw.ViewType)
                                    addExpVg.ExportedViews.Add(evw.Clone(False))
                                    solvedVgs.Add(addExpVg)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        MessageBox.Show(vf.FullName & vbCrLf & ex.Message)
                    End Try
                Next
                ' Added even when no valid view file was found. Its groups are then empty, and the
                ' refresh never shows it.
                SolvedOptionSets.Add(solOptSet)
            Next

            ' The query is deferred, but it orders the same group objects each time. The view
            ' lists reassigned in the loop are therefore the ones held by the list built below.
            Dim sortedSolVgs = From evgTmp In solvedVgs Order By evgTmp.Name Ascending
            For Each solVg In sortedSolVgs
                Dim expVws = From evTmp In solVg.ExportedViews Order By evTmp.ViewName Ascending
                solVg.ExportedViews = New ObservableCollection(Of ExportedView)(expVws.ToList)
            Next
            ViewGroups = New ObservableCollection(Of ExportedViewGroup)(sortedSolVgs.ToList)

            Me.DataContext = Me
        End Sub

    End Class
End Namespace
