' Backs a WPF window that lists option tools and their Revit elements, holding every filter and
' selection in dependency properties that its XAML binds to through a DataContext set to the
' window itself. The ten per-type Show flags and the ShowAllTypes master flag keep each other in
' step through change callbacks, and the category list and ShowAllCategories do the same, with the
' private IsUserCheck flag stopping each side from echoing back into the other. Actions that need
' Revit do no model work here: each stores this window and a request code on m_Handler, sets
' WaitingForRevit and raises m_ExEvent, so Revit runs the handler later in its own API context.
' Grid selection handlers copy the selected rows into SelOptionTools and SelOptionToolElements,
' which the command can-execute checks then read.
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports System.Collections.ObjectModel
Imports LotSpec.Revit.Handlers
Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit.UI

Namespace Views
''' <summary>
''' Window code-behind whose Revit-bound paths (RefreshAll, double-clicks and the command executes)
''' all dereference m_Handler and m_ExEvent, so the creator has to assign both before any of those
''' run.
''' </summary>
Public Class OptionBrowser

    ''' <summary>
    ''' Receives the request code, the EditSelElemsOnly flag and a reference to this window just
    ''' before each raise; the field holds one handler, so each call overwrites the values the
    ''' previous call stored on it.
    ''' </summary>
    Public m_Handler As OptionBrowserHandler
    ''' <summary>
    ''' Revit external event paired with m_Handler; Raise only queues the request, so the handler
    ''' runs after the calling method has already returned.
    ''' </summary>
    Public m_ExEvent As ExternalEvent

