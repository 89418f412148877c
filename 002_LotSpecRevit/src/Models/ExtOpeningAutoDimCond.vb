' Holds one conditional rule for an exterior opening auto-dimension setup, as a WPF dependency
' object whose properties a view can bind. Each condition points back to its owning
' ExtOpeningAutoDim and carries a rule string, a target view, four side flags and three dimension
' placement flags. Bindable state lives in dependency properties, so changes notify bindings;
' ViewId is a plain field and raises no notification.
Imports System.Windows
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class ExtOpeningAutoDimCond
    Inherits DependencyObject

    ''' <summary>
    ''' Back-reference to the owning setup, set by the constructor.
    ''' </summary>
    Public Shared ExtOpeningAutoDimProperty As DependencyProperty = DependencyProperty.Register("ExtOpeningAutoDim", GetType(ExtOpeningAutoDim), GetType(ExtOpeningAutoDimCond))
    Public Property ExtOpeningAutoDim As ExtOpeningAutoDim
        Get
            Return GetValue(ExtOpeningAutoDimProperty)
        End Get
        Set(value As ExtOpeningAutoDim)
            SetValue(ExtOpeningAutoDimProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SelView, ViewId and ViewName are stored independently, and setting one does not update the
    ''' others, so code that picks a view has to fill each one it later reads.
    ''' </summary>
    Public Shared SelViewProperty As DependencyProperty = DependencyProperty.Register("SelView", GetType(DB.View), GetType(ExtOpeningAutoDimCond))
    Public Property SelView As DB.View
        Get
            Return GetValue(SelViewProperty)
        End Get
        Set(value As DB.View)
            SetValue(SelViewProperty, value)
        End Set
    End Property
    Public ViewId As DB.ElementId

    Public Shared ViewNameProperty As DependencyProperty = DependencyProperty.Register("ViewName", GetType(String), GetType(ExtOpeningAutoDimCond))
    Public Property ViewName As String
        Get
            Return GetValue(ViewNameProperty)
        End Get
        Set(value As String)
            SetValue(ViewNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The four side flags are independent Booleans, so any combination can be True at once, from
    ''' none of them to all four.
    ''' </summary>
    Public Shared IsFrontProperty As DependencyProperty = DependencyProperty.Register("IsFront", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property IsFront As Boolean
        Get
            Return GetValue(IsFrontProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsFrontProperty, value)
        End Set
    End Property
    Public Shared IsBackProperty As DependencyProperty = DependencyProperty.Register("IsBack", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property IsBack As Boolean
        Get
            Return GetValue(IsBackProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsBackProperty, value)
        End Set
    End Property
    Public Shared IsLeftProperty As DependencyProperty = DependencyProperty.Register("IsLeft", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property IsLeft As Boolean
        Get
            Return GetValue(IsLeftProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsLeftProperty, value)
        End Set
    End Property
    Public Shared IsRightProperty As DependencyProperty = DependencyProperty.Register("IsRight", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property IsRight As Boolean
        Get
            Return GetValue(IsRightProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsRightProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' DimLeft, DimRight and DimCenter are likewise independent rather than an exclusive choice;
    ''' nothing here stops all three from being True together.
    ''' </summary>
    Public Shared DimLeftProperty As DependencyProperty = DependencyProperty.Register("DimLeft", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property DimLeft As Boolean
        Get
            Return GetValue(DimLeftProperty)
        End Get
        Set(value As Boolean)
            SetValue(DimLeftProperty, value)
        End Set
    End Property
    Public Shared DimRightProperty As DependencyProperty = DependencyProperty.Register("DimRight", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property DimRight As Boolean
        Get
            Return GetValue(DimRightProperty)
        End Get
        Set(value As Boolean)
            SetValue(DimRightProperty, value)
        End Set
    End Property
    Public Shared DimCenterProperty As DependencyProperty = DependencyProperty.Register("DimCenter", GetType(Boolean), GetType(ExtOpeningAutoDimCond))
    Public Property DimCenter As Boolean
        Get
            Return GetValue(DimCenterProperty)
        End Get
        Set(value As Boolean)
            SetValue(DimCenterProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The constructor defaults this to an empty string, so it is non-null unless a caller later
    ''' assigns Nothing.
    ''' </summary>
    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(ExtOpeningAutoDimCond))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only the owner and the rule are set here; the view and every flag keep the values WPF gives
    ''' an unset dependency property until the caller fills them.
    ''' </summary>
    Public Sub New(eoad As ExtOpeningAutoDim, Optional r As String = "")
        ExtOpeningAutoDim = eoad
        Rule = r
    End Sub
End Class


End Namespace
