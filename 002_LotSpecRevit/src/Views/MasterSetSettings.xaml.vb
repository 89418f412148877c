' Backs a WPF settings window that edits, for one Revit document, which export views belong to
' each option set and which DWG export setup, view template and scope box are kept as project
' settings. The constructor reads parameter lists from a throwaway plan view and sheet, then sets
' DataContext last. RefreshViewSettings must run next. It loads the master export view groups from
' the LotSpec XML file and builds a per-option-set copy of them. Click handlers and relay commands
' change check states in the master list, in the selected option set, or in every option set
' selected in the dgOptSets grid. Applying saves everything in one transaction group and reloads.
' Snapshots taken at load let the apply command enable only once a check state has changed.
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Helpers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LotSpec.Common
Imports System.Xml.Linq
Imports System.IO
Imports LotSpec.Common.Models
Imports System.Collections.Generic

Namespace Views
Public Class MasterSetSettings
    ''' <summary>
    ''' Path of the LotSpec XML file found for the document in the constructor; RefreshViewSettings
    ''' loads it again on every refresh, so the file must still exist at that point.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Revit document that every collector, transaction and saved project setting in this window
    ''' works on; it is set once in the constructor.
    ''' </summary>
    Private doc As Document
    ''' <summary>
    ''' Flat snapshot of every option-set view check state, taken at the end of RefreshViewSettings;
    ''' the apply command compares the current states against it to see whether anything changed.
    ''' </summary>
    Private optSetBaseline As List(Of Boolean?)

    ''' <summary>
    ''' Each dependency property below is read through GetValue, which returns Object, so every
    ''' getter depends on an implicit conversion to the declared type.
    ''' </summary>
    Public Shared ReadOnly IsProjectInfoEditableProperty As DependencyProperty = DependencyProperty.Register("IsProjectInfoEditable", GetType(Boolean), GetType(MasterSetSettings))
    Public Property IsProjectInfoEditable() As Boolean
        Get
            Return GetValue(IsProjectInfoEditableProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsProjectInfoEditableProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewTemplatesProperty As DependencyProperty = DependencyProperty.Register("ViewTemplates", GetType(ObservableCollection(Of Models.ViewModel)), GetType(MasterSetSettings))
    Public Property ViewTemplates As ObservableCollection(Of Models.ViewModel)
        Get
            Return GetValue(ViewTemplatesProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ViewModel))
            SetValue(ViewTemplatesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelViewTemplateProperty As DependencyProperty = DependencyProperty.Register("SelViewTemplate", GetType(Models.ViewModel), GetType(MasterSetSettings))
    Public Property SelViewTemplate As Models.ViewModel
        Get
            Return GetValue(SelViewTemplateProperty)
        End Get
        Set(ByVal value As Models.ViewModel)
            SetValue(SelViewTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ScopeBoxTemplatesProperty As DependencyProperty = DependencyProperty.Register("ScopeBoxTemplates", GetType(ObservableCollection(Of Models.ElementModel)), GetType(MasterSetSettings))
    Public Property ScopeBoxTemplates As ObservableCollection(Of Models.ElementModel)
        Get
            Return GetValue(ScopeBoxTemplatesProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ElementModel))
            SetValue(ScopeBoxTemplatesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelScopeBoxTemplateProperty As DependencyProperty = DependencyProperty.Register("SelScopeBoxTemplate", GetType(Models.ElementModel), GetType(MasterSetSettings))
    Public Property SelScopeBoxTemplate As Models.ElementModel
        Get
            Return GetValue(SelScopeBoxTemplateProperty)
        End Get
        Set(ByVal value As Models.ElementModel)
            SetValue(SelScopeBoxTemplateProperty, value)
        End Set
    End Property


    Public Shared ReadOnly ViewTextParametersProperty As DependencyProperty = DependencyProperty.Register("ViewTextParameters", GetType(ObservableCollection(Of Parameter)), GetType(MasterSetSettings))
    Public Property ViewTextParameters As ObservableCollection(Of Parameter)
        Get
            Return GetValue(ViewTextParametersProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Parameter))
            SetValue(ViewTextParametersProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewYesNoParametersProperty As DependencyProperty = DependencyProperty.Register("ViewYesNoParameters", GetType(ObservableCollection(Of Parameter)), GetType(MasterSetSettings))
    Public Property ViewYesNoParameters As ObservableCollection(Of Parameter)
        Get
            Return GetValue(ViewYesNoParametersProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Parameter))
            SetValue(ViewYesNoParametersProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LevelsProperty As DependencyProperty = DependencyProperty.Register("Levels", GetType(ObservableCollection(Of Level)), GetType(MasterSetSettings))
    Public Property Levels As ObservableCollection(Of Level)
        Get
            Return GetValue(LevelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Level))
            SetValue(LevelsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportDwgSetupsProperty As DependencyProperty = DependencyProperty.Register("ExportDwgSetups", GetType(ObservableCollection(Of Models.ExportDwgSetupModel)), GetType(MasterSetSettings))
    Public Property ExportDwgSetups As ObservableCollection(Of Models.ExportDwgSetupModel)
        Get
            Return GetValue(ExportDwgSetupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ExportDwgSetupModel))
            SetValue(ExportDwgSetupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelExportDwgSetupProperty As DependencyProperty = DependencyProperty.Register("SelExportDwgSetup", GetType(Models.ExportDwgSetupModel), GetType(MasterSetSettings))
    Public Property SelExportDwgSetup As Models.ExportDwgSetupModel
        Get
            Return GetValue(SelExportDwgSetupProperty)
        End Get
        Set(ByVal value As Models.ExportDwgSetupModel)
            SetValue(SelExportDwgSetupProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled by the same call that fills ExportViewGroups and never edited afterwards, so it holds
    ''' the master check states as loaded and is the baseline the apply command compares against
    ''' position by position.
    ''' </summary>
    Public Shared ReadOnly OriginalExportViewGroupsProperty As DependencyProperty = DependencyProperty.Register("OriginalxportViewGroups", GetType(ObservableCollection(Of Models.ViewGroup)), GetType(MasterSetSettings))
    Public Property OriginalExportViewGroups As ObservableCollection(Of Models.ViewGroup)
        Get
            Return GetValue(OriginalExportViewGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ViewGroup))
            SetValue(OriginalExportViewGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExportViewGroupsProperty As DependencyProperty = DependencyProperty.Register("ExportViewGroups", GetType(ObservableCollection(Of Models.ViewGroup)), GetType(MasterSetSettings))
    Public Property ExportViewGroups As ObservableCollection(Of Models.ViewGroup)
        Get
            Return GetValue(ExportViewGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ViewGroup))
            SetValue(ExportViewGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' One entry per option set in the LotSpec file, each with its own copy of the export view
    ''' groups and its own check states.
    ''' </summary>
    Public Shared ReadOnly OptionSetSettingsProperty As DependencyProperty = DependencyProperty.Register("OptionSetSettings", GetType(ObservableCollection(Of Models.OptSetSettings)), GetType(MasterSetSettings))
    Public Property OptionSetSettings As ObservableCollection(Of Models.OptSetSettings)
        Get
            Return GetValue(OptionSetSettingsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.OptSetSettings))
            SetValue(OptionSetSettingsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOptSetProperty As DependencyProperty = DependencyProperty.Register("SelOptSet", GetType(Models.OptSetSettings), GetType(MasterSetSettings))
    Public Property SelOptSet As Models.OptSetSettings
        Get
            Return GetValue(SelOptSetProperty)
        End Get
        Set(ByVal value As Models.OptSetSettings)
            SetValue(SelOptSetProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Merged view of the option sets selected in dgOptSets; it is rebuilt on every selection
    ''' change and stays empty when fewer than two are selected.
    ''' </summary>
    Public Shared MultiSelOptSetExportViewGroupsProperty As DependencyProperty = DependencyProperty.Register("MultiSelOptSetExportViewGroups", GetType(ObservableCollection(Of Models.ViewGroup)), GetType(MasterSetSettings))
    Public Property MultiSelOptSetExportViewGroups As ObservableCollection(Of Models.ViewGroup)
        Get
            Return GetValue(MultiSelOptSetExportViewGroupsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.ViewGroup))
            SetValue(MultiSelOptSetExportViewGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MasterSetViewMapsProperty As DependencyProperty = DependencyProperty.Register("MasterSetViewMaps", GetType(ObservableCollection(Of Models.MasterSetViewMap)), GetType(MasterSetSettings))
    Public Property MasterSetViewMaps As ObservableCollection(Of Models.MasterSetViewMap)
        Get
            Return GetValue(MasterSetViewMapsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of Models.MasterSetViewMap))
            SetValue(MasterSetViewMapsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Carries the source view, source sheet and target parameter lists gathered in the
    ''' constructor; each new map added by AddMasterSetViewMap_Click is built from it.
    ''' </summary>
    Public Shared ReadOnly MasterSetViewMapTemplateProperty As DependencyProperty = DependencyProperty.Register("MasterSetViewMapTemplate", GetType(Models.MasterSetViewMap), GetType(MasterSetSettings))
    Public Property MasterSetViewMapTemplate As Models.MasterSetViewMap
        Get
            Return GetValue(MasterSetViewMapTemplateProperty)
        End Get
        Set(ByVal value As Models.MasterSetViewMap)
            SetValue(MasterSetViewMapTemplateProperty, value)
        End Set
    End Property

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' Clearing DataContext when the window closes detaches every binding from this window's
        ' collections.
        DataContext = Nothing
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs when a master export view checkbox is clicked. Only a check is tested; unchecking never
    ''' touches the disk.
    ''' </summary>
    Private Sub ExportView_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = sender
        Dim vm As Models.ViewModel = cb.DataContext
        If vm.IsChecked Then
            ' Builds a temp file path from a new GUID with the view name appended directly. A view
            ' name holding characters that are not allowed in a file name makes File.Create throw.
            ' For example, "A/B" points into a folder that does not exist.
            Dim fullName As String = Path.GetTempPath() & Guid.NewGuid().ToString() & vm.View.Name
            Try
                ' The empty Using creates the file and closes it at once, so the Delete that
                ' follows can remove it. The file exists only to prove that the name can be
                ' written to disk.
                Using fs As IO.FileStream = File.Create(fullName)
                End Using
                File.Delete(fullName)
            Catch ex As Exception
                MessageBox.Show("Export view name can't contain any of the following charecters for export: \ / : * ? "" < > |" + vbNewLine + vbNewLine + "Please rename view to allow export.", "Invlaid Export View Name", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Reverting the checkbox here keeps the bound view model unchecked, so a view
                ' whose name cannot be used for export is never saved as an export view.
                cb.IsChecked = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets one view's state in every option set selected in the grid, matched by element id, and
    ''' keeps each group's checkbox in line with its views.
    ''' </summary>
    Private Sub CheckSelOptSetsExportView(check As Boolean, vmSel As Models.ViewModel)
        For Each os As Models.OptSetSettings In dgOptSets.SelectedItems
            Dim finishedSearch As Boolean = False
            For Each vg As Models.ViewGroup In os.ExportViewGroups
                For Each vm As Models.ViewModel In vg.Views
                    ' Matches by integer element id rather than by object, because each option set
                    ' holds its own ViewModel copies of the same Revit views.
                    If vm.View.Id.IntegerValue = vmSel.View.Id.IntegerValue Then
                        vm.IsChecked = check
                        If check Then
                            ' Just after one view is set to True this count is at least one, so
                            ' checking a view always turns its group on.
                            Dim vmsChecked = vg.Views.Where(Function(vmTmp) vmTmp.IsChecked = True)
                            If vmsChecked.Count > 0 Then
                                vg.IsChecked = True
                            End If
                        Else
                            ' A group is turned off only when no view in it is left checked. For
                            ' example, in a group of 3 with only one view checked, unchecking that
                            ' view leaves 3 unchecked, which equals Views.Count, so the group goes
                            ' off.
                            Dim vmsUnchecked = vg.Views.Where(Function(vmTmp) vmTmp.IsChecked = False)
                            If vmsUnchecked.Count = vg.Views.Count Then
                                vg.IsChecked = False
                            End If
                        End If
                        finishedSearch = True
                        ' Leaves the view loop of this group once the matching view has been
                        ' handled; the search then goes on with the next group.
                        Exit For
                    End If
                    If finishedSearch Then
                        Exit For
                    End If
                Next
            Next
        Next
    End Sub

    Private Sub CheckAllSelOptSetsExportViews_Click(sender As Object, e As RoutedEventArgs)
        CheckAllSelOptSetsExportViews(True)
    End Sub

    Private Sub UncheckAllSelOptSetsExportViews_Click(sender As Object, e As RoutedEventArgs)
        CheckAllSelOptSetsExportViews(False)
    End Sub

    ''' <summary>
    ''' Sets every view and every group in all option sets selected in the grid to the same state,
    ''' with no check of view names.
    ''' </summary>
    Private Sub CheckAllSelOptSetsExportViews(check As Boolean)
        For Each os As Models.OptSetSettings In dgOptSets.SelectedItems
            For Each vg As Models.ViewGroup In os.ExportViewGroups
                For Each vm As Models.ViewModel In vg.Views
                    vm.IsChecked = check
                Next
                vg.IsChecked = check
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the export view groups and the chosen DWG setup, view template and scope box into the
    ''' document. With ShowErrors set, Revit failures raised during the save are collected in a
    ''' fresh solve log and shown afterwards.
    ''' </summary>
    Public Sub SaveViewSettings(ShowErrors As Boolean)

        If ShowErrors Then
            ' These two flags are read by the application while the transactions run, so they must
            ' be set before the group starts.
            ExtApp.thisApp.RollBackFailures = True
            ExtApp.thisApp.sl = New Models.SolveLog(SolveRequest.None)
        End If
        Try
        ' A transaction group lets the separate saves below be merged into one undo step by
        ' Assimilate.
        Using tg As New TransactionGroup(doc, "Save View Settings")
            tg.Start()
            'save and export view groups
            SaveViewGroups(doc, ViewGroupType.ExportViews, ExportViewGroups.ToList(), OptionSetSettings.ToList())
            'save export dwg setup
            Dim EDSid As ElementId = Nothing
            ' The blank first entry in ExportDwgSetups carries no settings element, so choosing it
            ' passes Nothing as the id.
            If SelExportDwgSetup.ExportDWGSettings IsNot Nothing Then
                EDSid = SelExportDwgSetup.ExportDWGSettings.Id
            End If
            SaveElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema(), EDSid)
            'save view template
            Dim vtId As ElementId = Nothing
            ' SelViewTemplate and SelScopeBoxTemplate must be set before this is called; with no
            ' element behind them, Nothing is saved for that setting.
            If SelViewTemplate.View IsNot Nothing Then
                vtId = SelViewTemplate.View.Id
                SaveElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema(), vtId)
            Else
                SaveElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema(), Nothing)
            End If
            'save scope box
            Dim sbId As ElementId = Nothing
            If SelScopeBoxTemplate.Element IsNot Nothing Then
                sbId = SelScopeBoxTemplate.Element.Id
                SaveElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema(), sbId)
            Else
                SaveElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema(), Nothing)
            End If
            tg.Assimilate()
        End Using
        Catch When ShowErrors
            ExtApp.thisApp.RollBackFailures = False
            ExtApp.thisApp.sl = Nothing
            Throw
        End Try

        ' On success, the failure routing is turned off and the log cleared here, after the group
        ' is done. Duplicates are removed first so each failure is listed once.
        If ShowErrors Then
            ExtApp.thisApp.RollBackFailures = False
            If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                RemoveDuplicateFailureMessages()
                Dim view As New Views.FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                view.ShowDialog()
            End If
            ExtApp.thisApp.sl = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Reloads the LotSpec XML and the document's views, then rebuilds the master export groups,
    ''' the per-option-set groups, both change-tracking snapshots and the DWG setup list. It is
    ''' called after construction and again after each apply.
    ''' </summary>
    Public Sub RefreshViewSettings()

        Dim lspecDoc As XDocument = XDocument.Load(lspecFile)

        Dim solveViewModels As List(Of Models.ViewModel) = GetSolveViews(doc, True)
        Dim exportViewModels As List(Of Models.ViewModel) = GetExportViews(doc, True)
        ' Built by a separate, identical call so the baseline holds its own objects; edits made
        ' through ExportViewGroups do not reach it.
        OriginalExportViewGroups = New ObservableCollection(Of Models.ViewGroup)(GetViewGroups(lspecDoc, doc, ViewGroupType.ExportViews, exportViewModels, solveViewModels, True))
        ExportViewGroups = New ObservableCollection(Of Models.ViewGroup)(GetViewGroups(lspecDoc, doc, ViewGroupType.ExportViews, exportViewModels, solveViewModels, True))

        OptionSetSettings = New ObservableCollection(Of Models.OptSetSettings)
        For Each ost In GetOptSets(lspecDoc)
            Dim oss As New Models.OptSetSettings(ost)
            For Each ExportVg In ExportViewGroups
                ' A master group with no checked views is left out of every option set. Only views
                ' checked in the master list are copied, so each option set gets the same groups
                ' and views in the same order.
                Dim exportChecked = ExportVg.Views.Where(Function(vmTmp) vmTmp.IsChecked.GetValueOrDefault())
                If exportChecked.Count < 1 Then
                    Continue For
                End If
                ' The new group is built from the first checked view of the master group.
                Dim vg As New Models.ViewGroup(exportChecked(0).View)
                For Each v In ExportVg.Views
                    If v.IsChecked.GetValueOrDefault() Then
                        Dim newv As New Models.ViewModel(v.View)
                        vg.Views.Add(newv)
                        ' A copied view starts checked for this option set only when the master
                        ' view's ExportOptionSets holds an entry with the same Code. For example,
                        ' a view whose list holds only code "B" is unchecked under option set "A"
                        ' and checked under "B".
                        Dim exportOstChecked = v.ExportOptionSets.Where(Function(ostTmp) ostTmp.Code = ost.Code)
                        If exportOstChecked.Count > 0 Then
                            newv.IsChecked = True
                        End If
                    End If
                Next
                ' The group is checked when at least one of its copied views is checked, which
                ' matches the rule CheckSelOptSetsExportView keeps.
                If vg.Views.Where(Function(vmTmp) vmTmp.IsChecked.GetValueOrDefault()).ToList().Count > 0 Then
                    vg.IsChecked = True
                End If
                oss.ExportViewGroups.Add(vg)
            Next
            OptionSetSettings.Add(oss)
        Next
        If OptionSetSettings.Count > 0 Then
            SelOptSet = OptionSetSettings(0)
        End If
        ' Taken after every option set is built, so the apply command starts disabled until a
        ' state differs from this load.
        optSetBaseline = GetOptSetCheckStates()

        'get all export dwg setups
        Dim exportDwgSetupFilter As New ElementClassFilter(GetType(ExportDWGSettings))
        ' The filter is applied with WherePasses and the result kept, so only ExportDWGSettings
        ' elements are enumerated.
        Dim exportDwgSetupColl As New FilteredElementCollector(doc)
        exportDwgSetupColl = exportDwgSetupColl.WherePasses(exportDwgSetupFilter)
        ExportDwgSetups.Clear()
        ' A blank entry with no settings element comes first and is selected by default. It stands
        ' for no DWG setup and is also what stays selected when the saved one cannot be matched.
        ExportDwgSetups.Add(New Models.ExportDwgSetupModel(Nothing))
        SelExportDwgSetup = ExportDwgSetups(0)
        For Each setup As ExportDWGSettings In exportDwgSetupColl
            ExportDwgSetups.Add(New Models.ExportDwgSetupModel(setup))
        Next
        'select also the one from settings
        Dim eds As ElementId = GetElemIdProjectSetting(doc, MySchemas.ExportDWGSettingsSchema)
        If eds IsNot Nothing Then
            Dim edsElem As Element = doc.GetElement(eds)
            Try
                ' Matches the saved setup by name. If no entry has that name, or the saved id no
                ' longer resolves to an element, the exception is swallowed and the blank entry
                ' stays selected.
                SelExportDwgSetup = (From edsTmp As Models.ExportDwgSetupModel In ExportDwgSetups Where edsTmp.Name = edsElem.Name).ToList()(0)
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub AddMasterSetViewMap_Click(sender As Object, e As RoutedEventArgs)
        ' Each new map is built from the template, so it gets the parameter lists collected in the
        ' constructor.
        MasterSetViewMaps.Add(New Models.MasterSetViewMap(MasterSetViewMapTemplate))
    End Sub

    Private Sub ExportViewGroup_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = sender
        Dim vg As Models.ViewGroup = cb.DataContext
        vg.CheckAllViews(vg.IsChecked, False)
    End Sub

    Private Sub CheckAllExportViews_Click(sender As Object, e As RoutedEventArgs)
        ' Turns every master group on, then tests each view name the same way ExportView_Click
        ' does. A view that fails stays unchecked and shows its own message naming the view, so
        ' one message can appear per bad view.
        For Each vg As Models.ViewGroup In ExportViewGroups
            vg.IsChecked = True
            For Each vm As Models.ViewModel In vg.Views
                Dim fullName As String = Path.GetTempPath() & Guid.NewGuid().ToString() & vm.View.Name
                Try
                    Using fs As IO.FileStream = File.Create(fullName)
                    End Using
                    File.Delete(fullName)
                    vm.IsChecked = True
                Catch ex As Exception
                    MessageBox.Show("Invalid Export View name '" + vm.View.Name + "'" + vbNewLine + vbNewLine + "View name can't contain any of the following charecters for export: \ / : * ? "" < > |" + vbNewLine + vbNewLine + "Please rename view to allow export.", "Invlaid Export View Name", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    vm.IsChecked = False
                End Try
            Next
        Next
    End Sub

    Private Sub UncheckAllExportViews_Click(sender As Object, e As RoutedEventArgs)
        For Each vg As Models.ViewGroup In ExportViewGroups
            vg.IsChecked = False
            vg.CheckAllViews(False, False)
        Next
    End Sub

    ''' <summary>
    ''' Each read returns a new RelayCommand bound to this window's methods; the same holds for
    ''' every command property below.
    ''' </summary>
    Public ReadOnly Property ApplyViewSettingChangesCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ApplyViewSettingChangesCommand_Execute, AddressOf ApplyViewSettingChangesCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Enabled as soon as any master view state differs from the loaded baseline at the same group
    ''' and view position. This relies on both collections coming from the same GetViewGroups call
    ''' in RefreshViewSettings. A Nothing on either side makes the comparison Nothing, which If
    ''' treats as False, so that pair counts as unchanged.
    ''' </summary>
    Private Function ApplyViewSettingChangesCommand_CanExecute(obj As Object) As Boolean
        For i = 0 To ExportViewGroups.Count - 1
            For j = 0 To ExportViewGroups(i).Views.Count - 1
                If ExportViewGroups(i).Views(j).IsChecked <> OriginalExportViewGroups(i).Views(j).IsChecked Then
                    Return True
                End If
            Next
        Next
        ' SequenceEqual compares the flattened option-set states by position. Unlike the loop
        ' above, it counts Nothing against True or False as a difference. Before the first refresh
        ' the baseline is Nothing, so only the master comparison applies.
        If optSetBaseline IsNot Nothing AndAlso Not optSetBaseline.SequenceEqual(GetOptSetCheckStates()) Then Return True
        Return False
    End Function

    Private Function GetOptSetCheckStates() As List(Of Boolean?)
        ' Flattens states in option-set, group, view order, so two snapshots line up only while
        ' the option sets keep the same shape.
        Return (From os In OptionSetSettings From vg In os.ExportViewGroups From vm In vg.Views Select vm.IsChecked).ToList()
    End Function

    ''' <summary>
    ''' Saves with failure reporting turned on, then reloads. The reload replaces the baselines, so
    ''' the command disables again until the next edit.
    ''' </summary>
    Private Sub ApplyViewSettingChangesCommand_Execute(obj As Object)
        SaveViewSettings(True)
        RefreshViewSettings()
    End Sub

    Public ReadOnly Property CheckSelOptSetsExportViewCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckSelOptSetsExportViewCommand_Execute, AddressOf CheckSelOptSetsExportViewCommand_CanExecute)
        End Get
    End Property

    Private Function CheckSelOptSetsExportViewCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CheckSelOptSetsExportViewCommand_Execute(obj As Object)
        ' The command parameter is passed on as the view model to match in the selected option
        ' sets.
        CheckSelOptSetsExportView(True, obj)
    End Sub

    Public ReadOnly Property UncheckSelOptSetsExportViewCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckSelOptSetsExportViewCommand_Execute, AddressOf UncheckSelOptSetsExportViewCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckSelOptSetsExportViewCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckSelOptSetsExportViewCommand_Execute(obj As Object)
        CheckSelOptSetsExportView(False, obj)
    End Sub

    Public ReadOnly Property CheckAllOptSetExportViewsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllOptSetExportViewsCommand_Execute, AddressOf CheckAllOptSetExportViewsCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllOptSetExportViewsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CheckAllOptSetExportViewsCommand_Execute(obj As Object)
        ' Works only on SelOptSet, the option set shown singly, and not on the other option sets
        ' selected in the grid.
        For Each ovm As Models.ViewGroup In SelOptSet.ExportViewGroups
            ovm.IsChecked = True
            ovm.CheckAllViews(True, False)
        Next
    End Sub

    Public ReadOnly Property UncheckAllOptSetExportViewsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllOptSetExportViewsCommand_Execute, AddressOf UncheckAllOptSetExportViewsCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllOptSetExportViewsCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckAllOptSetExportViewsCommand_Execute(obj As Object)
        For Each ovm As Models.ViewGroup In SelOptSet.ExportViewGroups
            ovm.IsChecked = False
            ovm.CheckAllViews(False, False)
        Next
    End Sub

    Public ReadOnly Property ViewGroupClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ViewGroupClickCommand_Execute, AddressOf ViewGroupClickCommand_CanExecute)
        End Get
    End Property

    Private Function ViewGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub ViewGroupClickCommand_Execute(vg As Models.ViewGroup)
        vg.CheckAllViews(vg.IsChecked, False)
    End Sub

    Public ReadOnly Property MultiExportViewClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf MultiExportViewClickCommand_Execute, AddressOf MultiExportViewClickCommand_CanExecute)
        End Get
    End Property

    Private Function MultiExportViewClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Handles clicks in the merged multi-selection list, where the parameter is either a group or
    ''' a single view.
    ''' </summary>
    Private Sub MultiExportViewClickCommand_Execute(obj As Object)
        If TypeOf obj Is Models.ViewGroup Then
            Dim vg As Models.ViewGroup = obj
            For Each ovm As Models.ViewModel In vg.Views
                ' Copies the merged group's new state onto its own views first, so the merged list
                ' itself stays consistent.
                ovm.IsChecked = vg.IsChecked
            Next
            For Each os As Models.OptSetSettings In dgOptSets.SelectedItems
                For Each ovg As Models.ViewGroup In os.ExportViewGroups
                    ' Groups are matched across option sets by name. Each matching group and all
                    ' its views take the merged group's state.
                    If ovg.Name = vg.Name Then
                        ovg.IsChecked = vg.IsChecked
                        For Each ovm As Models.ViewModel In ovg.Views
                            ovm.IsChecked = vg.IsChecked
                        Next
                    End If
                Next
            Next
        ElseIf TypeOf obj Is Models.ViewModel Then
            Dim vm As Models.ViewModel = obj
            For Each os As Models.OptSetSettings In dgOptSets.SelectedItems
                For Each ovg As Models.ViewGroup In os.ExportViewGroups
                    For Each ovm As Models.ViewModel In ovg.Views
                        ' A single view is matched by ViewId across every group of every selected
                        ' option set.
                        If ovm.ViewId = vm.ViewId Then
                            ovm.IsChecked = vm.IsChecked 'set for selected optset export views
                        End If
                    Next
                Next
            Next
        End If
    End Sub

    Public ReadOnly Property RemoveMasterSetViewMapCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveMasterSetViewMapCommand_Execute, AddressOf RemoveMasterSetViewMapCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveMasterSetViewMapCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub RemoveMasterSetViewMapCommand_Execute(msvm As Models.MasterSetViewMap)
        MasterSetViewMaps.Remove(msvm)
    End Sub

    ''' <summary>
    ''' Builds the window for one document. The document must contain at least one level, because a
    ''' throwaway floor plan is created on the first level found.
    ''' </summary>
    Public Sub New(_doc As Document)

        InitializeComponent()
        doc = _doc
        lspecFile = GetLotSpecXML(doc)

        'intialize vars
        IsProjectInfoEditable = True
        ViewTextParameters = New ObservableCollection(Of Parameter)
        ViewYesNoParameters = New ObservableCollection(Of Parameter)
        Levels = New ObservableCollection(Of Level)
        ExportViewGroups = New ObservableCollection(Of Models.ViewGroup)
        ExportDwgSetups = New ObservableCollection(Of Models.ExportDwgSetupModel)
        MasterSetViewMaps = New ObservableCollection(Of Models.MasterSetViewMap)
        MasterSetViewMapTemplate = New Models.MasterSetViewMap(Nothing)
        'create a temp plan view and sheet to make sure any current or new parameters get added to the list
        Using t As New Transaction(doc, "temp")
            t.Start()
            'create temp views
            Dim levCol As New FilteredElementCollector(doc)
            ' These filter calls narrow levCol itself, so their return value is not needed;
            ' levCol(0) is then the first level.
            levCol.WhereElementIsNotElementType.OfClass(GetType(Level))
            ' The plan view and the sheet below exist only to read their parameters. The RollBack
            ' at the end of this transaction removes them again, so the document is left
            ' unchanged.
            Dim newView As ViewPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), levCol(0).Id)
            For Each param As Parameter In newView.GetOrderedParameters()
                ' Source lists take every parameter that has a storage type, read-only ones
                ' included; target parameters below are filtered more tightly.
                If param.StorageType <> StorageType.None Then
                    MasterSetViewMapTemplate.SourceViewParameters.Add(New Models.ParameterModel(param))
                End If
            Next
            ' Sorting builds a new collection and replaces the old one, so each list is in name
            ' order before any binding reads it.
            MasterSetViewMapTemplate.SourceViewParameters = New ObservableCollection(Of Models.ParameterModel)(MasterSetViewMapTemplate.SourceViewParameters.OrderBy(Function(pm As Models.ParameterModel) pm.Name))
            ' InvalidElementId creates the sheet without a title block.
            Dim newSheet As ViewSheet = ViewSheet.Create(doc, ElementId.InvalidElementId)
            For Each param As Parameter In newSheet.GetOrderedParameters()
                If param.StorageType <> StorageType.None Then
                    MasterSetViewMapTemplate.SourceSheetParameters.Add(New Models.ParameterModel(param))
                End If
            Next
            MasterSetViewMapTemplate.SourceSheetParameters = New ObservableCollection(Of Models.ParameterModel)(MasterSetViewMapTemplate.SourceSheetParameters.OrderBy(Function(pm As Models.ParameterModel) pm.Name))
            t.RollBack()
        End Using

        ' A second throwaway view is made in its own rolled-back transaction to gather the target
        ' parameters.
        Using t As New Transaction(doc, "temp")
            t.Start()
            'create temp views
            Dim levCol As New FilteredElementCollector(doc)
            levCol.WhereElementIsNotElementType.OfClass(GetType(Level))
            Dim newView As ViewPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), levCol(0).Id)
            For Each param As Parameter In newView.GetOrderedParameters()
                ' Targets must be writable and stored as Double, Integer or String, since they are
                ' meant to receive values.
                If Not param.IsReadOnly Then
                    If param.StorageType = StorageType.Double OrElse param.StorageType = StorageType.Integer OrElse param.StorageType = StorageType.String Then
                        ' Only these four built-in ids are dropped from the targets.
                        If param.Id.IntegerValue = (-1005112) OrElse param.Id.IntegerValue = (-1005150) OrElse param.Id.IntegerValue = (-1005152) OrElse param.Id.IntegerValue = (-1005151) Then
                            'skipped revit view params relating to scale, scope box, and associated level
                        Else
                            MasterSetViewMapTemplate.TargetParameters.Add(New Models.ParameterModel(param))
                        End If
                    End If
                End If
            Next
            MasterSetViewMapTemplate.TargetParameters = New ObservableCollection(Of Models.ParameterModel)(MasterSetViewMapTemplate.TargetParameters.OrderBy(Function(pm As Models.ParameterModel) pm.Name))
            t.RollBack()
        End Using

        ' Both lists start empty here; nothing in this class fills them.
        ViewTemplates = New ObservableCollection(Of Models.ViewModel)
        ScopeBoxTemplates = New ObservableCollection(Of Models.ElementModel)

        ' Set last, so every binding first sees the collections and template already filled in
        ' above.
        DataContext = Me
    End Sub

    ''' <summary>
    ''' Rebuilds the merged list for a multi-selection. Values the selected option sets share show
    ''' as they are, and values that differ become Nothing, which a three-state checkbox shows as
    ''' indeterminate.
    ''' </summary>
    Private Sub dgOptSets_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
        MultiSelOptSetExportViewGroups = New ObservableCollection(Of Models.ViewGroup)
        If dgOptSets.SelectedItems.Count < 2 Then
            Return
        End If
        'populated from first selected CheckStates from every multi selected optset
        Dim firstos As Models.OptSetSettings = dgOptSets.SelectedItems(0)
        ' The first selected option set supplies the structure and starting states. The copies are
        ' new objects, so editing the merged list never changes an option set directly.
        For Each vg As Models.ViewGroup In firstos.ExportViewGroups
            If vg.Views.Count < 1 Then
                Continue For
            End If
            Dim newvg As New Models.ViewGroup(vg.Views(0).View)
            newvg.IsChecked = vg.IsChecked
            For Each vm As Models.ViewModel In vg.Views
                Dim newvm As New Models.ViewModel(vm.View)
                newvm.IsChecked = vm.IsChecked
                newvg.Views.Add(newvm)
            Next
            MultiSelOptSetExportViewGroups.Add(newvg)
        Next
        'go through remaining selected optsets and fix any mismatches (null checkstate)
        For i As Integer = 1 To dgOptSets.SelectedItems.Count - 1
            Dim os As Models.OptSetSettings = dgOptSets.SelectedItems(i)
            For vgIdx As Integer = 0 To os.ExportViewGroups.Count - 1
                ' Groups and views are paired by position. This holds because RefreshViewSettings
                ' gives every option set the same groups and views in the same order.
                Dim multiVg As Models.ViewGroup = MultiSelOptSetExportViewGroups(vgIdx)
                Dim osVg As Models.ViewGroup = os.ExportViewGroups(vgIdx)
                ' Once an entry is Nothing, the comparison with it is also Nothing and If treats
                ' it as False, so the entry stays Nothing. For example, if a view is checked in
                ' the first two selected option sets but unchecked in the third, the merged view
                ' ends as Nothing.
                If multiVg.IsChecked <> osVg.IsChecked Then
                    multiVg.IsChecked = Nothing
                End If
                For vmIdx As Integer = 0 To osVg.Views.Count - 1
                    Dim multiVm As Models.ViewModel = multiVg.Views(vmIdx)
                    Dim osVm As Models.ViewModel = osVg.Views(vmIdx)
                    If multiVm.IsChecked <> osVm.IsChecked Then
                        multiVm.IsChecked = Nothing
                    End If
                Next
            Next
        Next
    End Sub
End Class
End Namespace
