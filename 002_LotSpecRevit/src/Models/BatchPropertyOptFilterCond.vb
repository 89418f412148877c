' Holds one condition of a batch filter: the chosen parameter, the value to compare with, and
' whether the two must be equal or must differ. Change callbacks translate the UI-facing
' properties SelProperty, SelElemValue, SelEnumValue and YesNoValue into the plain ParameterId and
' ElementId fields and the OptValue string, which BatchPropertyOpt.GetAffectedElements reads.
' Every callback returns early while the owning filter IsLoading, so restoring saved values does
' not reset other fields. Otherwise each change ends by asking the owning filter to refresh its
' display.
Imports CGVisions.Revit.XRAY
Imports System.Windows
Imports Autodesk.Revit.DB

Namespace Models
Public Class BatchPropertyOptFilterCond
    Inherits DependencyObject

    ''' <summary>
    ''' A plain field, not a dependency property, so changing it raises no callback or binding
    ''' update. OnSelPropertyChanged sets it, and it is read when elements are tested.
    ''' </summary>
    Public ParameterId As ElementId

    ''' <summary>
    ''' Target element for conditions on ElementId-typed parameters. Nothing makes the condition
    ''' reject every element.
    ''' </summary>
    Public ElementId As ElementId

    Public Shared InitialParameterProperty = DependencyProperty.Register("InitialParameter", GetType(Parameter), GetType(BatchPropertyOptFilterCond))
    Public Property InitialParameter As Parameter
        Get
            Return GetValue(InitialParameterProperty)
        End Get
        Set(value As Parameter)
            SetValue(InitialParameterProperty, value)
        End Set
    End Property

    Public Shared InitialOptValueProperty = DependencyProperty.Register("InitialOptValue", GetType(String), GetType(BatchPropertyOptFilterCond))
    Public Property InitialOptValue As String
        Get
            Return GetValue(InitialOptValueProperty)
        End Get
        Set(value As String)
            SetValue(InitialOptValueProperty, value)
        End Set
    End Property


    Public Shared GUIDProperty As DependencyProperty = DependencyProperty.Register("GUID", GetType(System.Guid), GetType(BatchPropertyOptFilterCond))
    Public Property GUID As System.Guid
        Get
            Return Me.GetValue(GUIDProperty)
        End Get
        Set(value As System.Guid)
            Me.SetValue(GUIDProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The owning filter. Every callback dereferences it, so it must be set before any other
    ''' property changes value.
    ''' </summary>
    Public Shared BatchPropertyOptFilterProperty = DependencyProperty.Register("BatchPropertyOptFilter", GetType(BatchPropertyOptFilter), GetType(BatchPropertyOptFilterCond))
    Public Property BatchPropertyOptFilter As BatchPropertyOptFilter
        Get
            Return GetValue(BatchPropertyOptFilterProperty)
        End Get
        Set(value As BatchPropertyOptFilter)
            SetValue(BatchPropertyOptFilterProperty, value)
        End Set
    End Property


    Public Shared SelPropertyProperty = DependencyProperty.Register("SelProperty", GetType(PropertyModel), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnSelPropertyChanged))
    Public Property SelProperty As PropertyModel
        Get
            Return GetValue(SelPropertyProperty)
        End Get
        Set(value As PropertyModel)
            SetValue(SelPropertyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Choosing a new parameter discards every value tied to the old one. Clearing SelElemValue and
    ''' YesNoValue may fire their own callbacks, so UpdateFilterDisplay can run more than once for a
    ''' single change.
    ''' </summary>
    Private Shared Sub OnSelPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        If Not FC.SelProperty Is Nothing AndAlso Not FC.SelProperty.Parameter Is Nothing Then
            FC.ParameterId = FC.SelProperty.Parameter.Id
        Else
            FC.ParameterId = Nothing
        End If
        FC.SelElemValue = Nothing
        FC.ElementId = Nothing
        FC.SelEnumValue = Nothing
        FC.YesNoValue = False
        ' A Yes/No parameter starts with OptValue "0", because YesNoValue was just set to False
        ' and Convert.ToInt32(False) is 0. Any other type starts with an empty OptValue.
        If Not FC.SelProperty Is Nothing AndAlso Not FC.SelProperty.Parameter Is Nothing AndAlso
            FC.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
            FC.OptValue = Convert.ToInt32(FC.YesNoValue).ToString
        Else
            FC.OptValue = ""
        End If
        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    Public Shared SelElemValueProperty = DependencyProperty.Register("SelElemValue", GetType(Element), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnSelElemValueChanged))
    Public Property SelElemValue As Element
        Get
            Return GetValue(SelElemValueProperty)
        End Get
        Set(value As Element)
            SetValue(SelElemValueProperty, value)
        End Set
    End Property
    Private Shared Sub OnSelElemValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        ' ElementId follows the picked element's Id, and clearing the pick clears it.
        If Not FC.SelElemValue Is Nothing Then
            FC.ElementId = FC.SelElemValue.Id
        Else
            FC.ElementId = Nothing
        End If

        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    Public Shared SelEnumValueProperty = DependencyProperty.Register("SelEnumValue", GetType(EnumModel), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnSelEnumValueChanged))
    Public Property SelEnumValue As EnumModel
        Get
            Return GetValue(SelEnumValueProperty)
        End Get
        Set(value As EnumModel)
            SetValue(SelEnumValueProperty, value)
        End Set
    End Property
    Private Shared Sub OnSelEnumValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        ' Clearing the enum pick leaves OptValue as it was. A pick stores its Value as text, which
        ' the Integer branch of GetAffectedElements parses back to a number.
        If Not FC.SelEnumValue Is Nothing Then

            FC.OptValue = FC.SelEnumValue.Value.ToString
        End If
        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    Public Shared YesNoValueProperty = DependencyProperty.Register("YesNoValue", GetType(Boolean), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnYesNoValueChanged))
    Public Property YesNoValue As Boolean
        Get
            Return GetValue(YesNoValueProperty)
        End Get
        Set(value As Boolean)
            SetValue(YesNoValueProperty, value)
        End Set
    End Property
    Private Shared Sub OnYesNoValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        ' Only a Yes/No parameter writes through: True gives "1" and False gives "0". For any
        ' other type the flag changes nothing but the display.
        If Not FC.SelProperty Is Nothing AndAlso Not FC.SelProperty.Parameter Is Nothing AndAlso
            FC.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
            FC.OptValue = Convert.ToInt32(FC.YesNoValue).ToString
        End If
        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    Public Shared OptValueProperty = DependencyProperty.Register("OptValue", GetType(String), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnOptValueChanged))
    Public Property OptValue As String
        Get
            Return GetValue(OptValueProperty)
        End Get
        Set(value As String)
            SetValue(OptValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' OptValue needs no translation step, so this callback only refreshes the display.
    ''' </summary>
    Private Shared Sub OnOptValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    ''' <summary>
    ''' True requires a match and False requires a mismatch. The constructor starts it at True.
    ''' </summary>
    Public Shared IsEqualProperty = DependencyProperty.Register("IsEqual", GetType(Boolean), GetType(BatchPropertyOptFilterCond), New FrameworkPropertyMetadata(AddressOf OnIsEqualChanged))
    Public Property IsEqual As Boolean
        Get
            Return GetValue(IsEqualProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsEqualProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsEqualChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim FC As BatchPropertyOptFilterCond = CType(d, BatchPropertyOptFilterCond)
        If FC.BatchPropertyOptFilter.IsLoading Then Exit Sub
        FC.BatchPropertyOptFilter.UpdateFilterDisplay(Nothing)
    End Sub

    ''' <summary>
    ''' The owner is assigned first because setting OptValue and IsEqual away from their defaults
    ''' fires callbacks that read BatchPropertyOptFilter.IsLoading.
    ''' </summary>
    Public Sub New(bpof As BatchPropertyOptFilter)
        BatchPropertyOptFilter = bpof
        GUID = System.Guid.NewGuid()
        OptValue = ""
        IsEqual = True
    End Sub

End Class
End Namespace
