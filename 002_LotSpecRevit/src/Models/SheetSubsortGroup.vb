' Holds a second-level sheet group: a name, its ViewSheetModel collection, and expansion, check
' and selection flags as bindable dependency properties. It sits between SheetSortGroup and the
' sheets. SelAllSets receives a selection value from the parent group, sets it on each sheet, and
' then calls that sheet's SelAllSets to carry it further down. The group's own IsSelected is set
' by the parent, not here.
Imports System.Windows
Imports System.Collections.ObjectModel

Namespace Models
Public Class SheetSubsortGroup
    Inherits DependencyObject

    Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(SheetSubsortGroup))
    Public Property Name As String
        Get
            Return GetValue(NameProperty)
        End Get
        Set(value As String)
            SetValue(NameProperty, value)
        End Set
    End Property
    Public Shared SheetsProperty As DependencyProperty = DependencyProperty.Register("Sheets", GetType(ObservableCollection(Of ViewSheetModel)), GetType(SheetSubsortGroup))
    Public Property Sheets As ObservableCollection(Of ViewSheetModel)
        Get
            Return GetValue(SheetsProperty)
        End Get
        Set(value As ObservableCollection(Of ViewSheetModel))
            SetValue(SheetsProperty, value)
        End Set
    End Property
    Public Shared IsExpandedProperty As DependencyProperty = DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(SheetSubsortGroup))
    Public Property IsExpanded As Boolean
        Get
            Return GetValue(IsExpandedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsExpandedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Nullable for a tri-state checkbox; the constructor starts it at False.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(SheetSubsortGroup))
    Public Property IsChecked As Boolean?
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Boolean?)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property
    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SheetSubsortGroup))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Sub CheckAllSheets(checked As Boolean)
        For Each vsm As ViewSheetModel In Sheets

        Next
    End Sub

    Sub SelAllSets(sel As Boolean)
        RecursiveSelAllSets(Me, sel)
    End Sub
    ''' <summary>
    ''' Iterates this instance's Sheets rather than the sssg argument; since SelAllSets passes Me
    ''' they coincide. No sheets means nothing happens.
    ''' </summary>
    Private Sub RecursiveSelAllSets(sssg As SheetSubsortGroup, sel As Boolean)
        For Each vsm As ViewSheetModel In Sheets
            vsm.IsSelected = sel
            vsm.SelAllSets(sel)
        Next
    End Sub

    ''' <summary>
    ''' Sheets must exist before SelAllSets runs, or the For Each would meet Nothing. Groups start
    ''' expanded and unchecked.
    ''' </summary>
    Sub New(_name As String)
        Name = _name
        Sheets = New ObservableCollection(Of ViewSheetModel)
        IsExpanded = True
        IsChecked = False
    End Sub
End Class
End Namespace