#Region "Properties"

    'Document

    Public Property WaitingForRevit As Boolean
        Get
            Return CBool(GetValue(WaitingForRevitProperty))
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Set to True by every method that raises m_ExEvent; this class never sets it back to False.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(WaitingForRevit), GetType(Boolean), GetType(OptionBrowser))

    Public Property lspecFile As String
        Get
            Return CStr(GetValue(lspecFileProperty))
        End Get
        Set(value As String)
            SetValue(lspecFileProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Path passed to the rule builder and the option group lookup in RuleBuilder_Click; the
    ''' constructor gives it no value, so it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Shared ReadOnly lspecFileProperty As System.Windows.DependencyProperty =
        DependencyProperty.Register(NameOf(lspecFile), GetType(String),
        GetType(OptionBrowser))

    'options

    Public Property ShowAllTypes As Boolean
        Get
            Return CBool(GetValue(ShowAllTypesProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowAllTypesProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Master flag for the ten per-type Show flags below; its callback pushes its value to all ten,
    ''' and OnShowOptionTypeChanged sets it to True only when all ten are True.
    ''' </summary>
    Public Shared ReadOnly ShowAllTypesProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowAllTypes), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowAllTypesPropertyChanged))

    ''' <summary>
    ''' Re-entrancy guard shared by all three change callbacks and Category_Click: while it is
    ''' False, a callback fired because another callback or Category_Click set a property does
    ''' nothing, so the master flags and their members cannot bounce values back and forth.
    ''' </summary>
    Private IsUserCheck As Boolean = True

    ''' <summary>
    ''' WPF calls this only when the effective value changes, so assigning ShowAllTypes its current
    ''' value does not reset the ten flags.
    ''' </summary>
    Private Shared Sub OnShowAllTypesPropertyChanged(ByVal d As DependencyObject,
    ByVal e As DependencyPropertyChangedEventArgs)
        Dim vOptBrowser As OptionBrowser = CType(d, OptionBrowser)
        If vOptBrowser.IsUserCheck = True Then
            ' Lowered before the ten assignments because each one fires OnShowOptionTypeChanged;
            ' with the guard up, those calls would recompute ShowAllTypes from a half-updated set
            ' of flags and write it back in the middle of this loop.
            vOptBrowser.IsUserCheck = False
            If vOptBrowser.ShowAllTypes = True Then
                vOptBrowser.ShowObjectOptions = True
                vOptBrowser.ShowPropertyOptions = True
                vOptBrowser.ShowTextOptions = True
                vOptBrowser.ShowTransformOptions = True
                vOptBrowser.ShowScopeBoxOptions = True
                vOptBrowser.ShowGlobalParameterOptions = True
                vOptBrowser.ShowExtOpeningAutoDims = True
                vOptBrowser.ShowWorksetOptions = True
                vOptBrowser.ShowIntAutoDimLines = True
                vOptBrowser.ShowIntAutoDimWallOverrides = True
            Else
                vOptBrowser.ShowObjectOptions = False
                vOptBrowser.ShowPropertyOptions = False
                vOptBrowser.ShowTextOptions = False
                vOptBrowser.ShowTransformOptions = False
                vOptBrowser.ShowScopeBoxOptions = False
                vOptBrowser.ShowGlobalParameterOptions = False
                vOptBrowser.ShowExtOpeningAutoDims = False
                vOptBrowser.ShowWorksetOptions = False
                vOptBrowser.ShowIntAutoDimLines = False
                vOptBrowser.ShowIntAutoDimWallOverrides = False
            End If
            ' Restored only on this path; when the guard was already False the whole callback is
            ' skipped, and whichever code lowered it raises it again.
            vOptBrowser.IsUserCheck = True
        End If
    End Sub

    Public Property ShowObjectOptions As Boolean
        Get
            Return CBool(GetValue(ShowObjectOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowObjectOptionsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Each of the ten per-type flags from here down to ShowIntAutoDimWallOverrides registers the
    ''' same OnShowOptionTypeChanged callback, so a change to any one of them re-evaluates
    ''' ShowAllTypes.
    ''' </summary>
    Public Shared ReadOnly ShowObjectOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowObjectOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowPropertyOptions As Boolean
        Get
            Return CBool(GetValue(ShowPropertyOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowPropertyOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowPropertyOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowPropertyOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowTextOptions As Boolean
        Get
            Return CBool(GetValue(ShowTextOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowTextOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowTextOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowTextOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowTransformOptions As Boolean
        Get
            Return CBool(GetValue(ShowTransformOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowTransformOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowTransformOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowTransformOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowScopeBoxOptions As Boolean
        Get
            Return CBool(GetValue(ShowScopeBoxOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowScopeBoxOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowScopeBoxOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowScopeBoxOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowGlobalParameterOptions As Boolean
        Get
            Return CBool(GetValue(ShowGlobalParameterOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowGlobalParameterOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowGlobalParameterOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowGlobalParameterOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowExtOpeningAutoDims As Boolean
        Get
            Return CBool(GetValue(ShowExtOpeningAutoDimsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowExtOpeningAutoDimsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowExtOpeningAutoDimsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowExtOpeningAutoDims), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowWorksetOptions As Boolean
        Get
            Return CBool(GetValue(ShowWorksetOptionsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowWorksetOptionsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowWorksetOptionsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowWorksetOptions), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowIntAutoDimLines As Boolean
        Get
            Return CBool(GetValue(ShowIntAutoDimLinesProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowIntAutoDimLinesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowIntAutoDimLinesProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowIntAutoDimLines), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Public Property ShowIntAutoDimWallOverrides As Boolean
        Get
            Return CBool(GetValue(ShowIntAutoDimWallOverridesProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowIntAutoDimWallOverridesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowIntAutoDimWallOverridesProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowIntAutoDimWallOverrides), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowOptionTypeChanged))

    Private Shared Sub OnShowOptionTypeChanged(ByVal d As DependencyObject,
    ByVal e As DependencyPropertyChangedEventArgs)
        Dim vOptBrowser As OptionBrowser = CType(d, OptionBrowser)
        If vOptBrowser.IsUserCheck = True Then
            ' Example: with all ten flags True and ShowAllTypes True, unchecking ShowTextOptions
            ' lands here, fails the AndAlso chain and sets ShowAllTypes to False; that fires
            ' OnShowAllTypesPropertyChanged, but the guard is down, so the other nine flags stay
            ' True.
            vOptBrowser.IsUserCheck = False
            ' Adding an eleventh type flag means adding it to this chain and to both branches of
            ' OnShowAllTypesPropertyChanged, or the master flag will not track it.
            If vOptBrowser.ShowObjectOptions = True AndAlso
        vOptBrowser.ShowPropertyOptions = True AndAlso
        vOptBrowser.ShowTextOptions = True AndAlso
        vOptBrowser.ShowTransformOptions = True AndAlso
        vOptBrowser.ShowScopeBoxOptions = True AndAlso
        vOptBrowser.ShowGlobalParameterOptions = True AndAlso
        vOptBrowser.ShowExtOpeningAutoDims = True AndAlso
        vOptBrowser.ShowWorksetOptions = True AndAlso
        vOptBrowser.ShowIntAutoDimLines = True AndAlso
        vOptBrowser.ShowIntAutoDimWallOverrides = True Then
                vOptBrowser.ShowAllTypes = True
            Else
                vOptBrowser.ShowAllTypes = False
            End If
            vOptBrowser.IsUserCheck = True
        End If
    End Sub

    'Option Types
    'Option Type Filters
    Public Property ActiveViewOnly As Boolean
        Get
            Return CBool(GetValue(ActiveViewOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(ActiveViewOnlyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' No change callback; the value is only stored for bindings, and the constructor leaves it at
    ''' the Boolean default of False.
    ''' </summary>
    Public Shared ReadOnly ActiveViewOnlyProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ActiveViewOnly), GetType(Boolean),
    GetType(OptionBrowser))

    'Global Parameter Scope
    Public Property SearchScope As String
        Get
            Return CStr(GetValue(SearchScopeProperty))
        End Get
        Set(value As String)
            SetValue(SearchScopeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string from the constructor rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly SearchScopeProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(SearchScope), GetType(String),
    GetType(OptionBrowser))

    'Global Parameter Condition Contains
    Public Property ConditionContains As String
        Get
            Return CStr(GetValue(ConditionContainsProperty))
        End Get
        Set(value As String)
            SetValue(ConditionContainsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Holds rule text; RuleBuilder_Click parses it into an OptRule to seed the dialog and
    ''' overwrites it with the dialog's rule string when the user confirms.
    ''' </summary>
    Public Shared ReadOnly ConditionContainsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ConditionContains), GetType(String),
    GetType(OptionBrowser))

    'Element Categories
    Public Property ShowAllCategories As Boolean
        Get
            Return CBool(GetValue(ShowAllCategoriesProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowAllCategoriesProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Master check box for Categories; it and each CategoryModel.IsChecked stay in step through
    ''' the callback below and Category_Click.
    ''' </summary>
    Public Shared ReadOnly ShowAllCategoriesProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(ShowAllCategories), GetType(Boolean),
    GetType(OptionBrowser), New FrameworkPropertyMetadata(AddressOf OnShowAllCategoriesPropertyChanged))

    ''' <summary>
    ''' Pushes the master value down to each category. Skipped when Category_Click is the one
    ''' setting ShowAllCategories, so unchecking one category turns the master off without
    ''' unchecking the rest.
    ''' </summary>
    Private Shared Sub OnShowAllCategoriesPropertyChanged(ByVal d As DependencyObject,
    ByVal e As DependencyPropertyChangedEventArgs)
        Dim vOptBrowser As OptionBrowser = CType(d, OptionBrowser)
        If vOptBrowser.IsUserCheck = True Then
            vOptBrowser.IsUserCheck = False
            ' On an empty Categories collection the loop does nothing and only the master flag
            ' changes.
            For Each vCategory As CategoryModel In vOptBrowser.Categories
                vCategory.IsChecked = vOptBrowser.ShowAllCategories
            Next
            vOptBrowser.IsUserCheck = True
        End If
    End Sub

    ''' <summary>
    ''' Category rows shown in the window; created empty by the constructor, and this class never
    ''' adds to it.
    ''' </summary>
    Public Property Categories As ObservableCollection(Of CategoryModel)
        Get
            Return CType(GetValue(CategoriesProperty), ObservableCollection(Of CategoryModel))
        End Get
        Set(value As ObservableCollection(Of CategoryModel))
            SetValue(CategoriesProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CategoriesProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(Categories), GetType(ObservableCollection(Of CategoryModel)),
    GetType(OptionBrowser))

    'OptionTools

    Public Property OptionTools As ObservableCollection(Of OptionTool)
        Get
            Return CType(GetValue(OptionToolsProperty), ObservableCollection(Of OptionTool))
        End Get
        Set(value As ObservableCollection(Of OptionTool))
            SetValue(OptionToolsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Full list of option tools; created empty by the constructor and never filled by this class.
    ''' </summary>
    Public Shared ReadOnly OptionToolsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(OptionTools), GetType(ObservableCollection(Of OptionTool)),
    GetType(OptionBrowser))

    'Current OptionTool Scope
    Public Property SelOptionTool As OptionTool
        Get
            Return CType(GetValue(SelOptionToolProperty), OptionTool)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Single current option tool whose Type the double-click handlers and every edit or remove
    ''' can-execute check read; this class itself never assigns it.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(SelOptionTool), GetType(OptionTool),
    GetType(OptionBrowser))

    Public Property SelOptionTools As ObservableCollection(Of OptionTool)
        Get
            Return CType(GetValue(SelOptionToolsProperty), ObservableCollection(Of OptionTool))
        End Get
        Set(value As ObservableCollection(Of OptionTool))
            SetValue(SelOptionToolsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Snapshot of the tool grid's multi-selection, replaced by a new collection on every selection
    ''' change; its Count decides whether edit and remove are offered.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(SelOptionTools), GetType(ObservableCollection(Of OptionTool)),
    GetType(OptionBrowser))

    'Elements
    Public Property SelOptionToolElement As Autodesk.Revit.DB.Element
        Get
            Return CType(GetValue(SelOptionToolElementProperty), Autodesk.Revit.DB.Element)
        End Get
        Set(value As Autodesk.Revit.DB.Element)
            SetValue(SelOptionToolElementProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Single element value that no code in this class assigns.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolElementProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(SelOptionToolElement), GetType(Autodesk.Revit.DB.Element),
    GetType(OptionBrowser))

    Public Property SelOptionToolElements As ObservableCollection(Of Autodesk.Revit.DB.Element)
        Get
            Return CType(GetValue(SelOptionToolElementsProperty), ObservableCollection(Of Autodesk.Revit.DB.Element))
        End Get
        Set(value As ObservableCollection(Of Autodesk.Revit.DB.Element))
            SetValue(SelOptionToolElementsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Snapshot of the element grid's selection, rebuilt the same way as SelOptionTools; the
    ''' selected-element edit and remove commands need at least one item in it.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolElementsProperty As System.Windows.DependencyProperty =
    DependencyProperty.Register(NameOf(SelOptionToolElements), GetType(ObservableCollection(Of Autodesk.Revit.DB.Element)),
    GetType(OptionBrowser))

#End Region

    ''' <summary>
    ''' Public entry point for a full reload; unlike the edit and remove paths it does not set
    ''' EditSelElemsOnly, so the value left by the previous request stays on the handler.
    ''' </summary>
    Public Sub RefreshAll()
        WaitingForRevit = True
        ' The window reference and request code have to be stored before Raise, because the
        ' handler reads them when Revit gets to it, not during this call.
        m_Handler.vOptionBrowser = Me
        m_Handler.request = OptionBrowserRequest.Refresh
        m_ExEvent.Raise()
    End Sub

    ''' <summary>
    ''' Recomputes the master check box after a single category is toggled: the first unchecked
    ''' category makes ShowAllCategories False and returns early, and reaching the end means every
    ''' category is checked. Example: with three categories and the second just unchecked, the loop
    ''' stops at the second and sets the master False while the first and third keep their checks.
    ''' </summary>
    Private Sub Category_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Guard lowered first so that setting ShowAllCategories here does not run the callback
        ' that would rewrite every category; both exit paths raise it again.
        IsUserCheck = False
        For Each item As CategoryModel In Categories
            If item.IsChecked = False Then
                ShowAllCategories = False
                IsUserCheck = True
                Return
            End If
        Next
        ' Also reached when Categories is empty, which sets the master to True.
        ShowAllCategories = True
        IsUserCheck = True
    End Sub

    ''' <summary>
    ''' Opens the rule dialog modally, seeded from lspecFile and the current ConditionContains text.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim vRuleBuilder As New Common.Views.RuleBuilder(lspecFile)
        vRuleBuilder.Rule = New Common.Models.OptRule(lspecFile, ConditionContains)
        ' Option groups are loaded fresh from lspecFile on every click.
        vRuleBuilder.OptGroups = Common.LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        ' ShowDialog returns a nullable Boolean; only an explicit True writes back, so closing or
        ' cancelling leaves ConditionContains unchanged.
        If vRuleBuilder.ShowDialog = True Then
            ConditionContains = vRuleBuilder.Rule.GetRuleString
        End If
        ' Focus returns to the rule text box whether or not the dialog was confirmed.
        tbRule.Focus()
    End Sub

    Private Sub dgOptionTools_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        ' A new collection is assigned rather than the old one cleared, so the dependency property
        ' value itself changes and bindings on SelOptionTools receive a new instance; items follow
        ' the order of SelectedItems.
        SelOptionTools = New ObservableCollection(Of OptionTool)
        For Each item As OptionTool In dgOptionTools.SelectedItems
            SelOptionTools.Add(item)
        Next
    End Sub

    Private Sub dgOptionToolElements_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        ' Same rebuild as the tool grid handler, feeding the selected-element commands and the
        ' element double-click.
        SelOptionToolElements = New ObservableCollection(Of Autodesk.Revit.DB.Element)
        For Each item As Autodesk.Revit.DB.Element In dgOptionToolElements.SelectedItems
            SelOptionToolElements.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Double-click edits the whole option tool only when exactly one tool row is selected, and
    ''' never for a workset option.
    ''' </summary>
    Private Sub dgOptionTools_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If SelOptionTools.Count = 1 Then
            ' The type test reads SelOptionTool, not the item held in SelOptionTools.
            If SelOptionTool.Type <> OptionToolType.WorksetOption Then
                EditOptionTool()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queues an edit of the whole option tool; EditSelElemsOnly False is the only thing separating
    ''' it from EditOptionToolSelElems, which sends the same EditOptionTool request.
    ''' </summary>
    Private Sub EditOptionTool()
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        m_Handler.EditSelElemsOnly = False
        m_Handler.request = OptionBrowserRequest.EditOptionTool
        m_ExEvent.Raise()
    End Sub

    ''' <summary>
    ''' Needs at least one selected element, then edits only those elements, again skipping workset
    ''' options.
    ''' </summary>
    Private Sub dgOptionToolElements_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        If SelOptionToolElements.Count > 0 Then
            If SelOptionTool.Type <> OptionToolType.WorksetOption Then
                EditOptionToolSelElems()
            End If
        End If
    End Sub

    Private Sub EditOptionToolSelElems()
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        ' True here tells the handler that this EditOptionTool request covers the selected
        ' elements only.
        m_Handler.EditSelElemsOnly = True
        m_Handler.request = OptionBrowserRequest.EditOptionTool
        m_ExEvent.Raise()
    End Sub

#Region "Buttons that call Revit"


    ''' <summary>
    ''' Each read of this property builds a new RelayCommand pairing the execute and can-execute
    ''' methods below; every command in this region follows the same pattern.
    ''' </summary>
    Public ReadOnly Property EditOptionToolCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf EditOptionToolCommand_Execute, AddressOf EditOptionToolCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Offered only for exactly one selected tool that is neither a workset option nor an
    ''' IntAutoDimLine; Count is tested first, so SelOptionTool is read only once the
    ''' single-selection test has passed.
    ''' </summary>
    Private Function EditOptionToolCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelOptionTools.Count <> 1 Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.WorksetOption Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.IntAutoDimLine Then
            Return False
        End If
        Return True
    End Function

    Private Sub EditOptionToolCommand_Execute(ByVal obj As Object)
        EditOptionTool()
    End Sub

    Public ReadOnly Property EditOptionToolSelElemsCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf EditOptionToolSelElemsCommand_Execute, AddressOf EditOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Same type exclusions as the edit command above, but keyed on the element selection: one or
    ''' more selected elements is enough.
    ''' </summary>
    Private Function EditOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelOptionToolElements.Count < 1 Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.WorksetOption Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.IntAutoDimLine Then
            Return False
        End If
        Return True
    End Function

    Private Sub EditOptionToolSelElemsCommand_Execute(ByVal obj As Object)
        EditOptionToolSelElems()
    End Sub

    Public ReadOnly Property RemoveOptionToolCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolCommand_Execute, AddressOf RemoveOptionToolCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Remove accepts one or more selected tools, where edit needs exactly one; the type checks
    ''' still look only at SelOptionTool.
    ''' </summary>
    Private Function RemoveOptionToolCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelOptionTools.Count < 1 Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.WorksetOption Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.IntAutoDimLine Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' EditSelElemsOnly False is the only difference from RemoveOptionToolSelElemsCommand_Execute,
    ''' which sends the same RemoveOptionTool request.
    ''' </summary>
    Private Sub RemoveOptionToolCommand_Execute(ByVal obj As Object)
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        m_Handler.EditSelElemsOnly = False
        m_Handler.request = OptionBrowserRequest.RemoveOptionTool
        m_ExEvent.Raise()
    End Sub


    Public ReadOnly Property RemoveOptionToolSelElemsCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolSelElemsCommand_Execute, AddressOf RemoveOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelOptionToolElements.Count < 1 Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.WorksetOption Then
            Return False
        End If
        If SelOptionTool.Type = OptionToolType.IntAutoDimLine Then
            Return False
        End If
        Return True
    End Function

    Private Sub RemoveOptionToolSelElemsCommand_Execute(ByVal obj As Object)
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        m_Handler.EditSelElemsOnly = True
        m_Handler.request = OptionBrowserRequest.RemoveOptionTool
        m_ExEvent.Raise()
    End Sub

    Public ReadOnly Property SelectOptionToolElementsCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SelectOptionToolElementsCommand_Execute, AddressOf SelectOptionToolElementsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Reads the grid's SelectedItems directly instead of SelOptionToolElements and applies no
    ''' option tool type filter, so this command is offered for any tool type.
    ''' </summary>
    Private Function SelectOptionToolElementsCommand_CanExecute(ByVal obj As Object) As Boolean
        If dgOptionToolElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Like RefreshAll, it leaves EditSelElemsOnly as the previous request set it.
    ''' </summary>
    Private Sub SelectOptionToolElementsCommand_Execute(ByVal obj As Object)
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        m_Handler.request = OptionBrowserRequest.SelectElements
        m_ExEvent.Raise()
    End Sub

    Public ReadOnly Property ShowOptionToolElementsCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf ShowOptionToolElementsCommand_Execute, AddressOf ShowOptionToolElementsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Same test as SelectOptionToolElementsCommand_CanExecute.
    ''' </summary>
    Private Function ShowOptionToolElementsCommand_CanExecute(ByVal obj As Object) As Boolean
        If dgOptionToolElements.SelectedItems.Count < 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Differs from the select command only in the request code handed to the handler.
    ''' </summary>
    Private Sub ShowOptionToolElementsCommand_Execute(ByVal obj As Object)
        WaitingForRevit = True
        m_Handler.vOptionBrowser = Me
        m_Handler.request = OptionBrowserRequest.ShowElements
        m_ExEvent.Raise()
    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
        ' Strings start empty rather than Nothing, and every collection is created before
        ' DataContext is set, so all of them exist by the time bindings are pointed at this
        ' window.
        SearchScope = ""
        ConditionContains = ""
        OptionTools = New ObservableCollection(Of OptionTool)
        SelOptionTools = New ObservableCollection(Of OptionTool)
        SelOptionToolElements = New ObservableCollection(Of Autodesk.Revit.DB.Element)
        Categories = New ObservableCollection(Of CategoryModel)
        ' Starting from the Boolean default of False, this change runs
        ' OnShowAllTypesPropertyChanged with the guard up, so all ten type flags start True.
        ShowAllTypes = True
        ' Guard lowered so ShowAllCategories starts True without its callback walking the still
        ' empty Categories.
        IsUserCheck = False
        ShowAllCategories = True
        IsUserCheck = True
        ' Binding source is the window itself, so XAML paths name these dependency properties
        ' directly.
        DataContext = Me
    End Sub

End Class
End Namespace
