' Backs a WPF settings window for a Revit document. It exposes the window's state as dependency
' properties, sets itself as its own DataContext, and supplies RelayCommands that the XAML binds
' to. Project files and solve routines live in the XML settings file at lspecFile. Each add, edit,
' delete, enable or disable writes through SettingTools and then rereads the whole list with a
' Refresh method. Solve view groups and the primary solve view live in the document:
' RefreshViewSettings loads them and SaveViewSettings writes them back inside one transaction
' group. The constructor must run first, because it sets doc and lspecFile, which the load, save
' and edit methods use.
Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports Autodesk.Revit.DB
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Namespace Views
Partial Public Class Settings
    Inherits Window

    ''' <summary>
    ''' Path of the settings XML, filled in by the constructor from the document. Every SettingTools
    ''' call on project files and solve routines reads or writes this file. The X-RAY browse falls
    ''' back to its folder, and each EditProjectFile and EditSolveRoutine window is given the same
    ''' path before it is shown.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Revit document being edited. The level lookup, view creation, transaction group and view
    ''' group saves all run against it, and it is handed to every EditSolveRoutine window.
    ''' </summary>
    Private doc As Document

#Region "Dependency Properties"

    ''' <summary>
    ''' Each property in these regions is a WPF dependency property owned by Settings, with a plain
    ''' CLR wrapper. XAML bindings go through GetValue and SetValue directly, so any code placed in
    ''' a wrapper would be skipped by bindings. The only reaction to a change is the metadata
    ''' callback on PrimarySolveView.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
        "ErrorMessage", GetType(String), GetType(Settings))
    Public Property ErrorMessage As String
        Get
            Return CStr(GetValue(ErrorMessageProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Starts True in the constructor, and no code in this window sets it to anything else.
    ''' </summary>
    Public Shared ReadOnly IsProjectInfoEditableProperty As DependencyProperty = DependencyProperty.Register(
        "IsProjectInfoEditable", GetType(Boolean), GetType(Settings))
    Public Property IsProjectInfoEditable As Boolean
        Get
            Return CBool(GetValue(IsProjectInfoEditableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsProjectInfoEditableProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds a folder path chosen through DispatchQueue_Click; it keeps its value when the folder
    ''' dialog is cancelled.
    ''' </summary>
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register(
        "DispatchQueue", GetType(String), GetType(Settings))
    Public Property DispatchQueue As String
        Get
            Return CStr(GetValue(DispatchQueueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Starts as a fresh instance in the constructor. XrayDatabase_Click reads and writes its
    ''' XrayDatabase member directly, so it must not be Nothing when that button is used.
    ''' </summary>
    Public Shared ReadOnly ProjectSettingsProperty As DependencyProperty = DependencyProperty.Register(
        "ProjectSettings", GetType(ProjectSettings), GetType(Settings))
    Public Property ProjectSettings As ProjectSettings
        Get
            Return CType(GetValue(ProjectSettingsProperty), ProjectSettings)
        End Get
        Set(ByVal value As ProjectSettings)
            SetValue(ProjectSettingsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewTextParametersProperty As DependencyProperty = DependencyProperty.Register(
        "ViewTextParameters", GetType(ObservableCollection(Of Parameter)), GetType(Settings))
    Public Property ViewTextParameters As ObservableCollection(Of Parameter)
        Get
            Return CType(GetValue(ViewTextParametersProperty), ObservableCollection(Of Parameter))
        End Get
        Set(ByVal value As ObservableCollection(Of Parameter))
            SetValue(ViewTextParametersProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewYesNoParametersProperty As DependencyProperty = DependencyProperty.Register(
        "ViewYesNoParameters", GetType(ObservableCollection(Of Parameter)), GetType(Settings))
    Public Property ViewYesNoParameters As ObservableCollection(Of Parameter)
        Get
            Return CType(GetValue(ViewYesNoParametersProperty), ObservableCollection(Of Parameter))
        End Get
        Set(ByVal value As ObservableCollection(Of Parameter))
            SetValue(ViewYesNoParametersProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TextNoteTypesProperty As DependencyProperty = DependencyProperty.Register(
        "TextNoteTypes", GetType(ObservableCollection(Of TextNoteType)), GetType(Settings))
    Public Property TextNoteTypes As ObservableCollection(Of TextNoteType)
        Get
            Return CType(GetValue(TextNoteTypesProperty), ObservableCollection(Of TextNoteType))
        End Get
        Set(ByVal value As ObservableCollection(Of TextNoteType))
            SetValue(TextNoteTypesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptionLabelTextTypeProperty As DependencyProperty = DependencyProperty.Register(
        "OptionLabelTextType", GetType(TextNoteType), GetType(Settings))
    Public Property OptionLabelTextType As TextNoteType
        Get
            Return CType(GetValue(OptionLabelTextTypeProperty), TextNoteType)
        End Get
        Set(ByVal value As TextNoteType)
            SetValue(OptionLabelTextTypeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LineStylesProperty As DependencyProperty = DependencyProperty.Register(
        "LineStyles", GetType(ObservableCollection(Of Element)), GetType(Settings))
    Public Property LineStyles As ObservableCollection(Of Element)
        Get
            Return CType(GetValue(LineStylesProperty), ObservableCollection(Of Element))
        End Get
        Set(ByVal value As ObservableCollection(Of Element))
            SetValue(LineStylesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptionLabelLineStyleProperty As DependencyProperty = DependencyProperty.Register(
        "OptionLabelLineStyle", GetType(Element), GetType(Settings))
    Public Property OptionLabelLineStyle As Element
        Get
            Return CType(GetValue(OptionLabelLineStyleProperty), Element)
        End Get
        Set(ByVal value As Element)
            SetValue(OptionLabelLineStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded by RefreshViewSettings from the same source as SolveViewGroups, but through its own
    ''' GetViewGroups call; no code in this window writes to it afterwards.
    ''' </summary>
    Public Shared ReadOnly OriginalSolveViewGroupsProperty As DependencyProperty = DependencyProperty.Register(
        "OriginalolveViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(Settings))
    Public Property OriginalSolveViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return CType(GetValue(OriginalSolveViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(OriginalSolveViewGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OriginalExportIFCViewGroupsProperty As DependencyProperty = DependencyProperty.Register(
        "OriginalExportIFCViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(Settings))
    Public Property OriginalExportIFCViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return CType(GetValue(OriginalExportIFCViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(OriginalExportIFCViewGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The group collection the user edits. SaveViewSettings and the default-view command persist
    ''' its contents, and OnPrimarySolveViewChanged walks it, so it has to be filled before
    ''' PrimarySolveView is assigned.
    ''' </summary>
    Public Shared ReadOnly SolveViewGroupsProperty As DependencyProperty = DependencyProperty.Register(
        "SolveViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(Settings))
    Public Property SolveViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return CType(GetValue(SolveViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(SolveViewGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Flat list of solve views, kept apart from the groups; RefreshViewSettings picks the stored
    ''' primary view from it.
    ''' </summary>
    Public Shared ReadOnly SolveViewsProperty As DependencyProperty = DependencyProperty.Register(
        "SolveViews", GetType(ObservableCollection(Of ViewModel)), GetType(Settings))
    Public Property SolveViews As ObservableCollection(Of ViewModel)
        Get
            Return CType(GetValue(SolveViewsProperty), ObservableCollection(Of ViewModel))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewModel))
            SetValue(SolveViewsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The change callback in the metadata runs whenever the value changes, from code or from a
    ''' binding, and re-marks the IsPrimarySolveView flags across SolveViewGroups.
    ''' </summary>
    Public Shared ReadOnly PrimarySolveViewProperty As DependencyProperty = DependencyProperty.Register(
        "PrimarySolveView", GetType(ViewModel), GetType(Settings),
        New FrameworkPropertyMetadata(AddressOf OnPrimarySolveViewChanged))
    Public Property PrimarySolveView As ViewModel
        Get
            Return CType(GetValue(PrimarySolveViewProperty), ViewModel)
        End Get
        Set(ByVal value As ViewModel)
            SetValue(PrimarySolveViewProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Scans every view of every group, setting the flag on the views whose ViewId equals the
    ''' primary's and clearing it on all others, so a view listed in two groups is matched in both.
    ''' Example: groups A (ids 10, 11) and B (ids 11, 12) with primary 11 end with 11 flagged in
    ''' both groups and 10 and 12 cleared. It reads window.PrimarySolveView, which equals e.NewValue
    ''' once the change has happened.
    ''' </summary>
    Private Shared Sub OnPrimarySolveViewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim window As Settings = d

        For Each vg As ViewGroup In window.SolveViewGroups
            For Each vm As ViewModel In vg.Views
                If vm.ViewId = window.PrimarySolveView.ViewId Then
                    vm.IsPrimarySolveView = True
                Else
                    vm.IsPrimarySolveView = False
                End If

            Next
        Next

    End Sub

    Public Shared ReadOnly ExportIFCViewGroupsProperty As DependencyProperty = DependencyProperty.Register(
        "ExportIFCViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(Settings))
    Public Property ExportIFCViewGroups As ObservableCollection(Of ViewGroup)
        Get
            Return CType(GetValue(ExportIFCViewGroupsProperty), ObservableCollection(Of ViewGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewGroup))
            SetValue(ExportIFCViewGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly Export3DViewsProperty As DependencyProperty = DependencyProperty.Register(
        "Export3DViews", GetType(ObservableCollection(Of ViewModel)), GetType(Settings))
    Public Property Export3DViews As ObservableCollection(Of ViewModel)
        Get
            Return CType(GetValue(Export3DViewsProperty), ObservableCollection(Of ViewModel))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewModel))
            SetValue(Export3DViewsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProjectViewsProperty As DependencyProperty = DependencyProperty.Register(
        "ProjectViews", GetType(ObservableCollection(Of ViewModel)), GetType(Settings))
    Public Property ProjectViews As ObservableCollection(Of ViewModel)
        Get
            Return CType(GetValue(ProjectViewsProperty), ObservableCollection(Of ViewModel))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewModel))
            SetValue(ProjectViewsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PurgeAfterSolveProperty As DependencyProperty = DependencyProperty.Register(
        "PurgeAfterSolve", GetType(Boolean), GetType(Settings))
    Public Property PurgeAfterSolve As Boolean
        Get
            Return CBool(GetValue(PurgeAfterSolveProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(PurgeAfterSolveProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PreserveWorksetsProperty As DependencyProperty = DependencyProperty.Register(
        "PreserveWorksets", GetType(Boolean), GetType(Settings))
    Public Property PreserveWorksets As Boolean
        Get
            Return CBool(GetValue(PreserveWorksetsProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(PreserveWorksetsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ViewSheetSetsProperty As DependencyProperty = DependencyProperty.Register(
        "ViewSheetSets", GetType(ObservableCollection(Of ViewSheetSetModel)), GetType(Settings))
    Public Property ViewSheetSets As ObservableCollection(Of ViewSheetSetModel)
        Get
            Return CType(GetValue(ViewSheetSetsProperty), ObservableCollection(Of ViewSheetSetModel))
        End Get
        Set(ByVal value As ObservableCollection(Of ViewSheetSetModel))
            SetValue(ViewSheetSetsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelViewSheetSetProperty As DependencyProperty = DependencyProperty.Register(
        "SelViewSheetSet", GetType(ViewSheetSetModel), GetType(Settings))
    Public Property SelViewSheetSet As ViewSheetSetModel
        Get
            Return CType(GetValue(SelViewSheetSetProperty), ViewSheetSetModel)
        End Get
        Set(ByVal value As ViewSheetSetModel)
            SetValue(SelViewSheetSetProperty, value)
        End Set
    End Property

    Public Shared ReadOnly RefPlaneSubCatsProperty As DependencyProperty = DependencyProperty.Register(
        "RefPlaneSubCats", GetType(ObservableCollection(Of CategoryModel)), GetType(Settings))
    Public Property RefPlaneSubCats As ObservableCollection(Of CategoryModel)
        Get
            Return CType(GetValue(RefPlaneSubCatsProperty), ObservableCollection(Of CategoryModel))
        End Get
        Set(ByVal value As ObservableCollection(Of CategoryModel))
            SetValue(RefPlaneSubCatsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelRefPlaneSubCatProperty As DependencyProperty = DependencyProperty.Register(
        "SelRefPlaneSubCat", GetType(CategoryModel), GetType(Settings))
    Public Property SelRefPlaneSubCat As CategoryModel
        Get
            Return CType(GetValue(SelRefPlaneSubCatProperty), CategoryModel)
        End Get
        Set(ByVal value As CategoryModel)
            SetValue(SelRefPlaneSubCatProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True once a ViewPlan with the default primary solve view name exists, either found by the
    ''' constructor or set after the create command succeeds. CreateDefaultPrimarySolveViewCommand
    ''' cannot execute while it is True.
    ''' </summary>
    Public Shared ReadOnly DefaultPrimarySolveViewExistProperty As DependencyProperty = DependencyProperty.Register(
        "DefaultPrimarySolveViewExist", GetType(Boolean), GetType(Settings))
    Public Property DefaultPrimarySolveViewExist As Boolean
        Get
            Return CBool(GetValue(DefaultPrimarySolveViewExistProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(DefaultPrimarySolveViewExistProperty, value)
        End Set
    End Property

#End Region

#Region "DataGrids"

    ''' <summary>
    ''' The Refresh methods replace these grid lists wholesale instead of changing them in place.
    ''' Assigning a new collection to the dependency property is what makes the bound grids show the
    ''' reloaded rows.
    ''' </summary>
    Public Shared ReadOnly ProjectFilesProperty As DependencyProperty = DependencyProperty.Register(
        "ProjectFiles", GetType(ObservableCollection(Of ProjectFile)), GetType(Settings))
    Public Property ProjectFiles As ObservableCollection(Of ProjectFile)
        Get
            Return CType(GetValue(ProjectFilesProperty), ObservableCollection(Of ProjectFile))
        End Get
        Set
            SetValue(ProjectFilesProperty, Value)
        End Set
    End Property

    Public Shared ReadOnly SolveRoutinesProperty As DependencyProperty = DependencyProperty.Register(
        "SolveRoutines", GetType(ObservableCollection(Of RevitSolveRoutine)), GetType(Settings))
    Public Property SolveRoutines As ObservableCollection(Of RevitSolveRoutine)
        Get
            Return CType(GetValue(SolveRoutinesProperty), ObservableCollection(Of RevitSolveRoutine))
        End Get
        Set
            SetValue(SolveRoutinesProperty, Value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Clearing DataContext on close detaches the window's bindings from its own properties and
    ''' commands.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        Me.DataContext = Nothing
    End Sub

#Region "Dispatch Queue"

    ''' <summary>
    ''' Uses the Windows Forms folder dialog. Only an OK result overwrites DispatchQueue, so
    ''' cancelling keeps the previous path.
    ''' </summary>
    Private Sub DispatchQueue_Click(sender As Object, e As RoutedEventArgs)
        Dim fbd As New System.Windows.Forms.FolderBrowserDialog
        If fbd.ShowDialog = Forms.DialogResult.OK Then
            Me.DispatchQueue = fbd.SelectedPath
        End If
    End Sub

#End Region

#Region "XRAY Database"

    ''' <summary>
    ''' Browses for an .s3db file and, on OK, stores its full path in ProjectSettings.XrayDatabase.
    ''' </summary>
    Private Sub XrayDatabase_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New Forms.OpenFileDialog
        ofd.Title = "Browse for X-RAY Database"
        ofd.Filter = "S3DB files (*.s3db)|*.s3db"

        Dim dbFile As System.IO.FileInfo
        ' The dialog opens in the folder of the current database when one is set, otherwise in the
        ' folder of the settings file. For example, a database at X\db.s3db opens folder X. With
        ' no database set, lspecFile must be a usable path, since FileInfo and Directory are read
        ' from it.
        If Not String.IsNullOrEmpty(ProjectSettings.XrayDatabase) Then
            dbFile = New System.IO.FileInfo(ProjectSettings.XrayDatabase)
        Else
            dbFile = New System.IO.FileInfo(lspecFile)
        End If

        ofd.InitialDirectory = dbFile.Directory.FullName
        If ofd.ShowDialog = Forms.DialogResult.OK Then
            ProjectSettings.XrayDatabase = ofd.FileName
        End If
    End Sub

#End Region

#Region "Project Files"

    ''' <summary>
    ''' Rereads the project files from the settings file, in the order SettingTools returns them,
    ''' and replaces the bound collection.
    ''' </summary>
    Public Sub RefreshProjectFiles()
        Me.ProjectFiles = New ObservableCollection(Of ProjectFile)(SettingTools.GetProjectFiles(lspecFile))
    End Sub

    ''' <summary>
    ''' Opens the editor for the double-clicked row. A new-row placeholder or an empty selection is
    ''' not a ProjectFile, so the type test skips it, and any exception from the cast is swallowed.
    ''' </summary>
    Private Sub ProjectFiles_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim selObj = CType(sender, DataGrid).SelectedItem
            If TypeOf selObj Is ProjectFile Then
                Call EditProjectFile(CType(selObj, ProjectFile))
            End If
        Catch ex As Exception
            'fails silenty on empty row
        End Try
    End Sub

    ''' <summary>
    ''' Works on a copy, not the listed object. The dialog gets the original for reference and a new
    ''' ProjectFile built from its five values, so cancelling leaves the row unchanged. On OK the
    ''' copy is written to the settings file under the original GUID and the list is reloaded from
    ''' the file. A False or Nothing dialog result skips the save, and any error is shown in a
    ''' message box.
    ''' </summary>
    Private Sub EditProjectFile(pf As ProjectFile)
        Try
            Dim editProjectFileWindow As New EditProjectFile
            editProjectFileWindow.lspecFile = Me.lspecFile
            editProjectFileWindow.OriginalProjectFile = pf
            Dim tmpProjectFile As New ProjectFile(pf.SolveOrder, pf.FileName, pf.SolvedFileName, pf.Rule, pf.GUID)
            editProjectFileWindow.tmpProjectFile = tmpProjectFile
            If editProjectFileWindow.ShowDialog Then
                SettingTools.EditProjectFile(editProjectFileWindow.lspecFile, editProjectFileWindow.tmpProjectFile, pf.GUID)
                Call RefreshProjectFiles()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        
    End Sub

#End Region

#Region "Solve Routines"

    ''' <summary>
    ''' Rereads the routines from the settings file and sorts them ascending by SortOrder. OrderBy
    ''' is stable: routines with SortOrder 2, 1, 2 load as 1, 2, 2, with the two 2s in file order.
    ''' </summary>
    Public Sub RefreshSolveRoutines()
        Dim unsortedSolveRoutines As List(Of RevitSolveRoutine) = SettingTools.GetSolveRoutines(lspecFile)
        Me.SolveRoutines = New ObservableCollection(Of RevitSolveRoutine)(unsortedSolveRoutines.OrderBy(Function(sr) sr.SortOrder))
    End Sub

    ''' <summary>
    ''' Same pattern as the project file grid: only a RevitSolveRoutine selection opens the editor,
    ''' and errors are ignored.
    ''' </summary>
    Private Sub SolveRoutines_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim selObj = CType(sender, DataGrid).SelectedItem
            If TypeOf selObj Is RevitSolveRoutine Then
                Call EditSolveRoutine(CType(selObj, RevitSolveRoutine))
            End If
        Catch ex As Exception
            'fails silently on empty row
        End Try
    End Sub

    ''' <summary>
    ''' Works on a copy like EditProjectFile and also passes the document to the dialog.
    ''' IsRelativePath is copied separately after construction because the constructor does not take
    ''' it; without that line the copy would carry whatever value the constructor leaves. On OK the
    ''' copy is saved under the original GUID and the list is reloaded.
    ''' </summary>
    Private Sub EditSolveRoutine(sr As RevitSolveRoutine)
        Try
            Dim editSolveRoutineWindow As New EditSolveRoutine(doc)
            editSolveRoutineWindow.lspecFile = Me.lspecFile
            editSolveRoutineWindow.OriginalSolveRoutine = sr
            Dim tmpSolveRoutine As New RevitSolveRoutine(sr.SortOrder, sr.SolvePhase, sr.RoutineType, sr.RoutinePath, sr.Rule, sr.IsEnabled, sr.GUID)
            tmpSolveRoutine.IsRelativePath = sr.IsRelativePath
            editSolveRoutineWindow.tmpSolveRoutine = tmpSolveRoutine
            If editSolveRoutineWindow.ShowDialog Then
                SettingTools.EditSolveRoutine(editSolveRoutineWindow.lspecFile, editSolveRoutineWindow.tmpSolveRoutine, sr.GUID)
                Call RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "OK and Cancel Buttons"

    ''' <summary>
    ''' Setting DialogResult to True makes ShowDialog return True to the caller that opened this
    ''' window.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Closing without setting DialogResult makes ShowDialog return False, so callers can tell
    ''' Cancel from OK.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

#End Region

    ''' <summary>
    ''' Writes the primary solve view and the solve view groups into the document inside one
    ''' transaction group. With ShowErrors, failure rollback is switched on and a fresh SolveLog
    ''' collects Revit failure messages during the save. Afterwards any collected messages are shown
    ''' in a FailureMessageLog window. Without ShowErrors, RollBackFailures and sl are not touched.
    ''' </summary>
    Public Sub SaveViewSettings(ShowErrors As Boolean)

        If ShowErrors Then
            ExtApp.thisApp.RollBackFailures = True
            ExtApp.thisApp.sl = New SolveLog(SolveRequest.None)
        End If

        Try
        ' Disposing the group before Assimilate, as happens when an exception leaves the Using
        ' block, rolls back everything done inside it.
        Using tg = New TransactionGroup(Me.doc, "Save View Settings")
            tg.Start()

            'save primary solveview
            If Me.PrimarySolveView Is Nothing Then
                ' Nothing is passed when no primary view is chosen, instead of reading View.Id
                ' from a missing view.
                SettingTools.SaveElemIdProjectSetting(Me.doc, MySchemas.PrimarySolveViewSchema, Nothing)
            Else
                SettingTools.SaveElemIdProjectSetting(Me.doc, MySchemas.PrimarySolveViewSchema, Me.PrimarySolveView.View.Id)
            End If

            'save solve views
            SettingTools.SaveViewGroups(Me.doc, ViewGroupType.SolveViews, Me.SolveViewGroups.ToList, Nothing)

            ' Assimilate merges the transactions committed inside the group into a single undo
            ' entry.
            tg.Assimilate()
        End Using
        Catch When ShowErrors
            ' Reached only when ShowErrors is True, because of the Catch filter. It restores
            ' RollBackFailures and discards the log before rethrowing. With ShowErrors False the
            ' exception passes through untouched, since nothing was changed beforehand.
            ExtApp.thisApp.RollBackFailures = False
            ExtApp.thisApp.sl = Nothing
            Throw
        End Try

        ' Rollback is switched off before the log window opens. sl is cleared only after the
        ' window closes, because the count check and the log window read their messages from it.
        If ShowErrors Then
            ExtApp.thisApp.RollBackFailures = False
            If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                ProjectTools.RemoveDuplicateFailureMessages()
                Dim fml As New FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                fml.ShowDialog()
            End If
            ExtApp.thisApp.sl = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Reloads view settings from two sources: the settings XML at lspecFile and the document. Both
    ''' group collections are built by separate GetViewGroups calls with identical arguments.
    ''' SolveViews comes from a second GetSolveViews call that passes False where the first passes
    ''' True. The stored primary view id is then looked up among SolveViews.
    ''' </summary>
    Public Sub RefreshViewSettings()

        'get settings file
        Dim sf As XDocument = XDocument.Load(Me.lspecFile)

        'get solve view groups
        Dim sv = SettingTools.GetSolveViews(Me.doc, True)
        Me.OriginalSolveViewGroups = New ObservableCollection(Of ViewGroup)(SettingTools.GetViewGroups(sf, Me.doc, ViewGroupType.SolveViews, sv, Nothing, True))
        ' SolveViewGroups must be replaced before PrimarySolveView is set below, because the
        ' change callback marks the views in whatever SolveViewGroups holds at that moment.
        Me.SolveViewGroups = New ObservableCollection(Of ViewGroup)(SettingTools.GetViewGroups(sf, Me.doc, ViewGroupType.SolveViews, sv, Nothing, True))
        Me.SolveViews = New ObservableCollection(Of ViewModel)(SettingTools.GetSolveViews(Me.doc, False))
        'get primary solve view
        Dim primarySolveViewId As ElementId = SettingTools.GetElemIdProjectSetting(Me.doc, MySchemas.PrimarySolveViewSchema)
        ' Matches on the element id of each wrapped view. If the stored id matches nothing,
        ' PrimarySolveView keeps its earlier value and its callback is not raised, so the newly
        ' built groups get no flags from it.
        Dim q = From vm In SolveViews Where vm.View.Id = primarySolveViewId
        If q.Count > 0 Then
            Me.PrimarySolveView = q(0)
        End If

    End Sub

#Region "Commands"

    'Create Default Primary Solve View

    Public ReadOnly Property CreateDefaultPrimarySolveViewCommand As ICommand
        Get
            ' Each read of the property creates a new RelayCommand around the same two methods;
            ' whether it can run depends only on DefaultPrimarySolveViewExist.
            Return New RelayCommand(AddressOf CreateDefaultPrimarySolveViewCommand_Execute,
                                    AddressOf CreateDefaultPrimarySolveViewCommand_CanExecute)

        End Get

    End Property

    ''' <summary>
    ''' Returns False once the default primary solve view exists, so this window cannot create it
    ''' twice.
    ''' </summary>
    Private Function CreateDefaultPrimarySolveViewCommand_CanExecute(obj As Object) As Boolean
        If Me.DefaultPrimarySolveViewExist Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Creates a floor plan with the default primary solve view name on the level nearest elevation
    ''' zero and tags it with the solve view schema. It then saves the plan as the primary solve
    ''' view along with the current groups, marks the default as existing and reloads the view
    ''' settings. Any failure, including a document with no levels, is reported in an error box.
    ''' </summary>
    Private Sub CreateDefaultPrimarySolveViewCommand_Execute(obj As Object)

        Try
            'create default primary solve view
            Dim primarySolveViewId As ElementId = Nothing

            'get default level
            Dim l As FilteredElementCollector = New FilteredElementCollector(Me.doc).OfClass(GetType(Level))
            Dim lvl As Level = Nothing
            ' Keeps the level whose elevation is closest to zero in absolute value: levels at -3,
            ' 0.5 and 10 end on 0.5. The test is strict, so of two levels at -2 and 2 the first
            ' one met is kept. With no levels, lvl stays Nothing, reading lvl.Id below raises, and
            ' the Catch reports it.
            For Each l0 As Level In l
                If lvl Is Nothing Then
                    lvl = l0
                Else
                    If Math.Abs(l0.Elevation) < Math.Abs(lvl.Elevation) Then
                        lvl = l0
                    End If
                End If
            Next

            Using tx As New Transaction(Me.doc, "Create Primary Solve View")
                tx.Start()
                ' The plan uses the document's default floor plan view type. The name assigned
                ' next is the one the constructor searches for.
                Dim vp As ViewPlan = ViewPlan.Create(Me.doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), lvl.Id)
                vp.Name = LotSpecDefaults.DefaultPrimarySolveViewName
                Dim vpr As PlanViewRange = vp.GetViewRange
                ' The cut, bottom and view depth planes get InvalidElementId as their level, and
                ' the top clip plane an offset of 500. The edited range only reaches the view
                ' through SetViewRange.
                vpr.SetLevelId(PlanViewPlane.CutPlane, ElementId.InvalidElementId)
                vpr.SetLevelId(PlanViewPlane.BottomClipPlane, ElementId.InvalidElementId)
                vpr.SetLevelId(PlanViewPlane.ViewDepthPlane, ElementId.InvalidElementId)
                vpr.SetOffset(PlanViewPlane.TopClipPlane, 500)
                vp.SetViewRange(vpr)
                vp.DisplayStyle = DisplayStyle.Wireframe
                vp.DetailLevel = ViewDetailLevel.Medium
                ' Attaching an empty entity of SolveViewSchema marks the new view in extensible
                ' storage with that schema.
                vp.SetEntity(New ExtensibleStorage.Entity(MySchemas.SolveViewSchema))
                tx.Commit()
                ' The id is captured after Commit; the project setting and view group saves below
                ' run outside this transaction.
                primarySolveViewId = vp.Id
            End Using

            'save config
            SettingTools.SaveElemIdProjectSetting(Me.doc, MySchemas.PrimarySolveViewSchema, primarySolveViewId)
            ' The current SolveViewGroups are saved before RefreshViewSettings replaces them, so
            ' pending edits in the groups are written rather than dropped.
            SettingTools.SaveViewGroups(Me.doc, ViewGroupType.SolveViews, Me.SolveViewGroups.ToList, Nothing)

            MessageBox.Show("Primary solve view *LotSpec Solve* has been created.", "Primary Solve View Created", MessageBoxButton.OK, MessageBoxImage.Information)

            ' Setting the flag disables the create command. The refresh then reloads groups and
            ' views so the stored id can select the new view as primary.
            Me.DefaultPrimarySolveViewExist = True

            Call RefreshViewSettings()

        Catch ex As Exception

            MessageBox.Show(ex.Message, "Error Creating Primary Solve View", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try


    End Sub

    'ViewGroupClick
    Public ReadOnly Property ViewGroupClickCommand As ICommand
        Get
            ' Always executable; Execute takes the command parameter as a ViewGroup.
            Return New RelayCommand(AddressOf ViewGroupClickCommand_Execute,
                                    AddressOf ViewGroupClickCommand_CanExecute)
        End Get
    End Property

    Private Function ViewGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Pushes the group's IsChecked state down to its views through CheckAllViews.
    ''' </summary>
    Private Sub ViewGroupClickCommand_Execute(vg As ViewGroup)
        vg.CheckAllViews(vg.IsChecked, False)
    End Sub

    'AddSolveRoutine
    Public ReadOnly Property AddSolveRoutineCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddSolveRoutine_Execute,
                                   AddressOf AddSolveRoutine_CanExecute)
        End Get
    End Property

    Private Function AddSolveRoutine_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens the routine editor with no original and a new RevitSolveRoutine. On OK the routine is
    ''' added to the settings file and the sorted list is reloaded, so it appears at the position
    ''' its SortOrder gives.
    ''' </summary>
    Private Sub AddSolveRoutine_Execute()

        Try
            Dim editSolveRoutineWindow As New EditSolveRoutine(Me.doc)
            editSolveRoutineWindow.lspecFile = Me.lspecFile
            editSolveRoutineWindow.OriginalSolveRoutine = Nothing
            Dim tmpSolveRoutine As New RevitSolveRoutine
            editSolveRoutineWindow.tmpSolveRoutine = tmpSolveRoutine
            If editSolveRoutineWindow.ShowDialog Then
                SettingTools.AddSolveRoutine(editSolveRoutineWindow.lspecFile, editSolveRoutineWindow.tmpSolveRoutine)
                Call RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    'EditSolveRoutine
    Public ReadOnly Property EditSolveRoutineCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditSolveRoutine_Execute,
                                   AddressOf EditSolveRoutine_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Editing needs exactly one selected routine, because Execute edits SelectedItem only; Delete,
    ''' Disable and Enable accept one or more.
    ''' </summary>
    Private Function EditSolveRoutine_CanExecute(obj As Object) As Boolean
        If Me.dgSolveRoutines.SelectedItems.Count = 1 Then Return True
        Return False
    End Function

    Private Sub EditSolveRoutine_Execute()
        Call EditSolveRoutine(CType(Me.dgSolveRoutines.SelectedItem, RevitSolveRoutine))
    End Sub

    'DeleteSolveRoutine
    Public ReadOnly Property DeleteSolveRoutineCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteSolveRoutine_Execute,
                                   AddressOf DeleteSolveRoutine_CanExecute)
        End Get
    End Property

    Private Function DeleteSolveRoutine_CanExecute(obj As Object) As Boolean
        If Me.dgSolveRoutines.SelectedItems.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' After a Yes, deletes each selected routine from the settings file one at a time. The list is
    ''' rebuilt only after the loop, since replacing SolveRoutines inside it would change the grid
    ''' selection being enumerated. A failure stops the loop at that item, and earlier deletions
    ''' stay in the file.
    ''' </summary>
    Private Sub DeleteSolveRoutine_Execute()
        Try
            Dim dr As MessageBoxResult = MessageBox.Show("Delete selected Solve Routine(s)?",
                                                         "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If dr = Windows.MessageBoxResult.Yes Then
                For Each sr As RevitSolveRoutine In Me.dgSolveRoutines.SelectedItems
                    SettingTools.DeleteSolveRoutine(Me.lspecFile, sr)
                Next
                Call RefreshSolveRoutines()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    'DisableSolveRoutine
    Public ReadOnly Property DisableSolveRoutineCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DisableSolveRoutineCommand_Execute,
                                   AddressOf DisableSolveRoutineCommand_CanExecute)
        End Get
    End Property

    Private Function DisableSolveRoutineCommand_CanExecute(obj As Object) As Boolean
        If Me.dgSolveRoutines.SelectedItems.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Clears IsEnabled on each selected routine object, saves it under its own GUID, and then
    ''' reloads; the reload replaces these edited objects with fresh ones read from the file.
    ''' </summary>
    Private Sub DisableSolveRoutineCommand_Execute()
        Try
            For Each sr As RevitSolveRoutine In Me.dgSolveRoutines.SelectedItems
                sr.IsEnabled = False
                SettingTools.EditSolveRoutine(Me.lspecFile, sr, sr.GUID)
            Next
            Call RefreshSolveRoutines()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    'EnableSolveRoutine
    Public ReadOnly Property EnableSolveRoutineCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EnableSolveRoutineCommand_Execute,
                                   AddressOf EnableSolveRoutineCommand_CanExecute)
        End Get
    End Property

    Private Function EnableSolveRoutineCommand_CanExecute(obj As Object) As Boolean
        If Me.dgSolveRoutines.SelectedItems.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Mirrors the disable command with IsEnabled set to True. An error midway leaves the earlier
    ''' routines already saved.
    ''' </summary>
    Private Sub EnableSolveRoutineCommand_Execute()
        Try
            For Each sr As RevitSolveRoutine In Me.dgSolveRoutines.SelectedItems
                sr.IsEnabled = True
                SettingTools.EditSolveRoutine(Me.lspecFile, sr, sr.GUID)
            Next
            Call RefreshSolveRoutines()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    'AddProjectFile
    Public ReadOnly Property AddProjectFileCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddProjectFile_Execute,
                                   AddressOf AddProjectFile_CanExecute)
        End Get
    End Property

    Private Function AddProjectFile_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Same pattern for project files: a new ProjectFile goes to the editor with no original, is
    ''' added to the settings file on OK, and the list is reloaded.
    ''' </summary>
    Private Sub AddProjectFile_Execute()

        Try
            Dim editProjectFileWindow As New EditProjectFile
            editProjectFileWindow.lspecFile = Me.lspecFile
            editProjectFileWindow.OriginalProjectFile = Nothing
            Dim tmpProjectFile As New ProjectFile
            editProjectFileWindow.tmpProjectFile = tmpProjectFile
            If editProjectFileWindow.ShowDialog Then
                SettingTools.AddProjectFile(editProjectFileWindow.lspecFile, editProjectFileWindow.tmpProjectFile)
                Call RefreshProjectFiles()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    'EditProjectFile
    Public ReadOnly Property EditProjectFileCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditProjectFile_Execute,
                                   AddressOf EditProjectFile_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Requires exactly one selected project file, because EditProjectFile_Execute passes
    ''' SelectedItem alone.
    ''' </summary>
    Private Function EditProjectFile_CanExecute(obj As Object) As Boolean
        If Me.dgProjectFiles.SelectedItems.Count = 1 Then Return True
        Return False
    End Function

    Private Sub EditProjectFile_Execute()
        Call EditProjectFile(CType(Me.dgProjectFiles.SelectedItem, ProjectFile))
    End Sub

    'DeleteProjectFile
    Public ReadOnly Property DeleteProjectFileCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteProjectFile_Execute,
                                   AddressOf DeleteProjectFile_CanExecute)
        End Get
    End Property

    Private Function DeleteProjectFile_CanExecute(obj As Object) As Boolean
        If Me.dgProjectFiles.SelectedItems.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Confirms, deletes each selected project file from the settings file, and reloads once after
    ''' the loop, for the same reason as routine deletion.
    ''' </summary>
    Private Sub DeleteProjectFile_Execute()
        Try
            Dim dr As MessageBoxResult = MessageBox.Show("Delete selected Project File(s)?",
                                                         "Delete?", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If dr = Windows.MessageBoxResult.Yes Then
                For Each pf As ProjectFile In Me.dgProjectFiles.SelectedItems
                    SettingTools.DeleteProjectFile(Me.lspecFile, pf)
                Next
                Call RefreshProjectFiles()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Sets the document, the settings file path and empty collections, then binds the window to
    ''' itself. The lists stay empty until RefreshProjectFiles, RefreshSolveRoutines or
    ''' RefreshViewSettings is called.
    ''' </summary>
    Public Sub New(_doc As Document)
        InitializeComponent()
        Me.doc = _doc
        ' Resolved from the document once here, then used by every settings file read and write in
        ' the window.
        Me.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
        Me.IsProjectInfoEditable = True
        Me.ErrorMessage = ""

        'Setup default primary view exists
        Dim dpv As New FilteredElementCollector(doc)
        ' Matches only non-type ViewPlan elements whose name exactly equals the default name; any
        ' match disables the create command.
        dpv.OfClass(GetType(ViewPlan)).WhereElementIsNotElementType()
        Dim defViewPlans = From vp As ViewPlan In dpv Where vp.Name = LotSpecDefaults.DefaultPrimarySolveViewName
        If defViewPlans.Count > 0 Then
            Me.DefaultPrimarySolveViewExist = True
        End If

        'setup default properties
        Me.ProjectSettings = New ProjectSettings
        ' Every bound collection starts as an empty instance, so bindings and the loops over
        ' SolveViewGroups do not meet Nothing before the Refresh methods run.
        Me.ViewTextParameters = New ObservableCollection(Of Parameter)
        Me.ViewYesNoParameters = New ObservableCollection(Of Parameter)
        Me.SolveViewGroups = New ObservableCollection(Of ViewGroup)
        Me.SolveViews = New ObservableCollection(Of ViewModel)
        Me.ExportIFCViewGroups = New ObservableCollection(Of ViewGroup)
        Me.Export3DViews = New ObservableCollection(Of ViewModel)
        Me.ProjectViews = New ObservableCollection(Of ViewModel)
        Me.TextNoteTypes = New ObservableCollection(Of TextNoteType)
        Me.LineStyles = New ObservableCollection(Of Element)
        Me.RefPlaneSubCats = New ObservableCollection(Of CategoryModel)
        Me.ViewSheetSets = New ObservableCollection(Of ViewSheetSetModel)
        Me.ProjectFiles = New ObservableCollection(Of ProjectFile)
        Me.SolveRoutines = New ObservableCollection(Of RevitSolveRoutine)
        ' DataContext is set last, once every property holds a value, so bindings to the commands
        ' and collections resolve against this window.
        Me.DataContext = Me

    End Sub

End Class

End Namespace
