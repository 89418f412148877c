' Code-behind for three WPF windows in a Revit add-in: a solve-history browser and two small modal
' picker dialogs. SolveHistory never touches the Revit document itself. Each action sets
' WaitingForRevit, stores itself and a SolveHistoryRequest on the shared handler, then raises an
' ExternalEvent so Revit calls the handler later, when the API can be used. Tree and grid
' selections are mirrored into dependency properties that the command CanExecute checks read.
' SelectTextFromList and SelectCategories bind to themselves, fill their list in the constructor
' and report OK or Cancel through DialogResult.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Views
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Interaction logic for SolveHistory.xaml
''' </summary>
Partial Public Class SolveHistory

#Region "Revit Communication"

    ''' <summary>
    ''' Handler shared with m_ExEvent; every request method writes vSolveHistory and request here
    ''' before raising, so assigning request again before Revit runs the handler replaces the
    ''' earlier request kind.
    ''' </summary>
    Public m_Handler As SolveHistoryHandler

    '  Defining the communication bridge
    Public m_ExEvent As ExternalEvent

#End Region

#Region "Properties"
    ''' <summary>
    ''' Set to True just before each request is queued; this class never sets it back to False.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SolveHistory))
    Public Property WaitingForRevit As Boolean
        Get
            Return CBool(GetValue(WaitingForRevitProperty))
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Groups shown in the tree; the tree selection handler walks this collection to find the
    ''' selected log, and the constructor starts it empty rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly SolveLogGroupsProperty As DependencyProperty = DependencyProperty.Register("SolveLogGroups", GetType(ObservableCollection(Of SolveLogGroup)), GetType(SolveHistory))

    Public Property SolveLogGroups As ObservableCollection(Of SolveLogGroup)
        Get
            Return GetValue(SolveLogGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of SolveLogGroup))
            SetValue(SolveLogGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SolveLogsProperty As DependencyProperty = DependencyProperty.Register("SolveLogs", GetType(ObservableCollection(Of SolveLog)), GetType(SolveHistory))

    Public Property SolveLogs As ObservableCollection(Of SolveLog)
        Get
            Return GetValue(SolveLogsProperty)
        End Get
        Set(value As ObservableCollection(Of SolveLog))
            SetValue(SolveLogsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The single log picked in the tree, or Nothing when the selected tree item is not a log.
    ''' </summary>
    Public Shared ReadOnly SelSolveLogProperty As DependencyProperty = DependencyProperty.Register("SelSolveLog", GetType(SolveLog), GetType(SolveHistory))

    Public Property SelSolveLog As SolveLog
        Get
            Return GetValue(SelSolveLogProperty)
        End Get
        Set(value As SolveLog)
            SetValue(SelSolveLogProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Rows currently selected in dgSolveLogs, rebuilt as a new collection on every selection
    ''' change; the purge command is enabled only while it has items.
    ''' </summary>
    Public Shared ReadOnly SelSolveLogsProperty As DependencyProperty = DependencyProperty.Register("SelSolveLogs", GetType(ObservableCollection(Of SolveLog)), GetType(SolveHistory))

    Public Property SelSolveLogs As ObservableCollection(Of SolveLog)
        Get
            Return GetValue(SelSolveLogsProperty)
        End Get
        Set(value As ObservableCollection(Of SolveLog))
            SetValue(SelSolveLogsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelRevitFailureProperty As DependencyProperty = DependencyProperty.Register("SelRevitFailure", GetType(FailureMessageModel), GetType(SolveHistory))

    Public Property SelRevitFailure As FailureMessageModel
        Get
            Return GetValue(SelRevitFailureProperty)
        End Get
        Set(value As FailureMessageModel)
            SetValue(SelRevitFailureProperty, value)
        End Set
    End Property

#End Region

#Region "Methods"

    Private Sub Refresh_Click(sender As Object, e As Windows.RoutedEventArgs)
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Public so other code can trigger a reload; the handler fields are filled before Raise, so
    ''' that when Revit runs the handler it finds this window and the Refresh request.
    ''' </summary>
    Public Sub RefreshAll()
        WaitingForRevit = True
        'Set the request and tell Revit to execute 
        m_Handler.vSolveHistory = Me
        m_Handler.request = SolveHistoryRequest.Refresh
        m_ExEvent.Raise()
    End Sub

    ''' <summary>
    ''' Clears the selection first, then takes the first log flagged IsSelected across all groups;
    ''' if a group node rather than a log was clicked, no log matches and SelSolveLog stays Nothing.
    ''' Example: group A holds a1 and a2, and selecting a2 skips a1, sets SelSolveLog to a2 and
    ''' returns.
    ''' </summary>
    Private Sub tvSolveLogGroups_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        SelSolveLog = Nothing
        For Each slg As SolveLogGroup In SolveLogGroups
            For Each slog As SolveLog In slg.SolveLogs
                If slog.IsSelected Then
                    If Not slog.Equals(SelSolveLog) Then
                        SelSolveLog = slog
                    End If
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Assigning a new collection instead of clearing the old one changes the dependency property,
    ''' so bindings see a new value; selecting three rows yields a fresh collection of three logs.
    ''' </summary>
    Private Sub dgSolveLogs_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
        SelSolveLogs = New ObservableCollection(Of SolveLog)

        For Each slog As SolveLog In dgSolveLogs.SelectedItems
            SelSolveLogs.Add(slog)
        Next
    End Sub

    ''' <summary>
    ''' Each read builds a new RelayCommand; the setter discards its value, so a binding that writes
    ''' back has no effect.
    ''' </summary>
    Property PurgeSolveLogsCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf PurgeSolveLogsCommand_Execute, AddressOf PurgeSolveLogsCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    ''' <summary>
    ''' SelSolveLogs is never Nothing here, because the constructor and the grid handler always
    ''' assign a collection; zero selected rows disables purging.
    ''' </summary>
    Private Function PurgeSolveLogsCommand_CanExecute(obj As Object) As Boolean
        If SelSolveLogs.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Private Sub PurgeSolveLogsCommand_Execute(obj As Object)
        ' The count in the prompt comes straight from the grid, which matches SelSolveLogs after
        ' the last selection change; answering No queues nothing and leaves WaitingForRevit
        ' unchanged.
        If MessageBox.Show("Purge (" & dgSolveLogs.SelectedItems.Count & ") Solve Logs?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            WaitingForRevit = True
            'Set the request and tell Revit to execute 
            m_Handler.vSolveHistory = Me
            m_Handler.request = SolveHistoryRequest.PurgeSolveLogs
            m_ExEvent.Raise()
        End If

    End Sub

    Property SelectFailingElementsCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectFailingElementsCommand_Execute, AddressOf SelectFailingElementsCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    ''' <summary>
    ''' Selecting and showing failing elements are enabled only while dgFailingElements has at least
    ''' one selected row.
    ''' </summary>
    Private Function SelectFailingElementsCommand_CanExecute(obj As Object) As Boolean
        If dgFailingElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' No element data travels with the request; the handler receives only this window and the
    ''' request kind.
    ''' </summary>
    Private Sub SelectFailingElementsCommand_Execute(obj As Object)
        WaitingForRevit = True
        'Set the request and tell Revit to execute 
        m_Handler.vSolveHistory = Me
        m_Handler.request = SolveHistoryRequest.SelectFailingElements
        m_ExEvent.Raise()
    End Sub


    Property ShowFailingElementsCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf ShowFailingElementsCommand_Execute, AddressOf ShowFailingElementsCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function ShowFailingElementsCommand_CanExecute(obj As Object) As Boolean
        If dgFailingElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    Private Sub ShowFailingElementsCommand_Execute(obj As Object)
        WaitingForRevit = True
        'Set the request and tell Revit to execute 
        m_Handler.vSolveHistory = Me
        m_Handler.request = SolveHistoryRequest.ShowFailingElements
        m_ExEvent.Raise()
    End Sub


    Property SelectAdditionalElementsCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectAdditionalElementsCommand_Execute, AddressOf SelectAdditionalElementsCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    ''' <summary>
    ''' Same rule as the failing-elements commands, but checked against dgAdditionalElements.
    ''' </summary>
    Private Function SelectAdditionalElementsCommand_CanExecute(obj As Object) As Boolean
        If dgAdditionalElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    Private Sub SelectAdditionalElementsCommand_Execute(obj As Object)
        WaitingForRevit = True
        'Set the request and tell Revit to execute 
        m_Handler.vSolveHistory = Me
        m_Handler.request = SolveHistoryRequest.SelectAdditionalElements
        m_ExEvent.Raise()
    End Sub


    Property ShowAdditionalElementsCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf ShowAdditionalElementsCommand_Execute, AddressOf ShowAdditionalElementsCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function ShowAdditionalElementsCommand_CanExecute(obj As Object) As Boolean
        If dgAdditionalElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same request pattern as the other commands; only the request kind differs.
    ''' </summary>
    Private Sub ShowAdditionalElementsCommand_Execute(obj As Object)
        WaitingForRevit = True
        'Set the request and tell Revit to execute 
        m_Handler.vSolveHistory = Me
        m_Handler.request = SolveHistoryRequest.ShowAdditionalElements
        m_ExEvent.Raise()
    End Sub

    ''' <summary>
    ''' The collections are created before DataContext is set, so the first bindings and CanExecute
    ''' checks never see Nothing; DataContext = Me makes the XAML bind to this window's own
    ''' properties.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SolveLogGroups = New ObservableCollection(Of SolveLogGroup)
        SolveLogs = New ObservableCollection(Of SolveLog)
        SelSolveLogs = New ObservableCollection(Of SolveLog)
        DataContext = Me

    End Sub

#End Region

End Class

''' <summary>
''' Interaction logic for SelectTextFromList.xaml
''' </summary>
Partial Public Class SelectTextFromList

#Region "Properties"

    ''' <summary>
    ''' Choices shown in the list, filled once by the constructor.
    ''' </summary>
    Public Shared ReadOnly TextsProperty As DependencyProperty = DependencyProperty.Register("Texts", GetType(ObservableCollection(Of String)), GetType(SelectTextFromList))
    Public Property Texts As ObservableCollection(Of String)
        Get
            Return GetValue(TextsProperty)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(TextsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This class never writes it, so it changes only when something outside this code-behind sets
    ''' it.
    ''' </summary>
    Public Shared ReadOnly SelTextProperty As DependencyProperty = DependencyProperty.Register("SelText", GetType(String), GetType(SelectTextFromList))
    Public Property SelText As String
        Get
            Return GetValue(SelTextProperty)
        End Get
        Set(value As String)
            SetValue(SelTextProperty, value)
        End Set
    End Property

#End Region

#Region "Methods"

    Property OkCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' WPF accepts DialogResult only on a window opened with ShowDialog and throws
    ''' InvalidOperationException otherwise; ShowDialog then returns True to the caller.
    ''' </summary>
    Private Sub OkCommand_Execute(obj As Object)
        DialogResult = True
        Close()
    End Sub

    Property CancelCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' False makes ShowDialog return False, so the caller can tell Cancel apart from OK.
    ''' </summary>
    Private Sub CancelCommand_Execute(obj As Object)
        DialogResult = False
        Close()
    End Sub


    ''' <summary>
    ''' The list is copied into a new ObservableCollection, so later changes to _texts do not appear
    ''' in the dialog; passing Nothing makes that constructor throw ArgumentNullException.
    ''' </summary>
    Sub New(_texts As List(Of String))
        InitializeComponent()
        Texts = New ObservableCollection(Of String)(_texts)
        DataContext = Me
    End Sub

#End Region

End Class

''' <summary>
''' Interaction logic for SelectCategories.xaml
''' </summary>
Partial Public Class SelectCategories

#Region "Properties"

    ''' <summary>
    ''' One CategoryModel per document category, each built with True as its second argument; the OK
    ''' and Cancel commands only close the dialog, and reading this collection afterwards is left to
    ''' the caller.
    ''' </summary>
    Public Shared ReadOnly CategoriesProperty As DependencyProperty = DependencyProperty.Register("Categories", GetType(ObservableCollection(Of CategoryModel)), GetType(SelectCategories))
    Public Property Categories As ObservableCollection(Of CategoryModel)
        Get
            Return GetValue(CategoriesProperty)
        End Get
        Set(value As ObservableCollection(Of CategoryModel))
            SetValue(CategoriesProperty, value)
        End Set
    End Property

#End Region

#Region "Methods"

    Property OkCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub OkCommand_Execute(obj As Object)
        DialogResult = True
        Close()
    End Sub

    Property CancelCommand As Input.ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
        Set(value As Input.ICommand)
        End Set
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(obj As Object)
        DialogResult = False
        Close()
    End Sub


    ''' <summary>
    ''' Document.Settings.Categories yields the document's top-level categories, so subcategories
    ''' are not listed; the LINQ query orders them by Name before they are wrapped, so the list
    ''' appears alphabetically.
    ''' </summary>
    Sub New(doc As Document)
        InitializeComponent()
        Categories = New ObservableCollection(Of CategoryModel)
        For Each cat As Category In From tmpCat As Category In doc.Settings.Categories Order By tmpCat.Name
            Categories.Add(New CategoryModel(cat, True))
        Next
        DataContext = Me
    End Sub

#End Region

End Class
End Namespace
