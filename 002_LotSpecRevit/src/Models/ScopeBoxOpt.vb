' Describes one scope box option: the scope box element, its list of conditions, and working data
' gathered for it (views, elements, an area value and a bounding box). Conditions and ScopeBox are
' dependency properties for binding; the rest are plain public fields that raise no change
' notification.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class ScopeBoxOpt
        Inherits DependencyObject
    Public m_Handler As EditScopeBoxOptHandler
    Public m_ExEvent As UI.ExternalEvent
    Public Views As List(Of DB.View)
    Public Area As Double
    Public Elems As List(Of DB.Element)
    Public bb As DB.BoundingBoxXYZ
    Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of ScopeBoxOptCond)), GetType(ScopeBoxOpt))
    Public Property Conditions As ObservableCollection(Of ScopeBoxOptCond)
        Get
            Return GetValue(ConditionsProperty)
        End Get
        Set(value As ObservableCollection(Of ScopeBoxOptCond))
            SetValue(ConditionsProperty, value)
        End Set
    End Property

    Public Shared ScopeBoxProperty As DependencyProperty = DependencyProperty.Register("ScopeBox", GetType(DB.Element), GetType(ScopeBoxOpt))
    Public Property ScopeBox As DB.Element
        Get
            Return GetValue(ScopeBoxProperty)
        End Get
        Set(value As DB.Element)
            SetValue(ScopeBoxProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Seeds one condition with an empty rule whose owner is this instance, so the list is not
    ''' empty on creation; Views and Elems start empty, while Area, bb and ScopeBox are left unset.
    ''' </summary>
    Public Sub New()
            Me.Conditions = New ObservableCollection(Of ScopeBoxOptCond)
            Conditions.Add(New ScopeBoxOptCond(Me, ""))
            Views = New List(Of DB.View)
            Elems = New List(Of DB.Element)
        End Sub

    End Class


End Namespace
