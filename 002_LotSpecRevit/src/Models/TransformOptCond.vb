' One step of a transform option: a rule string and settings to translate by X, Y and Z, rotate by
' an angle, mirror and copy, plus the reference planes used for rotating and mirroring. The scalar
' settings are dependency properties so a view can bind them, while the plane references are plain
' fields. TransformOpt.FindDuplicate compares two conditions on these values, so a setting added
' here is ignored by that comparison unless it is added there too.
Imports System.Windows
Imports Autodesk.Revit
Imports System.Windows.Controls

Namespace Models
Public Class TransformOptCond
        Inherits DependencyObject

        ''' <summary>
        ''' Back-reference to the owning option, set by the constructor.
        ''' </summary>
        Public Shared TransformOptProperty As DependencyProperty = DependencyProperty.Register("TransformOpt", GetType(TransformOpt), GetType(TransformOptCond))
        Public Property TransformOpt As TransformOpt
            Get
                Return GetValue(TransformOptProperty)
            End Get
            Set(value As TransformOpt)
                SetValue(TransformOptProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' FindDuplicate lowercases this to compare it without regard to case; the constructor
        ''' defaults it to an empty string so that call does not meet Nothing.
        ''' </summary>
        Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(TransformOptCond))
        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property
    ''' <summary>
    ''' These are plain fields, so setting them raises no binding notification. FindDuplicate reads
    ''' their Id whenever the matching flag below is True on both conditions, so while
    ''' MirrorPlaneSet or RotatePlanesSet is True the matching field needs to hold a plane.
    ''' </summary>
    Public MirrorPlane As DB.ReferencePlane
    Public RotatePlane1 As DB.ReferencePlane
    Public RotatePlane2 As DB.ReferencePlane

    ''' <summary>
    ''' Translate, Rotate, Mirror and Copy are separate Booleans, so one condition can combine
    ''' several of them; FindDuplicate compares each one separately.
    ''' </summary>
    Public Shared TranslateProperty As DependencyProperty = DependencyProperty.Register("Translate", GetType(Boolean), GetType(TransformOptCond))
    Public Property Translate As Boolean
        Get
            Return GetValue(TranslateProperty)
        End Get
        Set(value As Boolean)
            SetValue(TranslateProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' FindDuplicate compares X, Y and Z with exact Double equality, so a value computed as 0.1 +
    ''' 0.2 and a stored 0.3 count as different.
    ''' </summary>
    Public Shared XProperty As DependencyProperty = DependencyProperty.Register("X", GetType(Double), GetType(TransformOptCond))
    Public Property X As Double
        Get
            Return GetValue(XProperty)
        End Get
        Set(value As Double)
            SetValue(XProperty, value)
        End Set
    End Property
    Public Shared YProperty As DependencyProperty = DependencyProperty.Register("Y", GetType(Double), GetType(TransformOptCond))
    Public Property Y As Double
        Get
            Return GetValue(YProperty)
        End Get
        Set(value As Double)
            SetValue(YProperty, value)
        End Set
    End Property
    Public Shared ZProperty As DependencyProperty = DependencyProperty.Register("Z", GetType(Double), GetType(TransformOptCond))
    Public Property Z As Double
        Get
            Return GetValue(ZProperty)
        End Get
        Set(value As Double)
            SetValue(ZProperty, value)
        End Set
    End Property

    Public Shared RotateProperty As DependencyProperty = DependencyProperty.Register("Rotate", GetType(Boolean), GetType(TransformOptCond))
    Public Property Rotate As Boolean
        Get
            Return GetValue(RotateProperty)
        End Get
        Set(value As Boolean)
            SetValue(RotateProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Also matched exactly by FindDuplicate; nothing here converts it, so its unit is whatever the
    ''' caller stores.
    ''' </summary>
    Public Shared RotateAngleProperty As DependencyProperty = DependencyProperty.Register("RotateAngle", GetType(Double), GetType(TransformOptCond))
    Public Property RotateAngle As Double
        Get
            Return GetValue(RotateAngleProperty)
        End Get
        Set(value As Double)
            SetValue(RotateAngleProperty, value)
        End Set
    End Property

    Public Shared MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(TransformOptCond))
    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    Public Shared CopyProperty As DependencyProperty = DependencyProperty.Register("Copy", GetType(Boolean), GetType(TransformOptCond))
    Public Property Copy As Boolean
        Get
            Return GetValue(CopyProperty)
        End Get
        Set(value As Boolean)
            SetValue(CopyProperty, value)
        End Set
    End Property

    Public Shared MirrorPlaneSetProperty As DependencyProperty = DependencyProperty.Register("MirrorPlaneSet", GetType(Boolean), GetType(TransformOptCond))
    Public Property MirrorPlaneSet As Boolean
        Get
            Return GetValue(MirrorPlaneSetProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorPlaneSetProperty, value)
        End Set
    End Property

    Public Shared RotatePlanesSetProperty As DependencyProperty = DependencyProperty.Register("RotatePlanesSet", GetType(Boolean), GetType(TransformOptCond))
    Public Property RotatePlanesSet As Boolean
        Get
            Return GetValue(RotatePlanesSetProperty)
        End Get
        Set(value As Boolean)
            SetValue(RotatePlanesSetProperty, value)
        End Set
    End Property



    ''' <summary>
    ''' Only the owner and the rule are set; every flag, value and plane stays at its default until
    ''' filled.
    ''' </summary>
    Public Sub New(tfo As TransformOpt, Optional r As String = "")
            TransformOpt = tfo
            Rule = r
        End Sub
    End Class
End Namespace
