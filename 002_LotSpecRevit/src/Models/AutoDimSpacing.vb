Imports System.Windows

Namespace Models
''' <summary>
''' Side-by-side dimension settings for a plan: an offset and a spacing for each of the four sides,
''' plus a flag and a rule string that hide each side's overall dimension. They are dependency
''' properties so WPF controls can bind to them.
''' </summary>
Public Class AutoDimSpacing
    Inherits DependencyObject
    ''' <summary>
    ''' None of these registrations gives default metadata, so Doubles start at 0, Booleans at False
    ''' and Strings at Nothing. The constructors set the rule strings to "" for that reason.
    ''' </summary>
    Public Shared FrontOffsetProperty As DependencyProperty = DependencyProperty.Register("FrontOffset", GetType(Double), GetType(AutoDimSpacing))
    ''' <summary>
    ''' Each registration string must match its wrapper property name below, because WPF bindings
    ''' look the property up by that name. They also call GetValue and SetValue on the registered
    ''' key directly, without going through the wrapper. Registering the same name twice for this
    ''' owner type throws when the type initializes.
    ''' </summary>
    Public Shared BackOffsetProperty As DependencyProperty = DependencyProperty.Register("BackOffset", GetType(Double), GetType(AutoDimSpacing))
    Public Shared LeftOffsetProperty As DependencyProperty = DependencyProperty.Register("LeftOffset", GetType(Double), GetType(AutoDimSpacing))
    Public Shared RightOffsetProperty As DependencyProperty = DependencyProperty.Register("RightOffset", GetType(Double), GetType(AutoDimSpacing))
    ''' <summary>
    ''' The four spacing keys follow the offset pattern: Double type with a default of 0. The Revit
    ''' constructor fills them in inches, like the offsets.
    ''' </summary>
    Public Shared FrontSpacingProperty As DependencyProperty = DependencyProperty.Register("FrontSpacing", GetType(Double), GetType(AutoDimSpacing))
    Public Shared BackSpacingProperty As DependencyProperty = DependencyProperty.Register("BackSpacing", GetType(Double), GetType(AutoDimSpacing))
    Public Shared LeftSpacingProperty As DependencyProperty = DependencyProperty.Register("LeftSpacing", GetType(Double), GetType(AutoDimSpacing))
    Public Shared RightSpacingProperty As DependencyProperty = DependencyProperty.Register("RightSpacing", GetType(Double), GetType(AutoDimSpacing))
    ''' <summary>
    ''' The hide flags default to False. The Revit constructor leaves them False when the element
    ''' has no hide-overall entity.
    ''' </summary>
    Public Shared HideFrontOverallProperty As DependencyProperty = DependencyProperty.Register("HideFrontOverall", GetType(Boolean), GetType(AutoDimSpacing))
    Public Shared HideBackOverallProperty As DependencyProperty = DependencyProperty.Register("HideBackOverall", GetType(Boolean), GetType(AutoDimSpacing))
    Public Shared HideLeftOverallProperty As DependencyProperty = DependencyProperty.Register("HideLeftOverall", GetType(Boolean), GetType(AutoDimSpacing))
    Public Shared HideRightOverallProperty As DependencyProperty = DependencyProperty.Register("HideRightOverall", GetType(Boolean), GetType(AutoDimSpacing))
    ''' <summary>
    ''' The rule strings default to Nothing, which is why both constructors assign "" to them.
    ''' </summary>
    Public Shared HideFrontOverallRuleProperty As DependencyProperty = DependencyProperty.Register("HideFrontOverallRule", GetType(String), GetType(AutoDimSpacing))
    Public Shared HideBackOverallRuleProperty As DependencyProperty = DependencyProperty.Register("HideBackOverallRule", GetType(String), GetType(AutoDimSpacing))
    Public Shared HideLeftOverallRuleProperty As DependencyProperty = DependencyProperty.Register("HideLeftOverallRule", GetType(String), GetType(AutoDimSpacing))
    Public Shared HideRightOverallRuleProperty As DependencyProperty = DependencyProperty.Register("HideRightOverallRule", GetType(String), GetType(AutoDimSpacing))
    ''' <summary>
    ''' Code added to these wrappers would not run for values set through a binding, since bindings
    ''' write through SetValue on the key directly.
    ''' </summary>
    Public Property FrontOffset() As Double
        Get
            ' The key is registered as Double, so GetValue returns a boxed Double and never
            ' Nothing. CDbl only unboxes it.
            Return CDbl(GetValue(FrontOffsetProperty))
        End Get
        Set(value As Double)
            ' DependencyObject is a DispatcherObject, so calling SetValue from a thread other than
            ' the one that created this object throws InvalidOperationException.
            SetValue(FrontOffsetProperty, value)
        End Set
    End Property
    Public Property BackOffset() As Double
        Get
            Return CDbl(GetValue(BackOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(BackOffsetProperty, value)
        End Set
    End Property
    Public Property LeftOffset() As Double
        Get
            Return CDbl(GetValue(LeftOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(LeftOffsetProperty, value)
        End Set
    End Property
    Public Property RightOffset() As Double
        Get
            Return CDbl(GetValue(RightOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(RightOffsetProperty, value)
        End Set
    End Property
    Public Property FrontSpacing() As Double
        Get
            Return CDbl(GetValue(FrontSpacingProperty))
        End Get
        Set(value As Double)
            SetValue(FrontSpacingProperty, value)
        End Set
    End Property
    Public Property BackSpacing() As Double
        Get
            Return CDbl(GetValue(BackSpacingProperty))
        End Get
        Set(value As Double)
            SetValue(BackSpacingProperty, value)
        End Set
    End Property
    Public Property LeftSpacing() As Double
        Get
            Return CDbl(GetValue(LeftSpacingProperty))
        End Get
        Set(value As Double)
            SetValue(LeftSpacingProperty, value)
        End Set
    End Property
    Public Property RightSpacing() As Double
        Get
            Return CDbl(GetValue(RightSpacingProperty))
        End Get
        Set(value As Double)
            SetValue(RightSpacingProperty, value)
        End Set
    End Property
    Public Property HideFrontOverall() As Boolean
        Get
            ' The value is unboxed with CBool. Before any set, this returns the registered
            ' default, False.
            Return CBool(GetValue(HideFrontOverallProperty))
        End Get
        Set(value As Boolean)
            SetValue(HideFrontOverallProperty, value)
        End Set
    End Property
    Public Property HideBackOverall() As Boolean
        Get
            Return CBool(GetValue(HideBackOverallProperty))
        End Get
        Set(value As Boolean)
            SetValue(HideBackOverallProperty, value)
        End Set
    End Property
    Public Property HideLeftOverall() As Boolean
        Get
            Return CBool(GetValue(HideLeftOverallProperty))
        End Get
        Set(value As Boolean)
            SetValue(HideLeftOverallProperty, value)
        End Set
    End Property
    Public Property HideRightOverall() As Boolean
        Get
            Return CBool(GetValue(HideRightOverallProperty))
        End Get
        Set(value As Boolean)
            SetValue(HideRightOverallProperty, value)
        End Set
    End Property
    Public Property HideFrontOverallRule() As String
        Get
            ' CStr of Nothing gives Nothing, so this returns Nothing only if Nothing was stored.
            ' Both constructors replace the default with "".
            Return CStr(GetValue(HideFrontOverallRuleProperty))
        End Get
        Set(value As String)
            SetValue(HideFrontOverallRuleProperty, value)
        End Set
    End Property
    Public Property HideBackOverallRule() As String
        Get
            Return CStr(GetValue(HideBackOverallRuleProperty))
        End Get
        Set(value As String)
            SetValue(HideBackOverallRuleProperty, value)
        End Set
    End Property
    Public Property HideLeftOverallRule() As String
        Get
            Return CStr(GetValue(HideLeftOverallRuleProperty))
        End Get
        Set(value As String)
            SetValue(HideLeftOverallRuleProperty, value)
        End Set
    End Property
    Public Property HideRightOverallRule() As String
        Get
            Return CStr(GetValue(HideRightOverallRuleProperty))
        End Get
        Set(value As String)
            SetValue(HideRightOverallRuleProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Plain field, not a dependency property, so bindings get no change notice when it is
    ''' reassigned.
    ''' </summary>
    Public lspecfile As String

    ''' <summary>
    ''' Blank settings: offsets and spacing stay 0 and all hide flags stay False.
    ''' </summary>
    Sub New(_lspecfile As String)
        ' The file name is stored as given, with no check for Nothing or empty.
        lspecfile = _lspecfile
        ' The four rules are set to "" so that readers get an empty string rather than Nothing
        ' when no rule has been entered.
        HideFrontOverallRule = ""
        HideBackOverallRule = ""
        HideLeftOverallRule = ""
        HideRightOverallRule = ""
    End Sub

    ''' <summary>
    ''' Loads settings from two separate extensible storage entities on elem. Each one is checked on
    ''' its own, so either may be missing without affecting the other.
    ''' </summary>
    Sub New(elem As Autodesk.Revit.DB.Element, _lspecfile As String)
        ' Both schemas are looked up before the entities are read. Each entity read below needs
        ' its own schema.
        Dim mySchema As Autodesk.Revit.DB.ExtensibleStorage.Schema = Revit.MySchemas.AutoDimSpacingSchema()
        Dim mySchema2 As Autodesk.Revit.DB.ExtensibleStorage.Schema = Revit.MySchemas.ExtAutoDimHideOverallSchema()
        ' Revit's GetEntity returns an entity whose IsValid is False when the element has no data
        ' for that schema, rather than returning Nothing. That is why IsValid is tested below
        ' instead of a null check.
        Dim myEntity As Autodesk.Revit.DB.ExtensibleStorage.Entity = elem.GetEntity(mySchema)
        Dim myEntity2 As Autodesk.Revit.DB.ExtensibleStorage.Entity = elem.GetEntity(mySchema2)
        ' The file name is set whether or not either entity exists.
        lspecfile = _lspecfile
        ' When elem has no spacing entity, all offsets and spacings keep their default of 0.
        If myEntity.IsValid Then
            ' Passing UnitTypeId.Inches converts from Revit internal feet, so a stored 1.5 ft
            ' reads back as 18. Field names must match the schema exactly.
            FrontOffset = myEntity.Get(Of Double)(myEntity.Schema.GetField("FrontOffset"), Autodesk.Revit.DB.UnitTypeId.Inches)
            ' Every offset and spacing is read with the same inches unit, so all eight values
            ' share one unit. For example, a stored back offset of 0.25 ft becomes 3.
            BackOffset = myEntity.Get(Of Double)(myEntity.Schema.GetField("BackOffset"), Autodesk.Revit.DB.UnitTypeId.Inches)
            LeftOffset = myEntity.Get(Of Double)(myEntity.Schema.GetField("LeftOffset"), Autodesk.Revit.DB.UnitTypeId.Inches)
            RightOffset = myEntity.Get(Of Double)(myEntity.Schema.GetField("RightOffset"), Autodesk.Revit.DB.UnitTypeId.Inches)
            ' The spacings follow the same conversion as the offsets. A stored spacing of 2 ft
            ' becomes 24.
            FrontSpacing = myEntity.Get(Of Double)(myEntity.Schema.GetField("FrontSpacing"), Autodesk.Revit.DB.UnitTypeId.Inches)
            BackSpacing = myEntity.Get(Of Double)(myEntity.Schema.GetField("BackSpacing"), Autodesk.Revit.DB.UnitTypeId.Inches)
            LeftSpacing = myEntity.Get(Of Double)(myEntity.Schema.GetField("LeftSpacing"), Autodesk.Revit.DB.UnitTypeId.Inches)
            RightSpacing = myEntity.Get(Of Double)(myEntity.Schema.GetField("RightSpacing"), Autodesk.Revit.DB.UnitTypeId.Inches)
        End If
        ' This check is independent of the spacing entity. An element may carry hide settings
        ' without spacing data, or the reverse.
        If myEntity2.IsValid Then
            ' The stored field names drop the "Overall" part used by the property names, for
            ' example HideFront maps to HideFrontOverall.
            HideFrontOverall = myEntity2.Get(Of Boolean)(myEntity2.Schema.GetField("HideFront"))
            ' Boolean fields are read without a unit argument, since they are not measurable
            ' values.
            HideBackOverall = myEntity2.Get(Of Boolean)(myEntity2.Schema.GetField("HideBack"))
            HideLeftOverall = myEntity2.Get(Of Boolean)(myEntity2.Schema.GetField("HideLeft"))
            HideRightOverall = myEntity2.Get(Of Boolean)(myEntity2.Schema.GetField("HideRight"))
            ' Rule strings are copied exactly as stored, so they may be empty.
            HideFrontOverallRule = myEntity2.Get(Of String)(myEntity2.Schema.GetField("HideFrontRule"))
            HideBackOverallRule = myEntity2.Get(Of String)(myEntity2.Schema.GetField("HideBackRule"))
            HideLeftOverallRule = myEntity2.Get(Of String)(myEntity2.Schema.GetField("HideLeftRule"))
            HideRightOverallRule = myEntity2.Get(Of String)(myEntity2.Schema.GetField("HideRightRule"))
        Else
            ' This branch matches the blank constructor, so rules read "" and not Nothing when the
            ' element lacks a hide entity. The flags stay False.
            HideFrontOverallRule = ""
            HideBackOverallRule = ""
            HideLeftOverallRule = ""
            HideRightOverallRule = ""
        End If
    End Sub
End Class
End Namespace
