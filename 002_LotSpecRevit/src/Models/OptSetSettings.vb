' Pairs an option set with the groups of views chosen for export under it, as a bindable WPF
' object. The constructor stores the option set and starts ExportViewGroups as a new empty
' collection, so callers can add ViewGroup items at once without a null check; replacing the
' collection through the property notifies bindings, while adding items notifies through the
' collection itself.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class OptSetSettings
    Inherits DependencyObject

        Public Shared OptSetProperty As DependencyProperty = DependencyProperty.Register("OptSet", GetType(OptSet), GetType(OptSetSettings))
        Public Property OptSet As OptSet
            Get
                Return GetValue(OptSetProperty)
            End Get
            Set(value As OptSet)
                SetValue(OptSetProperty, value)
            End Set
        End Property

        Public Shared ExportViewGroupsProperty As DependencyProperty = DependencyProperty.Register("ExportViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(OptSetSettings))
        Public Property ExportViewGroups As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(ExportViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(ExportViewGroupsProperty, value)
            End Set
        End Property

    Public Sub New(ost As OptSet)
            MyBase.New()
            OptSet = ost
        ExportViewGroups = New ObservableCollection(Of ViewGroup)
    End Sub
    End Class
End Namespace
