' A named group of views, optionally tied to one Revit view type, shown as a checkable, expandable
' tree node; OptSetSettings holds a collection of these for export. Each entry is a ViewModel, and
' CheckAllViews sets the check state of every entry at once, with an option to keep primary solve
' views checked.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Autodesk.Revit
Imports System.Windows.Controls
Imports LotSpec.Revit.ViewModels

Namespace Models
Public Class ViewGroup
    Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ViewGroup))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Shared ViewTypeProperty As DependencyProperty = DependencyProperty.Register("ViewType", GetType(DB.ViewType), GetType(ViewGroup))
    Public Property ViewType As DB.ViewType
        Get
            Return GetValue(ViewTypeProperty)
        End Get
        Set(value As DB.ViewType)
            SetValue(ViewTypeProperty, value)
        End Set
    End Property

    Public Shared ViewsProperty As DependencyProperty =
            DependencyProperty.Register("Views", GetType(ObservableCollection(Of ViewModel)), GetType(ViewGroup))
    Public Property Views As ObservableCollection(Of ViewModel)
        Get
            Return GetValue(ViewsProperty)
        End Get
        Set(value As ObservableCollection(Of ViewModel))
            SetValue(ViewsProperty, value)
        End Set
    End Property

    Public Shared IsExpandedProperty As DependencyProperty =
            DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(ViewGroup))
    Public Property IsExpanded As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property

    Public Shared IsCheckedProperty As DependencyProperty =
            DependencyProperty.Register("IsChecked", GetType(Nullable(Of Boolean)), GetType(ViewGroup))
    Public Property IsChecked As Nullable(Of Boolean)
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Nullable(Of Boolean))
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    Public Shared IsSelectedProperty As DependencyProperty =
            DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ViewGroup))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sets every view's IsChecked to checked, then forces views flagged IsPrimarySolveView back to
    ''' True if PrimaryOn is True. Example: checked False with PrimaryOn True leaves only the
    ''' primary solve views checked, while checked True checks all views whatever PrimaryOn is. The
    ''' group's own IsChecked is not changed.
    ''' </summary>
    Public Sub CheckAllViews(checked As Boolean, Optional PrimaryOn As Boolean = False)
        For Each so In Views
            so.IsChecked = checked
            If PrimaryOn AndAlso so.IsPrimarySolveView Then so.IsChecked = True
        Next
    End Sub

    ''' <summary>
    ''' A group with a name but no ViewType set; it starts expanded, unchecked and empty.
    ''' </summary>
    Public Sub New(_name As String)
        MyBase.New()
        Name = _name
        IsExpanded = True
        IsChecked = False
        Views = New ObservableCollection(Of ViewModel)
    End Sub

    ''' <summary>
    ''' Takes the name from the view's VIEW_NAME built-in parameter and copies its ViewType, but
    ''' does not add the view itself to Views, which starts empty. _view must not be Nothing because
    ''' its parameter is read directly.
    ''' </summary>
    Public Sub New(_view As DB.View)
        MyBase.New()
        Name = _view.Parameter(DB.BuiltInParameter.VIEW_NAME).AsString
        ViewType = _view.ViewType
        IsExpanded = True
        IsChecked = False
        Views = New ObservableCollection(Of ViewModel)
    End Sub

End Class
End Namespace
