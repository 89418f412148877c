' Code-behind for a WPF window in a Revit add-in that lists batch property options and the
' elements each one affects, excludes or includes. Every action follows the same pattern: it sets
' WaitingForRevit, writes a request kind and any inputs onto the one shared handler, then raises
' the external event so Revit runs the handler later in a valid API context. The three data grids
' copy their selections into SelAffectedElements, SelExcludedElements and SelIncludedElements, and
' these gate the Select and Show commands. m_Handler and m_ExEvent must be assigned before
' RefreshAll or any command runs, because they are used without null checks.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views

''' <summary>
''' BatchOptionBrowser.xaml 的互動邏輯
''' </summary>
Public Class BatchOptionBrowser
    ''' <summary>
    ''' One request object shared by every action. Each command overwrites vBatchOptionBrowser and
    ''' request, and some also overwrite SelElems and BatchOptionGuid. If a second command fires
    ''' before Revit processes the first, the second command's values are the ones the handler sees.
    ''' </summary>
    Public m_Handler As BatchOptionBrowserHandler
    ''' <summary>
    ''' Raise only queues the handler with Revit and returns at once, so nothing the handler does
    ''' has happened when a command method returns.
    ''' </summary>
    Public m_ExEvent As ExternalEvent

    '=================================================================
    'Properties

    'Is Revit busy
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' The busy flag that Window_Closing checks. Every request path sets it to True before raising
    ''' the event, and nothing in this class sets it back to False. Because it is a dependency
    ''' property, bindings see each change.
    ''' </summary>
    Public Property WaitingForRevit As Boolean
        Get
            ' GetValue returns Object, and VB converts it implicitly to the declared property
            ' type. Each dependency property getter here relies on this.
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property

    'Error messge
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' The constructor starts this as an empty string, and this class writes nothing else to it.
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    'lspec file
    Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' Registered and exposed for binding, but no code in this class reads or writes it.
    ''' </summary>
    Public Property lspecFile As String
        Get
            Return GetValue(lspecFileProperty)
        End Get
        Set(value As String)
            SetValue(lspecFileProperty, value)
        End Set
    End Property

    'Property options
    Public Shared ReadOnly BatchPropertyOptionsProperty As DependencyProperty = DependencyProperty.Register("BatchPropertyOptions", GetType(ObservableCollection(Of BatchPropertyOpt)), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' The constructor initializes this to an empty collection. This class never fills it directly.
    ''' </summary>
    Public Property BatchPropertyOptions As ObservableCollection(Of BatchPropertyOpt)
        Get
            Return GetValue(BatchPropertyOptionsProperty)
        End Get
        Set(value As ObservableCollection(Of BatchPropertyOpt))
            SetValue(BatchPropertyOptionsProperty, value)
        End Set
    End Property

    'Selected batch property option
    Public Shared ReadOnly SelBatchPropertyOptionProperty As DependencyProperty = DependencyProperty.Register("SelBatchPropertyOption", GetType(BatchPropertyOpt), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' Gates six commands: Edit, Delete, Exclude, Include, RemoveExclude and RemoveInclude. Their
    ''' CanExecute methods return False while this is Nothing.
    ''' </summary>
    Public Property SelBatchPropertyOption As BatchPropertyOpt
        Get
            Return GetValue(SelBatchPropertyOptionProperty)
        End Get
        Set(value As BatchPropertyOpt)
            SetValue(SelBatchPropertyOptionProperty, value)
        End Set
    End Property

    'Selected affected elements
    Public Shared ReadOnly SelAffectedElementsProperty As DependencyProperty = DependencyProperty.Register("SelAffectedElements", GetType(ObservableCollection(Of Element)), GetType(BatchOptionBrowser))
    ''' <summary>
    ''' The selection handler below replaces this with a new collection on every grid selection
    ''' change instead of editing it in place, so the setter and SetValue run each time.
    ''' </summary>
    Public Property SelAffectedElements As ObservableCollection(Of Element)
        Get
            Return GetValue(SelAffectedElementsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(SelAffectedElementsProperty, value)
        End Set
    End Property

    'Selected excluded elements
    Public Shared ReadOnly SelExcludedElementsProperty As DependencyProperty = DependencyProperty.Register("SelExcludedElements", GetType(ObservableCollection(Of Element)), GetType(BatchOptionBrowser))
    Public Property SelExcludedElements As ObservableCollection(Of Element)
        Get
            Return GetValue(SelExcludedElementsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(SelExcludedElementsProperty, value)
        End Set
    End Property

    'Selected included elements
    Public Shared ReadOnly SelIncludedElementsProperty As DependencyProperty = DependencyProperty.Register("SelIncludedElements", GetType(ObservableCollection(Of Element)), GetType(BatchOptionBrowser))
    Public Property SelIncludedElements As ObservableCollection(Of Element)
        Get
            Return GetValue(SelIncludedElementsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(SelIncludedElementsProperty, value)
        End Set
    End Property

    '=================================================================
    'Events
    Public Sub RefreshAll()
        'Start refreshing of all type of data
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' The flag and the handler fields are set before Raise, so the handler sees the full
        ' request whenever Revit gets round to running it.
        m_Handler.request = BatchOptionBrowserRequest.Refresh
        m_ExEvent.Raise()
    End Sub

    'Update SelAffectedElements whenever user changes the selection
    Private Sub dgBatchPropertyOptionAffectedElements_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Starting a fresh collection discards the previous selection. An empty grid selection
        ' leaves Count at 0, which disables the matching Select and Show commands.
        SelAffectedElements = New ObservableCollection(Of Element)
        ' The typed For Each casts each selected row to Element, so a row of any other type would
        ' throw an InvalidCastException here.
        For Each item As Element In dgBatchPropertyOptionAffectedElements.SelectedItems
            SelAffectedElements.Add(item)
        Next
    End Sub

    'Update SelExcludedElements whenever user changes the selection
    Private Sub dgBatchPropertyOptionExcludedElements_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Same replace-then-copy approach as the affected grid. The result feeds the excluded
        ' Select and Show commands.
        SelExcludedElements = New ObservableCollection(Of Element)
        For Each item As Element In dgBatchPropertyOptionExcludedElements.SelectedItems
            SelExcludedElements.Add(item)
        Next
    End Sub

    'Update SelIncludedElements whenever user changes the selection
    Private Sub dgBatchPropertyOptionIncludedElements_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Same replace-then-copy approach. The result feeds the included Select and Show commands.
        SelIncludedElements = New ObservableCollection(Of Element)
        For Each item As Element In dgBatchPropertyOptionIncludedElements.SelectedItems
            SelIncludedElements.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Runs before the window closes and can veto the close.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' While a request is pending, the window stays open, presumably so the handler still has a
        ' live window to report back to.
        If WaitingForRevit = True Then 'Do not close the window if Revit is busy
            ' Setting Cancel keeps the window open. The user must wait until WaitingForRevit is
            ' False.
            e.Cancel = True
        Else 'Clean up anything here
        End If
    End Sub

    '=================================================================
    'Commands
    Public ReadOnly Property AddPropertyOptionCommand() As ICommand
        Get
            ' Each read of this property builds a new RelayCommand. All the command properties
            ' below follow the same pattern.
            Return New RelayCommand(AddressOf AddPropertyOptionCommand_Execute, AddressOf AddPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function AddPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Adding needs no selected option, so this command is always enabled.
        Return True
    End Function

    Private Sub AddPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        m_Handler.request = BatchOptionBrowserRequest.AddPropertyOption
        m_ExEvent.Raise()
    End Sub

    'Edit Property Option
    Public ReadOnly Property EditPropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf EditPropertyOptionCommand_Execute, AddressOf EditPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function EditPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Editing needs an option to edit. With nothing selected, the command stays disabled.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Unlike the element commands, this sets no SelElems or BatchOptionGuid. The handler gets only
    ''' the window reference and the request kind.
    ''' </summary>
    Private Sub EditPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        m_Handler.request = BatchOptionBrowserRequest.EditPropertyOption
        m_ExEvent.Raise()
    End Sub

    'Delete Property Option
    Public ReadOnly Property DeletePropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf DeletePropertyOptionCommand_Execute, AddressOf DeletePropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function DeletePropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' This guard means the Execute method below can dereference SelBatchPropertyOption without
        ' a null check.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub DeletePropertyOptionCommand_Execute(obj As Object)
        ' The prompt names the option as category and name. For example, category "Walls" and
        ' option "Type A" give "Delete Batch Property Option 'Walls : Type A' ?". Choosing No
        ' leaves the flag and the handler untouched. The expression also needs PropertyOpt, Elem
        ' and Category to be non-null.
        If MessageBox.Show("Delete Batch Property Option '" & SelBatchPropertyOption.PropertyOpt.Elem.Category.Name & " : " & SelBatchPropertyOption.Name & "' ?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            WaitingForRevit = True

            'Get external event
            m_Handler.vBatchOptionBrowser = Me
            m_Handler.request = BatchOptionBrowserRequest.DeletePropertyOption
            m_ExEvent.Raise()
        End If
    End Sub


    'Select Affected Elements
    Public ReadOnly Property SelectAffectedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SelectAffectedElementsCommand_Execute, AddressOf SelectAffectedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function SelectAffectedElementsCommand_CanExecute(obj As Object) As Boolean
        ' Reading Count is safe because the constructor and every selection handler leave this
        ' collection non-null.
        If SelAffectedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub SelectAffectedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' ToList copies the current selection into a new List, so later grid clicks do not change
        ' what the handler receives.
        m_Handler.SelElems = SelAffectedElements.ToList
        ' Select requests for affected, excluded and included elements all use SelectElements. The
        ' handler tells them apart only by the list in SelElems.
        m_Handler.request = BatchOptionBrowserRequest.SelectElements
        m_ExEvent.Raise()
    End Sub


    'Show Affected Elements
    Public ReadOnly Property ShowAffectedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ShowAffectedElementsCommand_Execute, AddressOf ShowAffectedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function ShowAffectedElementsCommand_CanExecute(obj As Object) As Boolean
        ' With no affected rows selected, Show is disabled.
        If SelAffectedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ShowAffectedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        m_Handler.SelElems = SelAffectedElements.ToList
        ' ShowElements uses the same SelElems hand-off as SelectElements and differs only in the
        ' request kind.
        m_Handler.request = BatchOptionBrowserRequest.ShowElements
        m_ExEvent.Raise()
    End Sub


    'Select Excluded Elements
    Public ReadOnly Property SelectExcludedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SelectExcludedElementsCommand_Execute, AddressOf SelectExcludedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function SelectExcludedElementsCommand_CanExecute(obj As Object) As Boolean
        ' Enabled only when at least one excluded row is selected.
        If SelExcludedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub SelectExcludedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' Passes a snapshot of the excluded-grid selection.
        m_Handler.SelElems = SelExcludedElements.ToList
        m_Handler.request = BatchOptionBrowserRequest.SelectElements
        m_ExEvent.Raise()
    End Sub


    'Show Excluded Elements
    Public ReadOnly Property ShowExcludedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ShowExcludedElementsCommand_Execute, AddressOf ShowExcludedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function ShowExcludedElementsCommand_CanExecute(obj As Object) As Boolean
        ' Enabled only when at least one excluded row is selected.
        If SelExcludedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ShowExcludedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' The snapshot comes from the excluded grid, with the request kind ShowElements.
        m_Handler.SelElems = SelExcludedElements.ToList
        m_Handler.request = BatchOptionBrowserRequest.ShowElements
        m_ExEvent.Raise()
    End Sub


    'Select Included Elements
    Public ReadOnly Property SelectIncludedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SelectIncludedElementsCommand_Execute, AddressOf SelectIncludedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function SelectIncludedElementsCommand_CanExecute(obj As Object) As Boolean
        ' Enabled only when at least one included row is selected.
        If SelIncludedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub SelectIncludedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' Passes a snapshot of the included-grid selection.
        m_Handler.SelElems = SelIncludedElements.ToList
        m_Handler.request = BatchOptionBrowserRequest.SelectElements
        m_ExEvent.Raise()
    End Sub


    'Show Included Elements
    Public ReadOnly Property ShowIncludedElementsCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ShowIncludedElementsCommand_Execute, AddressOf ShowIncludedElementsCommand_CanExecute)
        End Get
    End Property

    Private Function ShowIncludedElementsCommand_CanExecute(obj As Object) As Boolean
        ' Enabled only when at least one included row is selected.
        If SelIncludedElements.Count < 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ShowIncludedElementsCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' The snapshot comes from the included grid, with the request kind ShowElements.
        m_Handler.SelElems = SelIncludedElements.ToList
        m_Handler.request = BatchOptionBrowserRequest.ShowElements
        m_ExEvent.Raise()
    End Sub


    'Exclude Objects from Property Option
    Public ReadOnly Property ExcludeObjectsFromPropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ExcludeObjectsFromPropertyOptionCommand_Execute, AddressOf ExcludeObjectsFromPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function ExcludeObjectsFromPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Excluding works on a specific option, so the command needs one selected.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ExcludeObjectsFromPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' Clearing SelElems stops an element list left by an earlier Select or Show from reaching
        ' this request. The handler identifies the target by BatchOptionGuid instead.
        m_Handler.SelElems = Nothing
        ' Only the option's Id is passed, not the option object. The option is identified by this
        ' value.
        m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id
        ' ExcludeObjects carries no element list from this window, unlike the Select and Show
        ' requests.
        m_Handler.request = BatchOptionBrowserRequest.ExcludeObjects
        m_ExEvent.Raise()
    End Sub

    'Include Objects with Property Option
    Public ReadOnly Property IncludeObjectsWithPropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf IncludeObjectsWithPropertyOptionCommand_Execute, AddressOf IncludeObjectsWithPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function IncludeObjectsWithPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Including also needs a selected option.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub IncludeObjectsWithPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' Clears any leftover element list, as the exclude command does.
        m_Handler.SelElems = Nothing
        m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id
        ' Same shape as the exclude request, differing only in the request kind.
        m_Handler.request = BatchOptionBrowserRequest.IncludeObjects
        m_ExEvent.Raise()
    End Sub


    'Remove Excluded Objects from Property Option
    Public ReadOnly Property RemoveExcludeObjectsFromPropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveExcludeObjectsFromPropertyOptionCommand_Execute, AddressOf RemoveExcludeObjectsFromPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveExcludeObjectsFromPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Needs a selected option, whose Id becomes BatchOptionGuid.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub RemoveExcludeObjectsFromPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' These option-scoped requests always send SelElems as Nothing.
        m_Handler.SelElems = Nothing
        m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id
        ' The counterpart to ExcludeObjects, with identical inputs.
        m_Handler.request = BatchOptionBrowserRequest.RemoveExcludeObjects
        m_ExEvent.Raise()
    End Sub

    'Remove Included Objects with Property Option
    Public ReadOnly Property RemoveIncludeObjectsWithPropertyOptionCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveIncludeObjectsWithPropertyOptionCommand_Execute, AddressOf RemoveIncludeObjectsWithPropertyOptionCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveIncludeObjectsWithPropertyOptionCommand_CanExecute(obj As Object) As Boolean
        ' Needs a selected option, like the other option-scoped commands.
        If SelBatchPropertyOption Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub RemoveIncludeObjectsWithPropertyOptionCommand_Execute(obj As Object)
        WaitingForRevit = True

        'Get external event
        m_Handler.vBatchOptionBrowser = Me
        ' Again clears SelElems so no element snapshot goes with an option-scoped request.
        m_Handler.SelElems = Nothing
        m_Handler.BatchOptionGuid = SelBatchPropertyOption.Id
        ' The counterpart to IncludeObjects, with identical inputs.
        m_Handler.request = BatchOptionBrowserRequest.RemoveIncludeObjects
        m_ExEvent.Raise()
    End Sub

    '=================================================================
    'New BatchOptionBrowser
    Public Sub New()
        InitializeComponent()

        'Initialize properties
        BatchPropertyOptions = New ObservableCollection(Of BatchPropertyOpt)
        ' These three start non-empty-safe, as empty collections, so the CanExecute checks on
        ' Count work before the user selects anything.
        SelAffectedElements = New ObservableCollection(Of Element)
        SelExcludedElements = New ObservableCollection(Of Element)
        SelIncludedElements = New ObservableCollection(Of Element)
        ' Starts as an empty string rather than Nothing.
        ErrorMessage = ""

        ' Binding the window to itself lets XAML bindings resolve the dependency properties and
        ' command properties on this class directly. It comes after the properties are set, so the
        ' first bindings see initialized values.
        Me.DataContext = Me
    End Sub

End Class
End Namespace
