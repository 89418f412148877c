' Wraps a Revit sheet or view as a WPF dependency object so its title, identity, selection and
' expansion state and its list of child views can be data-bound. Every value lives in a registered
' dependency property, and each CLR property only forwards to GetValue or SetValue. The
' constructor taking a DB.ViewSheet derives the display title and id from it. SelAllSets pushes
' one selection state down to every child ViewModel.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit

Namespace Models
Public Class ViewSheetModel
	Inherits DependencyObject
	''' <summary>
	''' These registrations pass no metadata, so each value starts at its type default (Nothing for
	''' strings and collections, 0, False); this is why both constructors assign "" to the string
	''' properties.
	''' </summary>
	Public Shared ViewSheetProperty As DependencyProperty = DependencyProperty.Register("ViewSheet", GetType(DB.ViewSheet), GetType(ViewSheetModel))
	Public Shared ViewSheetIdProperty As DependencyProperty = DependencyProperty.Register("ViewSheetId", GetType(Integer), GetType(ViewSheetModel))
	Public Shared ViewSheetTitleProperty As DependencyProperty = DependencyProperty.Register("ViewSheetTitle", GetType(String), GetType(ViewSheetModel))
	Public Shared ViewsProperty As DependencyProperty = DependencyProperty.Register("Views", GetType(ObservableCollection(Of ViewModel)), GetType(ViewSheetModel))
	Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ViewSheetModel))
	Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(ViewSheetModel))
	Public Shared ReadOnly NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ViewSheetModel))
	Public Shared ReadOnly NumberProperty As DependencyProperty = DependencyProperty.Register("Number", GetType(String), GetType(ViewSheetModel))
	Public Shared ReadOnly SheetSortProperty As DependencyProperty = DependencyProperty.Register("SheetSort", GetType(String), GetType(ViewSheetModel))
	Public Shared ReadOnly SheetSubsortProperty As DependencyProperty = DependencyProperty.Register("SheetSubsort", GetType(String), GetType(ViewSheetModel))
	Public Shared ReadOnly SheetSubsortGroupProperty As DependencyProperty = DependencyProperty.Register("SheetSubsortGroup", GetType(SheetSubsortGroup), GetType(ViewSheetModel))

	''' <summary>
	''' WPF bindings call SetValue directly and skip these wrappers, so logic added to a setter here
	''' would not run when a binding updates the value.
	''' </summary>
	Public Property ViewSheet() As DB.ViewSheet
		Get
			Return GetValue(ViewSheetProperty)
		End Get

		Set(ByVal value As DB.ViewSheet)
			SetValue(ViewSheetProperty, value)
		End Set
	End Property

	Public Property ViewSheetId() As Integer
		Get
			Return GetValue(ViewSheetIdProperty)
		End Get

		Set(ByVal value As Integer)
			SetValue(ViewSheetIdProperty, value)
		End Set
	End Property

	Public Property ViewSheetTitle() As String
		Get
			Return GetValue(ViewSheetTitleProperty)
		End Get

		Set(ByVal value As String)
			SetValue(ViewSheetTitleProperty, value)
		End Set
	End Property

	Public Property Views() As ObservableCollection(Of ViewModel)
		Get
			Return GetValue(ViewsProperty)
		End Get

		Set(ByVal value As ObservableCollection(Of ViewModel))
			SetValue(ViewsProperty, value)
		End Set
	End Property

	Public Property IsSelected() As Boolean
		Get
			Return GetValue(IsSelectedProperty)
		End Get

		Set(ByVal value As Boolean)
			SetValue(IsSelectedProperty, value)
		End Set
	End Property

	Public Property IsExpanded() As Boolean
		Get
			Return GetValue(IsExpandedProperty)
		End Get

		Set(ByVal value As Boolean)
			SetValue(IsExpandedProperty, value)
		End Set
	End Property


	Public Property Name() As String
		Get
			Return GetValue(NameProperty)
		End Get

		Set(ByVal value As String)
			SetValue(NameProperty, value)
		End Set
	End Property

	Public Property Number() As String
	Get
		Return GetValue(NumberProperty)
	End Get

	Set(ByVal value As String)
		SetValue(NumberProperty, value)
	End Set
	End Property

	Public Property SheetSort() As String
	Get
		Return GetValue(SheetSortProperty)
	End Get

	Set(ByVal value As String)
		SetValue(SheetSortProperty, value)
	End Set
	End Property

	Public Property SheetSubsort() As String
	Get
		Return GetValue(SheetSubsortProperty)
	End Get

	Set(ByVal value As String)
		SetValue(SheetSubsortProperty, value)
	End Set
	End Property

	Public Property SheetSubsortGroup() As SheetSubsortGroup
	Get
		Return GetValue(SheetSubsortGroupProperty)
	End Get

	Set(ByVal value As SheetSubsortGroup)
		SetValue(SheetSubsortGroupProperty, value)
	End Set
	End Property

	''' <summary>
	''' Gives every view in this sheet's Views the same IsSelected value; the helper walks only
	''' those direct children and goes no deeper.
	''' </summary>
	Public Sub SelAllSets(ByVal sel As Boolean)
		RecursiveSelAllSets(Me, sel)
	End Sub

	Private Sub RecursiveSelAllSets(ByVal vsm As ViewSheetModel, ByVal sel As Boolean)

		' Views must not be Nothing here; both constructors create an empty collection, but
		' assigning Nothing later would make this loop throw.
		For Each vm As ViewModel In vsm.Views
			vm.IsSelected = sel
		Next

	End Sub

	''' <summary>
	''' A sheet built this way has no DB.ViewSheet, and ViewSheetId stays 0.
	''' </summary>
	Public Sub New()
		Views = New ObservableCollection(Of ViewModel)()

		ViewSheetTitle = ""
		Name = ""
		Number = ""
		SheetSort = ""
		SheetSubsort = ""
	End Sub

	Public Sub New(ByVal vs As DB.ViewSheet)
		' Name, Number, SheetSort and SheetSubsort are not read from vs here; they stay "" until
		' set elsewhere.
		ViewSheetTitle = ""
		Name = ""
		Number = ""
		SheetSort = ""
		SheetSubsort = ""
		ViewSheet = vs
		' vs must not be Nothing, because its Id is read at once.
		ViewSheetId = vs.Id.IntegerValue

		' A drawing sheet numbered A101 and named Plan gets the title "A101 - Plan"; any other
		' view type shows only its name.
		If vs.ViewType = DB.ViewType.DrawingSheet Then
			ViewSheetTitle = vs.SheetNumber & " - " & vs.Name
		Else
			ViewSheetTitle = vs.Name
		End If

		Views = New ObservableCollection(Of ViewModel)

	End Sub


End Class
End Namespace
