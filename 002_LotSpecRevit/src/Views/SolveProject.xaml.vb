' Code-behind for a WPF dialog that collects the choices for solving a Revit project: option
' selections, mirroring, exports, routines, and which project files to include. The option tree
' drives the file list. tvOptions_Checked, which also runs on load, turns the current selections
' into a list of codes. It then enables only project files that exist, are not open, and whose
' rule those codes satisfy. Picking a saved option set reapplies its selections and adds the spec
' file's defaults. OK requires at least one checked file when the file list is shown, and closes
' with DialogResult True so the caller can read the bound properties.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports LotSpec.Revit.Models
Imports LotSpec.Common
Imports LotSpec.Common.Models

Namespace Views
    Partial Public Class SolveProject
        ''' <summary>
        ''' Spec file path used by LoadOptSet_SelectionChanged to look up the default option
        ''' selections.
        ''' </summary>
        Public lspecFile As String
        Public doc As Autodesk.Revit.DB.Document

        ''' <summary>
        ''' Text shown to the user. The constructor puts an option rule warning here, and
        ''' OkCommand_CanExecute overwrites it whenever the file list is shown.
        ''' </summary>
        Public Shared ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(SolveProject))
        Public Property ErrorMessage() As String
            Get
                Return CType(GetValue(ErrorMessageProperty), String)
            End Get
            Set(value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When false, OK needs no project file and OkCommand_CanExecute leaves ErrorMessage
        ''' untouched.
        ''' </summary>
        Public Shared ShowProjectFilesProperty As DependencyProperty = DependencyProperty.Register("ShowProjectFiles", GetType(Boolean), GetType(SolveProject))
        Public Property ShowProjectFiles() As Boolean
            Get
                Return CType(GetValue(ShowProjectFilesProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ShowProjectFilesProperty, value)
            End Set
        End Property

        Public Shared IsXrayInstalledProperty As DependencyProperty = DependencyProperty.Register("IsXrayInstalled", GetType(Boolean), GetType(SolveProject))
        Public Property IsXrayInstalled() As Boolean
            Get
                Return CType(GetValue(IsXrayInstalledProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsXrayInstalledProperty, value)
            End Set
        End Property
        Public Shared ExportFBXProperty As DependencyProperty = DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(SolveProject))
        Public Property ExportFBX() As Boolean
            Get
                Return CType(GetValue(ExportFBXProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ExportFBXProperty, value)
            End Set
        End Property
        Public Shared ExportIFCProperty As DependencyProperty = DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(SolveProject))
        Public Property ExportIFC() As Boolean
            Get
                Return CType(GetValue(ExportIFCProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ExportIFCProperty, value)
            End Set
        End Property

        Public Shared ExportXrayProperty As DependencyProperty = DependencyProperty.Register("ExportXray", GetType(Boolean), GetType(SolveProject))
        Public Property ExportXray() As Boolean
            Get
                Return CType(GetValue(ExportXrayProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ExportXrayProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Read by tvOptions_Checked: when true, the code MIRROR joins the selections so file rules
        ''' can test for it. It has no change callback, so the file list only reflects it on the
        ''' next evaluation run.
        ''' </summary>
        Public Shared MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveProject))
        Public Property Mirror() As Boolean
            Get
                Return CType(GetValue(MirrorProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(MirrorProperty, value)
            End Set
        End Property

        Public Shared ExecuteRoutinesProperty As DependencyProperty = DependencyProperty.Register("ExecuteRoutines", GetType(Boolean), GetType(SolveProject))
        Public Property ExecuteRoutines() As Boolean
            Get
                Return CType(GetValue(ExecuteRoutinesProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(ExecuteRoutinesProperty, value)
            End Set
        End Property

        Public Shared IsPreviewSolveProperty As DependencyProperty = DependencyProperty.Register("IsPreviewSolve", GetType(Boolean), GetType(SolveProject))
        Public Property IsPreviewSolve() As Boolean
            Get
                Return CType(GetValue(IsPreviewSolveProperty), Boolean)
            End Get
            Set(value As Boolean)
                SetValue(IsPreviewSolveProperty, value)
            End Set
        End Property

        Public Shared OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(SolveProject))
        Public Property OptGroups() As ObservableCollection(Of OptGroup)
            Get
                Return CType(GetValue(OptGroupsProperty), ObservableCollection(Of OptGroup))
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Files the solve may target. tvOptions_Checked recomputes each entry's IsEnabled and
        ''' clears IsChecked on disabled ones.
        ''' </summary>
        Public Shared ProjectFilesProperty As DependencyProperty = DependencyProperty.Register("ProjectFiles", GetType(ObservableCollection(Of ProjectFile)), GetType(SolveProject))
        Public Property ProjectFiles() As ObservableCollection(Of ProjectFile)
            Get
                Return GetValue(ProjectFilesProperty)
            End Get
            Set(value As ObservableCollection(Of ProjectFile))
                SetValue(ProjectFilesProperty, value)
            End Set
        End Property

        Public Shared OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(SolveProject))
        Public Property OptSets() As ObservableCollection(Of OptSet)
            Get
                Return GetValue(OptSetsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSet))
                SetValue(OptSetsProperty, value)
            End Set
        End Property
        Public Shared LoadOptSetProperty As DependencyProperty = DependencyProperty.Register("LoadOptSet", GetType(OptSet), GetType(SolveProject))
        Public Property LoadOptSet() As OptSet
            Get
                Return GetValue(LoadOptSetProperty)
            End Get
            Set(value As OptSet)
                SetValue(LoadOptSetProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Evaluates once on load, so file enablement matches the initial selections before the
        ''' user touches the tree. Sender is Nothing here and is passed on to EvalOptions unchanged.
        ''' </summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            tvOptions_Checked(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Does nothing until both OptGroups and a chosen option set exist.
        ''' </summary>
        Private Sub LoadOptSet_SelectionChanged(sender As Object, e As EventArgs)
            If OptGroups Is Nothing Then Exit Sub
            If LoadOptSet Is Nothing Then
                Exit Sub
            End If
            ' The set's selections are applied first. The loop below only ever sets IsSelected to
            ' True, so it adds selections on top and never clears any.
            LoadOptSet.SelOptsFromGroups(OptGroups)
            Dim ooAll As List(Of OptSel)
            ' Any option whose Code matches one of the defaults is selected as well. For example,
            ' if the defaults hold code A and the set selected B, both A and B end up selected.
            ooAll = LotSpecXml.GetDefaultOptSetOptSels(lspecFile, True)
            For Each og In OptGroups
                For Each tmpOS In og.OptSels
                    ' Matching is by Code alone. A code listed twice in the defaults still just
                    ' sets IsSelected once.
                    Dim defOS As IEnumerable(Of OptSel) = From aOS As OptSel In ooAll Where aOS.Code = tmpOS.Code
                    If defOS.Count > 0 Then
                        tmpOS.IsSelected = True
                    End If
                Next
            Next
        End Sub
        Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
            ' Runs the shared option evaluation with the sender, the groups and Mirror before the
            ' selections are read back below.
            EvalSelections.EvalOptions(sender, OptGroups, Mirror)

            Dim arl As New List(Of OptSel)
            Dim go As OptGroup
            Dim os As OptSel
            For Each go In OptGroups
                For Each os In go.GetSelOpts
                    arl.Add(os)
                Next
            Next
            ' ALWAYS is appended on every run, so a file rule can refer to it whatever the tree
            ' holds. MIRROR is appended only when Mirror is set.
            arl.Add(New OptSel("ALWAYS", ""))
            If Mirror Then arl.Add(New OptSel("MIRROR", ""))
            ' A file is enabled only if it exists, neither its solved nor its central file is
            ' open, and its rule is either empty or accepted by SolveRule against the collected
            ' codes.
            For Each pferel As ProjectFile In ProjectFiles
                If pferel.FileExists Then
                    If pferel.IsSolvedFileOpen = False AndAlso pferel.IsCentralFileOpen = False Then
                        If String.IsNullOrEmpty(pferel.Rule) Then
                            pferel.IsEnabled = True
                        Else
                            pferel.IsEnabled = OptionRule.SolveRule(arl, pferel.Rule)
                        End If
                    Else
                        pferel.IsEnabled = False
                    End If
                Else
                    pferel.IsEnabled = False
                End If
                ' Disabling a file also unchecks it, so a file that stops qualifying cannot stay
                ' selected for the solve.
                If pferel.IsEnabled = False Then
                    pferel.IsChecked = False
                End If

            Next
        End Sub

        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Besides answering, this sets ErrorMessage as a side effect: empty once any file is
        ''' checked, a prompt otherwise. Either way it replaces any warning set in the constructor.
        ''' With the file list hidden, it returns true without touching the message.
        ''' </summary>
        Private Function OkCommand_CanExecute(obj As Object) As Boolean
            If ShowProjectFiles Then
                For Each pferel As ProjectFile In ProjectFiles
                    If pferel.IsChecked Then
                        Me.ErrorMessage = ""
                        Return True
                    End If
                Next
                Me.ErrorMessage = "Please select project file(s)."

                Return False
            Else
                Return True
            End If
        End Function
        Private Sub OkCommand_Execute(obj As Object)
            ' DialogResult True tells the caller OK was chosen. Cancel closes without setting it,
            ' so ShowDialog then returns False.
            DialogResult = True
            Me.Close()
        End Sub
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        Private Sub CancelCommand_Execute(obj As Object)
            Me.Close()
        End Sub

        Public ReadOnly Property CheckAllProjectFilesCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CheckAllProjectFilesCommand_Execute, AddressOf CheckAllProjectFilesCommand_CanExecute)
            End Get
        End Property
        Private Function CheckAllProjectFilesCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Checks only enabled files, so the enablement decided in tvOptions_Checked still holds.
        ''' Unchecking all ignores IsEnabled, since clearing a check never conflicts with it.
        ''' </summary>
        Private Sub CheckAllProjectFilesCommand_Execute(obj As Object)
            For Each pferel As ProjectFile In ProjectFiles
                If pferel.IsEnabled Then pferel.IsChecked = True
            Next
        End Sub

        Public ReadOnly Property UncheckAllProjectFilesCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf UncheckAllProjectFilesCommand_Execute, AddressOf UncheckAllProjectFilesCommand_CanExecute)
            End Get
        End Property
        Private Function UncheckAllProjectFilesCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        Private Sub UncheckAllProjectFilesCommand_Execute(obj As Object)
            For Each pferel As ProjectFile In ProjectFiles

                pferel.IsChecked = False
            Next
        End Sub

        ''' <summary>
        ''' _NumErrors is the count of option rule errors passed in by the caller. A positive count
        ''' becomes the warning shown in ErrorMessage, e.g. 2 gives "Warning: (2) option rule errors
        ''' found in project."
        ''' </summary>
        Public Sub New(_doc As Autodesk.Revit.DB.Document, _NumErrors As Integer)

            ' This call is required by the designer.
            InitializeComponent()
            Me.doc = _doc


            ' Add any initialization after the InitializeComponent() call.
            Me.OptGroups = New ObservableCollection(Of Common.Models.OptGroup)
            Me.OptSets = New ObservableCollection(Of Common.Models.OptSet)
            Me.ProjectFiles = New ObservableCollection(Of ProjectFile)

            Me.IsXrayInstalled = SettingTools.IsXrayInstalled


            Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(Me.doc)
            Dim bEnabled As Boolean = False
            ' The routines checkbox is enabled if at least one solve routine from the project's
            ' spec file is enabled, and the loop stops at the first one found. With no routines,
            ' or none enabled, it stays disabled.
            For Each arsrl As RevitSolveRoutine In SettingTools.GetSolveRoutines(lspecFile)
                If arsrl.IsEnabled Then
                    bEnabled = True
                    Exit For
                End If
            Next
            Me.cbSolveRoutines.IsEnabled = bEnabled
            If _NumErrors > 0 Then
                Me.ErrorMessage = "Warning: (" & _NumErrors & ") option rule errors found in project."
            Else
                Me.ErrorMessage = ""
            End If
            ' DataContext is set last, so bindings see the collections and message already filled.
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
