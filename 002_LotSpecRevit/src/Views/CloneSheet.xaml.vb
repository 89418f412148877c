' Builds an editable copy of a Revit sheet for cloning or editing. It lists the views and
' schedules on the original sheet that carry master-set extensible storage, and lets the user pick
' a replacement source view and option set for each row. The constructor fills the dependency
' properties that the XAML binds to. The grid handlers apply one row's change to every selected
' row. OkCommand validation checks the sheet name, the uniqueness of the sheet number across the
' document and the chosen replacement views before the dialog closes with DialogResult True.
' Results stay in Sheet, OriginalViews and DialogResult.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports Microsoft.Win32

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

Imports System.ComponentModel
Imports System.Runtime.CompilerServices


#End Region

Namespace Views
#Region "CloneSheet Window"
    ''' <summary>
    ''' Dialog window whose DataContext is itself, so XAML bindings resolve against the properties
    ''' declared below.
    ''' </summary>
    Public Class CloneSheet

#Region "Public Properties"
        Public lspecFile As String
        ''' <summary>
        ''' When True, the sheet being edited may keep its own number; when False (cloning), the
        ''' number must differ from every existing sheet.
        ''' </summary>
        Public IsEditMode As Boolean = False
        ''' <summary>
        ''' Model passed in by the caller; the constructor reads it but builds a separate Sheet
        ''' model for editing.
        ''' </summary>
        Public OriginalSheet As ViewSheetModel
        ''' <summary>
        ''' Document queried by every collector in the constructor and by the uniqueness check in
        ''' OkCommand_CanExecute.
        ''' </summary>
        Public doc As Document
#End Region

