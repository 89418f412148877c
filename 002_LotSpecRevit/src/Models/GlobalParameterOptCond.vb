' Holds one rule and value for a global parameter option and keeps a display string in step with
' the value. Whenever OptValue changes, the callback reads the kind of value the global parameter
' in GlobalParameterOpt.Elem currently holds and turns OptValue into text. Strings and plain
' integers pass through unchanged, Yes/No integers become "Yes" or "No", and doubles are formatted
' in the document's units.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports CGVisions.Revit.XRAY

Namespace Models
Public Class GlobalParameterOptCond
    Inherits DependencyObject

    Public Shared GlobalParameterOptProperty = DependencyProperty.Register("GlobalParameterOpt", GetType(GlobalParameterOpt), GetType(GlobalParameterOptCond))
    Public Property GlobalParameterOpt As GlobalParameterOpt
        Get
            Return GetValue(GlobalParameterOptProperty)
        End Get
        Set(value As GlobalParameterOpt)
            SetValue(GlobalParameterOptProperty, value)
        End Set
    End Property

    Public Shared RuleProperty = DependencyProperty.Register("Rule", GetType(String), GetType(GlobalParameterOptCond))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property

    Public Shared OptValueProperty = DependencyProperty.Register("OptValue", GetType(String), GetType(GlobalParameterOptCond), New FrameworkPropertyMetadata(AddressOf OnOptValuePropertyChanged))
    Public Property OptValue As String
        Get
            Return GetValue(OptValueProperty)
        End Get
        Set(value As String)
            SetValue(OptValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnOptValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim GPOC As GlobalParameterOptCond = CType(d, GlobalParameterOptCond)
        ' Empty or Nothing returns before GlobalParameterOpt is touched. This is what lets the
        ' parameterless constructor set OptValue to "" without an owner.
        If String.IsNullOrEmpty(GPOC.OptValue) Then
            GPOC.OptDisplayValue = GPOC.OptValue
            Exit Sub
        End If
        Dim GP As GlobalParameter = CType(GPOC.GlobalParameterOpt.Elem, GlobalParameter)
        Dim PV As ParameterValue = GP.GetValue()
        Try
            ' Other value kinds, such as element ids, leave OptDisplayValue unchanged.
            If TypeOf PV Is StringParameterValue Then
                GPOC.OptDisplayValue = GPOC.OptValue
            ElseIf TypeOf PV Is IntegerParameterValue Then
                Dim IPV As IntegerParameterValue = PV
                If GP.GetDefinition.GetDataType = SpecTypeId.Boolean.YesNo Then
                    ' Any positive number reads as Yes: "1" gives Yes, while "0" or "-1" gives No.
                    If CInt(GPOC.OptValue) > 0 Then
                        GPOC.OptDisplayValue = "Yes"
                    Else
                        GPOC.OptDisplayValue = "No"
                    End If
                Else
                    GPOC.OptDisplayValue = GPOC.OptValue
                End If
            ElseIf TypeOf PV Is DoubleParameterValue Then
                Dim dpv As DoubleParameterValue = PV
                ' CDbl reads OptValue as a number in Revit's internal units, and the final True
                ' asks for the editing form of the formatted text.
                GPOC.OptDisplayValue = UnitFormatUtils.Format(GP.Document.GetUnits, GP.GetDefinition.GetDataType, CDbl(GPOC.OptValue), True)
            End If
        Catch ex As Exception
            GPOC.OptDisplayValue = ""
        End Try
    End Sub

    Public Shared OptDisplayValueProperty = DependencyProperty.Register("OptDisplayValue", GetType(String), GetType(GlobalParameterOptCond))
    Public Property OptDisplayValue As String
        Get
            Return GetValue(OptDisplayValueProperty)
        End Get
        Set(value As String)
            SetValue(OptDisplayValueProperty, value)
        End Set
    End Property

    Public Sub New()
        Rule = ""
        OptValue = ""
        OptDisplayValue = ""
    End Sub

    ''' <summary>
    ''' GlobalParameterOpt is assigned before OptValue so the callback can reach it; with OptValue
    ''' "" the callback returns early anyway.
    ''' </summary>
    Public Sub New(opt As GlobalParameterOpt, Optional r As String = "")
        GlobalParameterOpt = opt
        Rule = r
        OptValue = ""
        OptDisplayValue = ""
    End Sub


End Class
End Namespace
