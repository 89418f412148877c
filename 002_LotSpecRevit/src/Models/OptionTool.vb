Imports System.Windows
Imports Autodesk.Revit.DB
Imports System.Collections.ObjectModel


Namespace Models

    ' ********************************************************************************
    Public Class OptionTool
        Inherits DependencyObject

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared IsCheckedProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsChecked), GetType(Boolean), GetType(OptionTool))

        ''' <summary>
        ''' Type is stored as OptionToolType. TypeDisplay is derived from it only in the second
        ''' constructor, so setting Type later leaves TypeDisplay unchanged.
        ''' </summary>
        Public Shared TypeProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Type), GetType(OptionToolType), GetType(OptionTool))

        Public Shared TypeDisplayProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(TypeDisplay), GetType(String), GetType(OptionTool))

        ''' <summary>
        ''' Condition is plain text; neither constructor parses or checks it.
        ''' </summary>
        Public Shared ConditionProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Condition), GetType(String), GetType(OptionTool))

        ''' <summary>
        ''' Elems holds Revit Element references. Both constructors create a fresh collection for
        ''' each instance.
        ''' </summary>
        Public Shared ElemsProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Elems), GetType(ObservableCollection(Of Element)), GetType(OptionTool))

        ''' <summary>
        ''' HasErrors is only stored. Within this class, only the second constructor assigns it.
        ''' </summary>
        Public Shared HasErrorsProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(HasErrors), GetType(Boolean), GetType(OptionTool))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property IsChecked() As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Property Type() As OptionToolType
            Get
                ' The boxed enum value is converted implicitly on return. Before any assignment,
                ' this returns the enum's default value.
                Return GetValue(TypeProperty)
            End Get
            Set(value As OptionToolType)
                SetValue(TypeProperty, value)
            End Set
        End Property

        Public Property TypeDisplay() As String
            Get
                Return GetValue(TypeDisplayProperty)
            End Get
            Set(value As String)
                SetValue(TypeDisplayProperty, value)
            End Set
        End Property

        Public Property Condition() As String
            Get
                Return GetValue(ConditionProperty)
            End Get
            Set(value As String)
                SetValue(ConditionProperty, value)
            End Set
        End Property

        Public Property Elems() As ObservableCollection(Of Element)
            Get
                Return GetValue(ElemsProperty)
            End Get
            Set(value As ObservableCollection(Of Element))
                SetValue(ElemsProperty, value)
            End Set
        End Property

        Public Property HasErrors() As Boolean
            Get
                Return GetValue(HasErrorsProperty)
            End Get
            Set(value As Boolean)
                SetValue(HasErrorsProperty, value)
            End Set
        End Property


        ' ********************************************************************************
        Public Sub New()
            ' New tools start checked. This constructor leaves Type at the enum's default value,
            ' HasErrors False and TypeDisplay empty rather than mapped.
            IsChecked = True
            ' TypeDisplay stays empty instead of receiving a label, because the mapping below runs
            ' only in the other constructor.
            TypeDisplay = ""
            Condition = ""
            Elems = New ObservableCollection(Of Element)
        End Sub

        ' ********************************************************************************
        Public Sub New(_Type As OptionToolType, _Condition As String, _Elems As List(Of Autodesk.Revit.DB.Element), _HasErrors As Boolean)
            ' New tools start checked in this constructor as well.
            IsChecked = True
            ' Type is assigned first because the chain below reads the property back, not the
            ' parameter. For example, _Type = ScopeBoxOption fails four tests and then sets "Scope
            ' Box Option".
            Type = _Type

            ' Each tool type maps to a fixed display label. A member added to OptionToolType
            ' without a branch here shows as "Unknown".
            If Type = OptionToolType.ObjectOption Then
                TypeDisplay = "Object Option"
            ElseIf Type = OptionToolType.PropertyOption Then
                TypeDisplay = "Property Option"
            ElseIf Type = OptionToolType.TextOption Then
                TypeDisplay = "Text Option"
            ElseIf Type = OptionToolType.TransformOption Then
                TypeDisplay = "Transform Option"
            ElseIf Type = OptionToolType.ScopeBoxOption Then
                TypeDisplay = "Scope Box Option"
            ElseIf Type = OptionToolType.GlobalParameterOption Then
                TypeDisplay = "Global Parameter Option"
            ElseIf Type = OptionToolType.ExtOpeningAutoDim Then
                ' Labels are not always the member name with spaces added. ExtOpeningAutoDim shows
                ' as "Ext Opg Auto Dim", and IntAutoDimWallOverride below drops "Wall".
                TypeDisplay = "Ext Opg Auto Dim"
            ElseIf Type = OptionToolType.WorksetOption Then
                TypeDisplay = "Workset Option"
            ElseIf Type = OptionToolType.IntAutoDimLine Then
                TypeDisplay = "Int Auto Dim Line"
            ElseIf Type = OptionToolType.IntAutoDimWallOverride Then
                TypeDisplay = "Int Auto Dim Override"
            Else
                ' This branch is also reached for an integer cast to OptionToolType that matches
                ' no named member.
                TypeDisplay = "Unknown"
            End If

            ' Condition is stored as given, so Nothing stays Nothing. The parameterless
            ' constructor sets an empty string instead.
            Condition = _Condition
            ' The list is copied into a new collection, so later changes to the caller's list are
            ' not seen here. A Nothing list throws.
            Elems = New ObservableCollection(Of Element)(_Elems)
            ' The flag is taken from the caller as is; no check is made against Elems or
            ' Condition.
            HasErrors = _HasErrors
        End Sub

    End Class

End Namespace