#Region "Dependency Properties"
        ''' <summary>
        ''' Registered without metadata, so each property is Nothing until the constructor assigns
        ''' it, and bound controls are notified on each change.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(CloneSheet))
        Public Shared ReadOnly SheetProperty As DependencyProperty = DependencyProperty.Register("Sheet", GetType(ViewSheetModel), GetType(CloneSheet))
        Public Shared ReadOnly SheetSortsProperty As DependencyProperty = DependencyProperty.Register("SheetSorts", GetType(ObservableCollection(Of String)), GetType(CloneSheet))
        Public Shared ReadOnly SheetSubsortsProperty As DependencyProperty = DependencyProperty.Register("SheetSubsorts", GetType(ObservableCollection(Of String)), GetType(CloneSheet))
        Public Shared ReadOnly OriginalViewsProperty As DependencyProperty = DependencyProperty.Register("OriginalViews", GetType(ObservableCollection(Of ViewModel)), GetType(CloneSheet))
        Public Shared ReadOnly SelViewsProperty As DependencyProperty = DependencyProperty.Register("SelViews", GetType(ObservableCollection(Of ViewModel)), GetType(CloneSheet))
        Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(CloneSheet))
        Public Shared ReadOnly ViewsProperty As DependencyProperty = DependencyProperty.Register("Views", GetType(ObservableCollection(Of ViewModel)), GetType(CloneSheet))
#End Region

#Region "Properties"
        ''' <summary>
        ''' Each wrapper forwards to GetValue/SetValue; GetValue returns Object, which is converted
        ''' to the property type on return.
        ''' </summary>
        Public Property ErrorMessage As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        Public Property Sheet As ViewSheetModel
            Get
                Return GetValue(SheetProperty)
            End Get
            Set(value As ViewSheetModel)
                SetValue(SheetProperty, value)
            End Set
        End Property
        Public Property SheetSorts As ObservableCollection(Of String)
            Get
                Return GetValue(SheetSortsProperty)
            End Get
            Set(value As ObservableCollection(Of String))
                SetValue(SheetSortsProperty, value)
            End Set
        End Property
        Public Property SheetSubsorts As ObservableCollection(Of String)
            Get
                Return GetValue(SheetSubsortsProperty)
            End Get
            Set(value As ObservableCollection(Of String))
                SetValue(SheetSubsortsProperty, value)
            End Set
        End Property
        Public Property OriginalViews As ObservableCollection(Of ViewModel)
            Get
                Return GetValue(OriginalViewsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewModel))
                SetValue(OriginalViewsProperty, value)
            End Set
        End Property
        Public Property SelViews As ObservableCollection(Of ViewModel)
            Get
                Return GetValue(SelViewsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewModel))
                SetValue(SelViewsProperty, value)
            End Set
        End Property
        Public Property OptSets As ObservableCollection(Of OptSet)
            Get
                Return GetValue(OptSetsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSet))
                SetValue(OptSetsProperty, value)
            End Set
        End Property
        Public Property Views As ObservableCollection(Of ViewModel)
            Get
                Return GetValue(ViewsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewModel))
                SetValue(ViewsProperty, value)
            End Set
        End Property
#End Region

#Region "Event Handlers"
        ''' <summary>
        ''' Dropping the DataContext detaches the bindings from this window once it is closed.
        ''' </summary>
        Private Sub Window_Closed(sender As Object, e As EventArgs)
            Me.DataContext = Nothing
        End Sub
        ''' <summary>
        ''' Bulk edit: checking Remove on any row marks every selected row as removed (IsChecked
        ''' True, IsNotRemoved False), which exempts those rows from the replacement checks in
        ''' OkCommand_CanExecute.
        ''' </summary>
        Private Sub CbRemove_Checked(sender As Object, e As RoutedEventArgs)

            For Each vm As ViewModel In dgViews.SelectedItems
                vm.IsChecked = True
                vm.IsNotRemoved = False
            Next
        End Sub
        ''' <summary>
        ''' Reverses CbRemove_Checked for every selected row, putting them back under the
        ''' replacement checks.
        ''' </summary>
        Private Sub CbRemove_Unchecked(sender As Object, e As RoutedEventArgs)
            For Each vm As ViewModel In dgViews.SelectedItems
                vm.IsChecked = False
                vm.IsNotRemoved = True
            Next
        End Sub
        ''' <summary>
        ''' The changed ComboBox's DataContext is the row being edited; its new value is copied to
        ''' every selected row that is not removed, and removed rows keep their old value.
        ''' </summary>
        Private Sub CbNewSourceView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim nsv As ViewModel = DirectCast(DirectCast(sender, ComboBox).DataContext, ViewModel)
            For Each vm As ViewModel In dgViews.SelectedItems
                If vm.IsNotRemoved = True Then
                    vm.NewSourceView = nsv.NewSourceView
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same bulk-copy pattern as the source view combo, applied to NewOptSet.
        ''' </summary>
        Private Sub CbNewOptSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim nos As ViewModel = DirectCast(DirectCast(sender, ComboBox).DataContext, ViewModel)
            For Each vm As ViewModel In dgViews.SelectedItems
                If vm.IsNotRemoved = True Then
                    vm.NewOptSet = nos.NewOptSet
                End If
            Next
        End Sub
#End Region

#Region "Commands"

        ''' <summary>
        ''' A new RelayCommand is created on every get, so CanExecute is evaluated against the
        ''' current Sheet state.
        ''' </summary>
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Besides returning the result, this sets ErrorMessage as a side effect, so the bound
        ''' message shows the first failing rule in this order: name, number, uniqueness, required
        ''' replacement, duplicate replacement.
        ''' </summary>
        Private Function OkCommand_CanExecute() As Boolean
            Dim res As Boolean = True

            ' Scans every sheet in the document each time CanExecute runs; only the result flag is
            ' kept, and it is reported after the name and number checks.
            Dim colSheets As FilteredElementCollector = New FilteredElementCollector(doc)
            colSheets.OfClass(GetType(ViewSheet))
            For Each vs As ViewSheet In colSheets
                ' In edit mode the sheet's own element is skipped by Id. In clone mode nothing is
                ' skipped, so a clone that keeps the copied number (for example A101 from A101)
                ' fails as not unique.
                If IsEditMode Then
                    If vs.Id = Sheet.ViewSheet.Id Then
                    Else
                        If vs.SheetNumber = Sheet.Number Then
                            res = False
                        End If
                    End If
                Else
                    If vs.SheetNumber = Sheet.Number Then
                        res = False
                    End If
                End If

            Next

            If Sheet.Name Is Nothing OrElse String.IsNullOrEmpty(Sheet.Name) Then
                ErrorMessage = "Please specify Sheet Name."
                Return False
            End If

            If Sheet.Number Is Nothing OrElse String.IsNullOrEmpty(Sheet.Number) Then
                ErrorMessage = "Please specify new Sheet Number."
                Return False
            End If

            If res = False Then
                ErrorMessage = "Sheet Number must be unique."
                Return False
            End If

            ' Only when cloning must every row that is not removed have a NewView chosen; edit
            ' mode allows rows without one.
            If IsEditMode Then
            Else
                For Each vm As ViewModel In Sheet.Views
                    If vm.IsChecked = False Then
                        If vm.NewView Is Nothing Then
                            ErrorMessage = "Please specify 'Replace w/View(s)'."
                            Return False
                        End If
                    End If
                Next
            End If

            ' Pairwise comparison of the kept rows that have a NewView, matched by element id; the
            ' identity test skips comparing a row with itself. For example, rows 1 and 3 both
            ' pointing to the view with id 5012 give the duplicate message.
            For Each vm1 As ViewModel In Sheet.Views
                If vm1.IsChecked = True OrElse vm1.NewView Is Nothing Then
                Else
                    For Each vm2 As ViewModel In Sheet.Views
                        If vm2.IsChecked = True OrElse vm2.NewView Is Nothing Then
                        Else
                            If vm2 Is vm1 Then
                            Else
                                If vm2.NewView.Id.IntegerValue = vm1.NewView.Id.IntegerValue Then
                                    ErrorMessage = "Duplicate 'Replace w/View' selected."
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' All rules passed, so the bound message is cleared.
            ErrorMessage = ""
            Return True
        End Function
        ''' <summary>
        ''' DialogResult True is what marks the dialog as accepted for the code that showed it.
        ''' </summary>
        Private Sub OkCommand_Execute()
            DialogResult = True
            Me.Close()
        End Sub

        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' DialogResult False marks the dialog as cancelled; this command can always run.
        ''' </summary>
        Private Sub CancelCommand_Execute()
            DialogResult = False
            Me.Close()
        End Sub
#End Region

#Region "Initialization Code"
        ''' <summary>
        ''' Builds the editable sheet copy, the rows for its tagged views and schedules, the
        ''' replacement choices and the sort lists, then binds the window to itself last.
        ''' </summary>
        Public Sub New(_doc As Document, _vsm As ViewSheetModel, _optsets As ObservableCollection(Of OptSet))
            InitializeComponent()

            doc = _doc
            OriginalSheet = _vsm
            OptSets = _optsets
            ' The copy wraps the same ViewSheet; a sort or subsort of "???" is not copied, so the
            ' copy keeps the value set by its own constructor.
            Sheet = New ViewSheetModel(OriginalSheet.ViewSheet)
            If OriginalSheet.SheetSort <> "???" Then Sheet.SheetSort = OriginalSheet.SheetSort
            If OriginalSheet.SheetSubsort <> "???" Then Sheet.SheetSubsort = OriginalSheet.SheetSubsort
            Sheet.Number = OriginalSheet.Number
            Sheet.Name = OriginalSheet.Name
            Sheet.SheetSubsortGroup = OriginalSheet.SheetSubsortGroup

            ' Only views come from GetAllPlacedViews; schedules placed on the sheet are gathered
            ' separately below.
            Dim setViewIds = OriginalSheet.ViewSheet.GetAllPlacedViews()

            For Each setId In setViewIds
                Dim setView = doc.GetElement(setId)
                Dim viewEntity = setView.GetEntity(MySchemas.MasterSetViewSchema)
                Dim dataEntity = setView.GetEntity(MySchemas.MasterSetDataSchema)
                ' A row is added only when the view schema entity is valid. With data storage as
                ' well, the option set code and source view name are read from it, and a failed
                ' read leaves them unset. Without data storage, both are set to "???".
                If viewEntity.IsValid() AndAlso dataEntity.IsValid Then
                    Dim vmNew As ViewModel = New ViewModel(setView)
                    vmNew.ParentSheet = Sheet.ViewSheet
                    vmNew.NewSourceView = Nothing
                    vmNew.NewOptSet = Nothing
                    Try
                        vmNew.OptSetCode = dataEntity.Get(Of String)("OptionSetCode")

                        vmNew.SourceViewName = dataEntity.Get(Of String)("SourceViewName")
                    Catch ex As Exception
                    End Try
                    Sheet.Views.Add(vmNew)
                ElseIf viewEntity.IsValid() And Not dataEntity.IsValid Then
                    Dim vmNew As ViewModel = New ViewModel(setView)
                    vmNew.ParentSheet = Sheet.ViewSheet
                    vmNew.NewSourceView = Nothing
                    vmNew.NewOptSet = Nothing
                    vmNew.OptSetCode = "???"
                    vmNew.SourceViewName = "???"
                    Sheet.Views.Add(vmNew)
                End If
            Next

            ' The collector is scoped to the sheet's own id, so it finds only the schedule
            ' instances placed on this sheet. The storage is read from the schedule element
            ' (ScheduleId), not from the instance.
            Dim SSIcollector = New FilteredElementCollector(doc, OriginalSheet.ViewSheet.Id)
            SSIcollector.OfClass(GetType(ScheduleSheetInstance))
            For Each ssi As ScheduleSheetInstance In SSIcollector
                Dim elemSch = doc.GetElement(ssi.ScheduleId)
                Dim schEntity = elemSch.GetEntity(MySchemas.MasterSetViewSchema)
                Dim dataEntity = elemSch.GetEntity(MySchemas.MasterSetDataSchema)
                If schEntity.IsValid() AndAlso dataEntity.IsValid Then
                    Dim vmNew As ViewModel = New ViewModel(elemSch)
                    vmNew.ParentSheet = Sheet.ViewSheet
                    vmNew.NewSourceView = Nothing
                    vmNew.NewOptSet = Nothing
                    Try
                        vmNew.OptSetCode = dataEntity.Get(Of String)("OptionSetCode")
                        vmNew.SourceViewName = dataEntity.Get(Of String)("SourceViewName")
                    Catch ex As Exception
                    End Try
                    Sheet.Views.Add(vmNew)
                ElseIf schEntity.IsValid() And Not dataEntity.IsValid Then
                    Dim vmNew As ViewModel = New ViewModel(elemSch)
                    vmNew.ParentSheet = Sheet.ViewSheet
                    vmNew.NewSourceView = Nothing
                    vmNew.NewOptSet = Nothing
                    vmNew.OptSetCode = "???"
                    vmNew.SourceViewName = "???"
                    Sheet.Views.Add(vmNew)
                End If
            Next

            ' Rows are ordered by option set code, then source view name. This replaces the Views
            ' collection with a new instance rather than sorting it in place.
            Sheet.Views = New ObservableCollection(Of ViewModel)(Sheet.Views.OrderBy(Function(vmTmp) vmTmp.OptSetCode).ThenBy(Function(vmTmp) vmTmp.SourceViewName).ToList())

            ' Plan, schedule and section views of the whole document are the candidates for both
            ' lists built below.
            Dim viewFilters = New List(Of ElementFilter)
            viewFilters.Add(New ElementClassFilter(GetType(ViewPlan)))
            viewFilters.Add(New ElementClassFilter(GetType(ViewSchedule)))
            viewFilters.Add(New ElementClassFilter(GetType(ViewSection)))
            Dim collector = New FilteredElementCollector(doc)
            collector.WherePasses(New LogicalOrFilter(viewFilters))
            Dim lcviews = New ObservableCollection(Of View)
            Dim lcvm = New ObservableCollection(Of ViewModel)

            For Each itm In collector
                Dim elem As Element = DirectCast(itm, View)
                Dim vElem As View = DirectCast(elem, View)
                ' View templates are skipped entirely.
                If vElem.IsTemplate Then
                Else
                    Dim p As Parameter = elem.get_Parameter(BuiltInParameter.VIEW_TEMPLATE)
                    Dim vExtEntity As Entity = elem.GetEntity(MySchemas.MasterSetViewSchema)
                    ' A view is offered as a replacement only if its VIEW_TEMPLATE parameter has
                    ' no value and it carries the master-set view entity.
                    If p.HasValue = False And vExtEntity.IsValid Then
                        lcviews.Add(vElem)
                    End If

                    Dim dExtEntity As Entity = elem.GetEntity(MySchemas.MasterSetDataSchema)
                    ' Source view names are made distinct without regard to case, keeping the
                    ' first spelling seen; "Level 1" then "LEVEL 1" gives one entry, "Level 1".
                    If dExtEntity.IsValid Then
                        Dim sourcename As String = dExtEntity.Get(Of String)("SourceViewName")
                        Dim tmpVMs = From vmTmp In lcvm Where vmTmp.ViewTitle.ToLower() = sourcename.ToLower()
                        If tmpVMs.Count < 1 Then
                            Dim vm As ViewModel = New ViewModel
                            vm.ViewTitle = sourcename
                            lcvm.Add(vm)
                        End If
                    End If

                End If
            Next

            ' Every row shares the same list instance of available views.
            For Each vm As ViewModel In Sheet.Views
                vm.FullAvailableViewList = lcviews
            Next

            SelViews = New ObservableCollection(Of ViewModel)(lcvm.OrderBy(Function(vm) vm.ViewTitle))

            ' Makes sure a "*" option set exists. Insert changes the collection the caller passed
            ' in, because OptSets holds that same reference. A "*" set that already exists
            ' elsewhere is not moved to index 0.
            Dim elemToDel As Boolean = True
            For Each existingSet In OptSets
                If existingSet.Code = "*" Then elemToDel = False
            Next

            If elemToDel Then
                Dim defoptset = New OptSet
                defoptset.Code = "*"
                OptSets.Insert(0, defoptset)
            End If

            ' A "*" source view entry at index 0 serves as the fallback choice.
            Dim viewDef As ViewModel = New ViewModel
            viewDef.ViewTitle = "*"
            SelViews.Insert(0, viewDef)

            OriginalViews = New ObservableCollection(Of ViewModel)
            ' Each row defaults to the first option set and to the source view whose title matches
            ' SourceViewName without regard to case. If none matches, as with "???", it falls back
            ' to "*" at index 0.
            For Each vm As ViewModel In Sheet.Views
                vm.NewOptSet = OptSets(0)

                Dim tmpVMs = (From vmTmp In SelViews Where vmTmp.ViewTitle.ToLower() = vm.SourceViewName.ToLower())
                If tmpVMs.Count > 0 Then
                    vm.NewSourceView = tmpVMs(0)
                Else
                    vm.NewSourceView = SelViews(0)
                End If
            Next

            ' OriginalViews is a new collection holding the same row objects as Sheet.Views, so
            ' later edits to a row show in both.
            For Each vm As ViewModel In Sheet.Views
                OriginalViews.Add(vm)
            Next

            ' Collects the distinct non-empty values of the first "Sheet Sort" and "Sheet Subsort"
            ' parameters across all sheets. Duplicates are compared with case, and an exception on
            ' one sheet only skips that sheet.
            Dim sortValues = New List(Of String)
            Dim subsortValues = New List(Of String)

            Dim sheetCollector = New FilteredElementCollector(doc)
            sheetCollector.OfClass(GetType(ViewSheet)).WhereElementIsNotElementType

            For Each itmSS In sheetCollector
                Dim elemSS As Element = DirectCast(itmSS, ViewSheet)
                Dim vElemSS As View = DirectCast(elemSS, View)
                If vElemSS.IsTemplate Then
                Else
                    Try
                        Dim parameterSheetSort As IList(Of Parameter) = elemSS.GetParameters("Sheet Sort")
                        If parameterSheetSort.Count > 0 Then
                            Dim sortName As Parameter = parameterSheetSort(0)
                            If Not String.IsNullOrEmpty(sortName.AsString) Then
                                Dim tmpVMs = (From val In sortValues Where val = sortName.AsString())
                                If tmpVMs.Count < 1 Then
                                    sortValues.Add(sortName.AsString)
                                End If
                            End If
                        End If
                        Dim parameterSheetSubsort As IList(Of Parameter) = elemSS.GetParameters("Sheet Subsort")
                        If parameterSheetSubsort.Count > 0 Then
                            Dim sortName As Parameter = parameterSheetSubsort(0)
                            If Not String.IsNullOrEmpty(sortName.AsString) Then
                                Dim tmpVMs = (From val In subsortValues Where val = sortName.AsString())
                                If tmpVMs.Count < 1 Then
                                    subsortValues.Add(sortName.AsString)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' Sorted lists feed the sort and subsort choices in the XAML.
            SheetSorts = New ObservableCollection(Of String)(sortValues.OrderBy(Function(val) val).ToList())
            SheetSubsorts = New ObservableCollection(Of String)(subsortValues.OrderBy(Function(val) val).ToList())

            ' Set last so the bindings first resolve against fully built properties; Window_Closed
            ' clears it again.
            Me.DataContext = Me
        End Sub

#End Region

    End Class
#End Region

End Namespace
