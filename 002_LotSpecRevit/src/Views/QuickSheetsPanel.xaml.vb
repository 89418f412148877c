' Hosts a Revit dockable pane that shows sheets as a three-level tree of sort groups, subsort
' groups and sheets, and turns user actions into requests for Revit. The page is its own data
' context, so the XAML binds directly to the dependency properties and command properties declared
' here. Each Revit-bound action follows one pattern: hand the shared handler this panel, store a
' QuickSheetsRequest value on it, then raise the external event so Revit runs the handler later in
' a valid API context. Expand and collapse only change the bound model objects and never go
' through Revit.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.UI

Namespace Views

    ''' <summary>
    ''' Serves both as the WPF page shown inside the pane and as the provider Revit asks for that
    ''' pane's content and initial placement.
    ''' </summary>
    Public Class QuickSheetsPanel
        Inherits Page
        Implements IDockablePaneProvider

        ' http://thebuildingcoder.typepad.com/blog/2015/11/use-data-binding-for-interaction-with-outer-world.html

        Public Sub SetupDockablePane(ByVal data As DockablePaneProviderData) _
            Implements IDockablePaneProvider.SetupDockablePane
            ' Revit hosts this very page instance as the pane content, so the state and bindings
            ' set up in the constructor are the ones the user sees.
            data.FrameworkElement = Me
            ' A fresh state object must exist before its dock position can be set; the pane opens
            ' docked on the right until the user moves it.
            data.InitialState = New DockablePaneState
            data.InitialState.DockPosition = DockPosition.Right
        End Sub

        Public Sub New()
            InitializeComponent()
            ' The collections are created before the data context is set so that bindings start on
            ' empty lists rather than null; replacing them later through the setters still
            ' notifies the bindings, because they are dependency properties.
            OptSets = New ObservableCollection(Of Common.Models.OptSet)
            MasterSetSheets = New ObservableCollection(Of Models.ViewSheetModel)
            SheetGroups = New ObservableCollection(Of Models.SheetSortGroup)
            ' Binding to itself lets XAML paths such as SheetGroups or OpenSheetCommand resolve
            ' against this page without a separate view model.
            Me.DataContext = Me
        End Sub

        ''' <summary>
        ''' Set to True at the start of each refresh so the UI can reflect that a request is waiting
        ''' on Revit; nothing in this page sets it back to False.
        ''' </summary>
        Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(QuickSheetsPanel))

        ' Add the .Net property wrapper for the Dependency Property
        Public Property WaitingForRevit() As Boolean
            Get
                Return GetValue(WaitingForRevitProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetValue(WaitingForRevitProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a file path string for bindings; this page exposes it but never reads it.
        ''' </summary>
        Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(QuickSheetsPanel))

        ' Add the .Net property wrapper for the Dependency Property
        Public Property lspecFile() As String
            Get
                Return GetValue(lspecFileProperty)
            End Get
            Set(ByVal Value As String)
                SetValue(lspecFileProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The metadata attaches OnDocPathChanged, so assigning a different document path triggers
        ''' a full refresh; WPF skips the callback when the new value equals the old one, so setting
        ''' the same path again does nothing.
        ''' </summary>
        Public Shared ReadOnly DocPathProperty As DependencyProperty = DependencyProperty.Register("DocPath", GetType(String), GetType(QuickSheetsPanel), New FrameworkPropertyMetadata(AddressOf OnDocPathChanged))

        Public Property DocPath() As String
            Get
                Return GetValue(DocPathProperty)
            End Get
            Set(ByVal Value As String)
                SetValue(DocPathProperty, Value)
            End Set
        End Property

        Private Shared Sub OnDocPathChanged(ByVal d As DependencyObject, _
                                          ByVal e As DependencyPropertyChangedEventArgs)
            ' http://stackoverflow.com/questions/5935840/creating-a-dependency-property-that-is-not-just-a-property-wrapper

            Dim pan As QuickSheetsPanel = d
            ' The property is registered on QuickSheetsPanel, so d is the panel whose DocPath
            ' changed; the refresh is only queued here, not run.
            pan.RefreshAll()

        End Sub

        Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of Common.Models.OptSet)), GetType(QuickSheetsPanel))
        Public Property OptSets() As ObservableCollection(Of Common.Models.OptSet)
            Get
                Return GetValue(OptSetsProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of Common.Models.OptSet))
                SetValue(OptSetsProperty, Value)
            End Set
        End Property

        Public Shared ReadOnly MasterSetSheetsProperty As DependencyProperty = DependencyProperty.Register("MasterSetSheets", GetType(ObservableCollection(Of Models.ViewSheetModel)), GetType(QuickSheetsPanel))
        Public Property MasterSetSheets() As ObservableCollection(Of Models.ViewSheetModel)
            Get
                Return GetValue(MasterSetSheetsProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of Models.ViewSheetModel))
                SetValue(MasterSetSheetsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Root of the sheet tree: each group holds SheetSubsorts and each subsort holds Sheets,
        ''' the three levels walked by the expand and collapse commands.
        ''' </summary>
        Public Shared ReadOnly SheetGroupsProperty As DependencyProperty = DependencyProperty.Register("SheetGroups", GetType(ObservableCollection(Of Models.SheetSortGroup)), GetType(QuickSheetsPanel))
        Public Property SheetGroups() As ObservableCollection(Of Models.SheetSortGroup)
            Get
                Return GetValue(SheetGroupsProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of Models.SheetSortGroup))
                SetValue(SheetGroupsProperty, Value)
            End Set
        End Property

        ' References
        Public m_Handler As QuickSheetsHandler
        ''' <summary>
        ''' Both references are assigned from outside after construction; every Revit-bound method
        ''' uses them directly, so they must be set before the first DocPath change or command.
        ''' </summary>
        Public m_ExEvent As ExternalEvent

        ''' <summary>
        ''' Shows the waiting state, then queues a RefreshAll request. Raise returns at once and the
        ''' handler runs when Revit next processes external events, so the collections are not yet
        ''' updated when this method returns.
        ''' </summary>
        Public Sub RefreshAll()
            WaitingForRevit = True
            ' The request reaches the handler only through these two fields, so both must be set
            ' before Raise is called.
            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.RefreshAll
            m_ExEvent.Raise()
        End Sub

        Private Sub tvSheets_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)

            ' Double-clicks on group or subsort nodes do nothing; only a sheet item opens,
            ' matching the enable rule of OpenSheetCommand.
            Dim tv As TreeView = sender
            Dim obj As Object = tv.SelectedItem

            If TypeOf obj Is Models.ViewSheetModel Then
                OpenSheet()
            End If

        End Sub

        Private Sub OpenSheet()
            ' Any exception while queuing the request is caught and dropped, so a failed open
            ' leaves the panel unchanged and shows no message.
            Try
                m_Handler.vQuickSheets = Me
                m_Handler.request = QuickSheetsRequest.OpenSheet
                m_ExEvent.Raise()
            Catch ex As Exception
            End Try
        End Sub

#Region "Commands"

        ''' <summary>
        ''' Each read builds a new RelayCommand around the same Execute and CanExecute pair; the
        ''' pair holds no state of its own.
        ''' </summary>
        Public ReadOnly Property OpenSheetCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf OpenSheetCommand_Execute, AddressOf OpenSheetCommand_CanExecute)
            End Get
        End Property

        Private Function OpenSheetCommand_CanExecute(ByVal obj As Object) As Boolean
            ' Ignores the command parameter and checks the tree's current selection, so the
            ' command is enabled only when a sheet, not a group or subsort, is selected.
            Dim obj2 As Object = tvSheets.SelectedItem
            If TypeOf obj2 Is Models.ViewSheetModel Then Return True
            Return False
        End Function

        Private Sub OpenSheetCommand_Execute(ByVal obj As Object)
            OpenSheet()
        End Sub

        Public ReadOnly Property RefreshSheetsCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf RefreshSheetsCommand_Execute, AddressOf RefreshSheetsCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Refresh is always available, even with no selection or an empty tree.
        ''' </summary>
        Private Function RefreshSheetsCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        Private Sub RefreshSheetsCommand_Execute(ByVal obj As Object)
            RefreshAll()
        End Sub

        Public ReadOnly Property CloneSheetCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf CloneSheetCommand_Execute, AddressOf CloneSheetCommand_CanExecute)
            End Get
        End Property

        Private Function CloneSheetCommand_CanExecute(ByVal obj As Object) As Boolean
            Dim obj2 As Object = tvSheets.SelectedItem
            If TypeOf obj2 Is Models.ViewSheetModel Then Return True
            Return False
        End Function

        ''' <summary>
        ''' No sheet is passed with the request, so whatever identifies the target must come from
        ''' the panel handed to the handler; clone, edit and delete share this pattern and the same
        ''' selection rule.
        ''' </summary>
        Private Sub CloneSheetCommand_Execute(ByVal obj As Object)
            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.CloneSheet
            m_ExEvent.Raise()
        End Sub

        Public ReadOnly Property EditSheetCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf EditSheetCommand_Execute, AddressOf EditSheetCommand_CanExecute)
            End Get
        End Property

        Private Function EditSheetCommand_CanExecute(ByVal obj As Object) As Boolean
            Dim obj2 As Object = tvSheets.SelectedItem
            If TypeOf obj2 Is Models.ViewSheetModel Then Return True
            Return False
        End Function

        Private Sub EditSheetCommand_Execute(ByVal obj As Object)
            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.EditSheet
            m_ExEvent.Raise()
        End Sub

        Public ReadOnly Property DeleteSheetCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf DeleteSheetCommand_Execute, AddressOf DeleteSheetCommand_CanExecute)
            End Get
        End Property

        Private Function DeleteSheetCommand_CanExecute(ByVal obj As Object) As Boolean
            Dim obj2 As Object = tvSheets.SelectedItem
            If TypeOf obj2 Is Models.ViewSheetModel Then Return True
            Return False
        End Function

        Private Sub DeleteSheetCommand_Execute(ByVal obj As Object)
            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.DeleteSheet
            m_ExEvent.Raise()
        End Sub

        Public ReadOnly Property SheetCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf SheetCommand_Execute, AddressOf SheetCommand_CanExecute)
            End Get
        End Property

        Private Function SheetCommand_CanExecute(ByVal obj As Object) As Boolean
            Dim obj2 As Object = tvSheets.SelectedItem

            If TypeOf obj2 Is Models.ViewSheetModel Then Return True
            Return False

        End Function

        Private Sub SheetCommand_Execute(ByVal obj As Object)

        End Sub

        Public ReadOnly Property InsertViewsCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf InsertViewsCommand_Execute, AddressOf InsertViewsCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Inserting views does not depend on the tree selection, so the command stays enabled at
        ''' all times.
        ''' </summary>
        Private Function InsertViewsCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        Private Sub InsertViewsCommand_Execute(ByVal obj As Object)

            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.InsertView
            m_ExEvent.Raise()

        End Sub

        Public ReadOnly Property PurgeViewsCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf PurgeViewsCommand_Execute, AddressOf PurgeViewsCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Purging is likewise independent of the selection and is always enabled.
        ''' </summary>
        Private Function PurgeViewsCommand_CanExecute(ByVal obj As Object) As Boolean
            Return True
        End Function

        Private Sub PurgeViewsCommand_Execute(ByVal obj As Object)

            m_Handler.vQuickSheets = Me
            m_Handler.request = QuickSheetsRequest.PurgeViews
            m_ExEvent.Raise()

        End Sub

        Public ReadOnly Property ExpandAllSheetsCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf ExpandAllSheetsCommand_Execute, AddressOf ExpandAllSheetsCommand_CanExecute)
            End Get
        End Property

        Private Function ExpandAllSheetsCommand_CanExecute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Opens every node by setting IsExpanded on the bound models, without calling Revit.
        ''' Example: two groups, each with three subsorts of four sheets, sets 2 + 6 + 24 = 32
        ''' flags.
        ''' </summary>
        Private Sub ExpandAllSheetsCommand_Execute()

            For Each sheetGroup As Models.SheetSortGroup In SheetGroups
                sheetGroup.IsExpanded = True
                For Each subsort As Models.SheetSubsortGroup In sheetGroup.SheetSubsorts
                    subsort.IsExpanded = True
                    For Each sheet As Models.ViewSheetModel In subsort.Sheets
                        sheet.IsExpanded = True
                    Next
                Next
            Next
        End Sub

        Public ReadOnly Property CollapseAllSheetsCommand As Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf CollapseAllSheetsCommand_Execute, AddressOf CollapseAllSheetsCommand_CanExecute)
            End Get
        End Property

        Private Function CollapseAllSheetsCommand_CanExecute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Mirror of expand: clears the flag at every level; an empty SheetGroups makes the loops
        ''' do nothing.
        ''' </summary>
        Private Sub CollapseAllSheetsCommand_Execute()

            For Each sheetGroup As Models.SheetSortGroup In SheetGroups
                sheetGroup.IsExpanded = False
                For Each subsort As Models.SheetSubsortGroup In sheetGroup.SheetSubsorts
                    subsort.IsExpanded = False
                    For Each sheet As Models.ViewSheetModel In subsort.Sheets
                        sheet.IsExpanded = False
                    Next
                Next
            Next
        End Sub

#End Region

    End Class

End Namespace
