' Groups solve log entries under a name for display as an expandable, checkable tree node. The
' group's own expand, check and select states are dependency properties a tree item can bind to,
' and CheckAllSolveLogs pushes a single check state down to every entry in the group.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class SolveLogGroup
    Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(SolveLogGroup))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property

    Public Shared SolveLogsProperty As DependencyProperty = DependencyProperty.Register("SolveLogs", GetType(ObservableCollection(Of SolveLog)), GetType(SolveLogGroup))
    Public Property SolveLogs As ObservableCollection(Of SolveLog)
        Get
            Return GetValue(SolveLogsProperty)
        End Get
        Set(value As ObservableCollection(Of SolveLog))
            SetValue(SolveLogsProperty, value)
        End Set
    End Property

    Public Shared IsExpandedProperty As DependencyProperty =
            DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(SolveLogGroup))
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
    Public Shared IsCheckedProperty As DependencyProperty =
            DependencyProperty.Register("IsChecked", GetType(Nullable(Of Boolean)), GetType(SolveLogGroup))
    Public Property IsChecked As Nullable(Of Boolean)
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Nullable(Of Boolean))
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    Public Shared IsSelectedProperty As DependencyProperty =
            DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SolveLogGroup))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sets each entry's IsChecked but leaves the group's own IsChecked untouched, so a caller that
    ''' wants the two to agree must set both. Because the constructor creates the collection empty,
    ''' calling this on a new group does nothing.
    ''' </summary>
    Public Sub CheckAllSolveLogs(checked As Boolean)
        For Each so In SolveLogs
            so.IsChecked = checked
        Next
    End Sub

    ''' <summary>
    ''' A new group starts expanded and unchecked, with an empty entry collection.
    ''' </summary>
    Public Sub New(_name As String)
        MyBase.New()
        Name = _name
        IsExpanded = True
        IsChecked = False
        SolveLogs = New ObservableCollection(Of SolveLog)
    End Sub
End Class
End Namespace
