' Holds a top-level sheet group for a WPF tree: a name, its child SheetSubsortGroup collection,
' and expansion, check and selection flags, all stored as dependency properties so bindings see
' changes. Selection cascades downward. SelAllSets sets IsSelected on each subsort and calls that
' subsort's SelAllSets, which passes the value on to its sheets. The group's own IsSelected is
' left unchanged. The constructor creates the collection the loops walk, so it must run before any
' cascade.
Imports System.Windows
Imports System.Collections.ObjectModel

Namespace Models
Public Class SheetSortGroup
    Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(SheetSortGroup))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property
    Public Shared SheetSubsortsProperty As DependencyProperty = DependencyProperty.Register("SheetSubsorts", GetType(ObservableCollection(Of SheetSubsortGroup)), GetType(SheetSortGroup))
    Public Property SheetSubsorts As ObservableCollection(Of SheetSubsortGroup)
        Get
            Return GetValue(SheetSubsortsProperty)
        End Get
        Set(value As ObservableCollection(Of SheetSubsortGroup))
            SetValue(SheetSubsortsProperty, value)
        End Set
    End Property
    Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(SheetSortGroup))
    Public Property IsExpanded As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Nullable so a bound checkbox can show a third, indeterminate state; the constructor starts
    ''' it at False rather than Nothing.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(SheetSortGroup))
    Public Property IsChecked As Boolean?
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Boolean?)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property
    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SheetSortGroup))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Sub CheckAllSheets(checked As Boolean)
        For Each sssg As SheetSubsortGroup In SheetSubsorts

        Next
    End Sub

    Sub SelAllSets(sel As Boolean)
        RecursiveSelAllSets(Me, sel)
    End Sub
    ''' <summary>
    ''' Walks this instance's SheetSubsorts, not the ssg argument; the only call passes Me, so the
    ''' two are the same. An empty collection makes this a no-op.
    ''' </summary>
    Private Sub RecursiveSelAllSets(ssg As SheetSortGroup, sel As Boolean)
        For Each sssg As SheetSubsortGroup In SheetSubsorts
            sssg.IsSelected = sel
            sssg.SelAllSets(sel)
        Next
    End Sub

    ''' <summary>
    ''' Expanded by default so children show at once; the empty collection keeps the loops above
    ''' from hitting Nothing.
    ''' </summary>
    Sub New(_name As String)
        Name = _name
        SheetSubsorts = New ObservableCollection(Of SheetSubsortGroup)
        IsExpanded = True
        IsChecked = False
    End Sub
End Class
End Namespace
