' One condition of a scope box option: a rule string plus a "from" side and a "to" side, each with
' two reference planes and a point. The two Boolean flags are dependency properties for binding;
' the planes and points are plain fields.
Imports System.Windows
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class ScopeBoxOptCond
        Inherits DependencyObject

        ''' <summary>
        ''' Back-reference set by the constructor; ScopeBoxOpt's own constructor passes itself here
        ''' when it seeds its first condition.
        ''' </summary>
        Public Shared ScopeBoxOptProperty As DependencyProperty = DependencyProperty.Register("ScopeBoxOpt", GetType(ScopeBoxOpt), GetType(ScopeBoxOptCond))
        Public Property ScopeBoxOpt As ScopeBoxOpt
            Get
                Return GetValue(ScopeBoxOptProperty)
            End Get
            Set(value As ScopeBoxOpt)
                SetValue(ScopeBoxOptProperty, value)
            End Set
        End Property

        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(ScopeBoxOptCond))
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Because these are plain fields, assigning them does not notify bindings. FromPlanesSet
        ''' and ToPlanesSet are the bindable flags a view can show, and nothing in this class ties
        ''' them to whether these fields are filled.
        ''' </summary>
        Public FromPlane1 As DB.ReferencePlane
        Public FromPlane2 As DB.ReferencePlane
        Public ToPlane1 As DB.ReferencePlane
        Public ToPlane2 As DB.ReferencePlane

        Public xyzFrom As DB.XYZ
        Public xyzTo As DB.XYZ
    Public Shared FromPlanesSetProperty As DependencyProperty = DependencyProperty.Register("FromPlanesSet", GetType(Boolean), GetType(ScopeBoxOptCond))
    Public Property FromPlanesSet As Boolean
        Get
            Return GetValue(FromPlanesSetProperty)
        End Get
        Set(value As Boolean)
            SetValue(FromPlanesSetProperty, value)
        End Set
    End Property

    Public Shared ToPlanesSetProperty As DependencyProperty = DependencyProperty.Register("ToPlanesSet", GetType(Boolean), GetType(ScopeBoxOptCond))
    Public Property ToPlanesSet As Boolean
        Get
            Return GetValue(ToPlanesSetProperty)
        End Get
        Set(value As Boolean)
            SetValue(ToPlanesSetProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The rule defaults to an empty string, which is what ScopeBoxOpt passes for its initial
    ''' condition.
    ''' </summary>
    Public Sub New(sbo As ScopeBoxOpt, Optional r As String = "")
            ScopeBoxOpt = sbo
            Rule = r
        End Sub
    End Class
End Namespace
