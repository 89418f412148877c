Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit.Attributes

Namespace Models

    ''' <summary>
    ''' One view-to-sheet parameter mapping: the choice lists offered for it and the current pick
    ''' from each.
    ''' </summary>
    Public Class MasterSetViewMap
        Inherits DependencyObject


        ' *  DEFINITIONS
        ' ********************************************************************************

        Public Shared SourceViewTypesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SourceViewTypes),
                                        GetType(ObservableCollection(Of EnumModel)), GetType(MasterSetViewMap))

        ''' <summary>
        ''' None of these registrations supplies metadata, so every list and selection defaults to
        ''' Nothing. The constructor creates the lists, so no instance depends on a shared default
        ''' collection.
        ''' </summary>
        Public Shared SourceValueTypesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SourceValueTypes),
                                        GetType(ObservableCollection(Of EnumModel)), GetType(MasterSetViewMap))

        ''' <summary>
        ''' This list, the sheet parameter list and the target list are shared with a template when
        ''' one is passed to the constructor. The three enum lists are not shared; each instance
        ''' builds its own.
        ''' </summary>
        Public Shared SourceViewParametersProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SourceViewParameters),
                                        GetType(ObservableCollection(Of ParameterModel)), GetType(MasterSetViewMap))

        Public Shared SourceSheetParametersProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SourceSheetParameters),
                                        GetType(ObservableCollection(Of ParameterModel)), GetType(MasterSetViewMap))

        ''' <summary>
        ''' This list is filled from OptionSetValueType and pairs with SelOptSetValue, which the
        ''' constructor leaves unselected.
        ''' </summary>
        Public Shared OptionSetValueTypesProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(OptionSetValueTypes),
                                        GetType(ObservableCollection(Of EnumModel)), GetType(MasterSetViewMap))

        Public Shared TargetParametersProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(TargetParameters),
                                        GetType(ObservableCollection(Of ParameterModel)), GetType(MasterSetViewMap))


        ''' <summary>
        ''' Selections must be items taken from the lists above. EnumModel compares by reference, so
        ''' a new EnumModel with the same name and value will not match a list entry.
        ''' </summary>
        Public Shared SelSourceViewTypeProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelSourceViewType), GetType(EnumModel), GetType(MasterSetViewMap))

        ''' <summary>
        ''' This selection starts at the first entry of SourceValueTypes, which is the member with
        ''' the lowest value.
        ''' </summary>
        Public Shared SelSourceValueTypeProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelSourceValueType), GetType(EnumModel), GetType(MasterSetViewMap))

        Public Shared SelSourceViewParameterProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelSourceViewParameter), GetType(ParameterModel), GetType(MasterSetViewMap))

        Public Shared SelSourceSheetParameterProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelSourceSheetParameter), GetType(ParameterModel), GetType(MasterSetViewMap))

        ''' <summary>
        ''' Unlike the two source type selections, this one has no default pick, so code reading it
        ''' must handle Nothing.
        ''' </summary>
        Public Shared SelOptSetValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelOptSetValue), GetType(EnumModel), GetType(MasterSetViewMap))

        ''' <summary>
        ''' CustomValue is free text kept beside the enum and parameter picks. It is not checked
        ''' against any list.
        ''' </summary>
        Public Shared CustomValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(CustomValue), GetType(String), GetType(MasterSetViewMap))

        ''' <summary>
        ''' The target pick is chosen from TargetParameters. No code here keeps it in step if that
        ''' shared list changes.
        ''' </summary>
        Public Shared SelTargetParameterProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SelTargetParameter), GetType(ParameterModel), GetType(MasterSetViewMap))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property SourceViewTypes() As ObservableCollection(Of EnumModel)
            Get
                ' GetValue returns Object, which is converted implicitly to the collection type on
                ' return.
                Return GetValue(SourceViewTypesProperty)
            End Get
            Set(value As ObservableCollection(Of EnumModel))
                SetValue(SourceViewTypesProperty, value)
            End Set
        End Property

        Public Property SourceValueTypes() As ObservableCollection(Of EnumModel)
            Get
                Return GetValue(SourceValueTypesProperty)
            End Get
            Set(value As ObservableCollection(Of EnumModel))
                SetValue(SourceValueTypesProperty, value)
            End Set
        End Property

        Public Property SourceViewParameters() As ObservableCollection(Of ParameterModel)
            Get
                Return GetValue(SourceViewParametersProperty)
            End Get
            Set(value As ObservableCollection(Of ParameterModel))
                SetValue(SourceViewParametersProperty, value)
            End Set
        End Property

        Public Property SourceSheetParameters() As ObservableCollection(Of ParameterModel)
            Get
                Return GetValue(SourceSheetParametersProperty)
            End Get
            Set(value As ObservableCollection(Of ParameterModel))
                SetValue(SourceSheetParametersProperty, value)
            End Set
        End Property

        Public Property OptionSetValueTypes() As ObservableCollection(Of EnumModel)
            Get
                Return GetValue(OptionSetValueTypesProperty)
            End Get
            Set(value As ObservableCollection(Of EnumModel))
                SetValue(OptionSetValueTypesProperty, value)
            End Set
        End Property

        Public Property TargetParameters() As ObservableCollection(Of ParameterModel)
            Get
                Return GetValue(TargetParametersProperty)
            End Get
            Set(value As ObservableCollection(Of ParameterModel))
                SetValue(TargetParametersProperty, value)
            End Set
        End Property


        Public Property SelSourceViewType() As EnumModel
            Get
                Return GetValue(SelSourceViewTypeProperty)
            End Get
            Set(value As EnumModel)
                SetValue(SelSourceViewTypeProperty, value)
            End Set
        End Property

        Public Property SelSourceValueType() As EnumModel
            Get
                Return GetValue(SelSourceValueTypeProperty)
            End Get
            Set(value As EnumModel)
                SetValue(SelSourceValueTypeProperty, value)
            End Set
        End Property

        Public Property SelSourceViewParameter() As ParameterModel
            Get
                Return GetValue(SelSourceViewParameterProperty)
            End Get
            Set(value As ParameterModel)
                SetValue(SelSourceViewParameterProperty, value)
            End Set
        End Property

        Public Property SelSourceSheetParameter() As ParameterModel
            Get
                Return GetValue(SelSourceSheetParameterProperty)
            End Get
            Set(value As ParameterModel)
                SetValue(SelSourceSheetParameterProperty, value)
            End Set
        End Property

        Public Property SelOptSetValue() As EnumModel
            Get
                Return GetValue(SelOptSetValueProperty)
            End Get
            Set(value As EnumModel)
                SetValue(SelOptSetValueProperty, value)
            End Set
        End Property

        Public Property CustomValue() As String
            Get
                Return GetValue(CustomValueProperty)
            End Get
            Set(value As String)
                SetValue(CustomValueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This stays Nothing until chosen, even when a template with a target already picked is
        ''' passed in.
        ''' </summary>
        Public Property SelTargetParameter() As ParameterModel
            Get
                Return GetValue(SelTargetParameterProperty)
            End Get
            Set(value As ParameterModel)
                SetValue(SelTargetParameterProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Sub New(Optional tmplt As MasterSetViewMap = Nothing)
            ' Each instance builds its own enum lists, so a template's enum entries and selections
            ' are never reused.
            SourceViewTypes = New ObservableCollection(Of EnumModel)
            ' Enum.GetValues returns members sorted by underlying value, so list order follows the
            ' numbers, not declaration order. Each entry keeps the member name as text and the
            ' value as an Integer.
            For Each val As MasterSetViewMapSourceViewType In System.Enum.GetValues(GetType(MasterSetViewMapSourceViewType))
                SourceViewTypes.Add(New EnumModel(val.ToString, val))
            Next

            SourceValueTypes = New ObservableCollection(Of EnumModel)
            ' Value types are filled with the same pattern, and their order follows the enum's
            ' numeric values.
            For Each val As MasterSetViewMapSourceValueType In System.Enum.GetValues(GetType(MasterSetViewMapSourceValueType))
                SourceValueTypes.Add(New EnumModel(val.ToString, val))
            Next

            OptionSetValueTypes = New ObservableCollection(Of EnumModel)
            ' Option set value types are filled the same way. Nothing is selected from this list
            ' here.
            For Each val As OptionSetValueType In System.Enum.GetValues(GetType(OptionSetValueType))
                OptionSetValueTypes.Add(New EnumModel(val.ToString, val))
            Next

            ' Without a template the parameter lists start empty. With one, the same collection
            ' instances are shared, not copied, so adding or removing a parameter in one map shows
            ' in the template and in every map built from it.
            If tmplt Is Nothing Then
                ' These lists start empty and are filled by callers after construction.
                SourceViewParameters = New ObservableCollection(Of ParameterModel)
                SourceSheetParameters = New ObservableCollection(Of ParameterModel)
                TargetParameters = New ObservableCollection(Of ParameterModel)
            Else
                ' Only these three lists come from the template. Its selections, CustomValue and
                ' enum lists are not copied, so the new map starts with its own defaults.
                SourceViewParameters = tmplt.SourceViewParameters
                SourceSheetParameters = tmplt.SourceSheetParameters
                TargetParameters = tmplt.TargetParameters

            End If
            ' CustomValue starts empty rather than Nothing.
            CustomValue = ""
            ' Defaults to the lowest-valued member; each of these enums needs at least one member
            ' or indexing throws. SelOptSetValue, both source parameter picks and
            ' SelTargetParameter stay Nothing until chosen.
            SelSourceViewType = SourceViewTypes(0)
            ' Because selections compare by reference, these picks are the same objects held in
            ' the lists, so a bound selector can match them. For example, with hypothetical
            ' members A = 2 and B = 1, the list is B then A, and B becomes the default.
            SelSourceValueType = SourceValueTypes(0)

        End Sub

    End Class

End Namespace
