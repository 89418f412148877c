' Builds a readable summary of the rules attached to a global parameter's option, in the form "If
' <rule> Then Value = <value>". GetGlobalParameterOption supplies the option from the parameter's
' document, and each condition adds one clause, with clauses joined by " OR ". The kind of value
' the parameter currently holds decides how each condition's stored value is labelled, in the same
' way as the display-value converter. Null or non-parameter input gives an empty string. If a
' failure happens partway through, the clauses built so far are returned.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class GlobalParameterToOptionLabelConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim retVal = ""
        Try
            If value Is Nothing Then
                Return retVal
            End If
            If TypeOf value Is GlobalParameter Then
                Dim paramElem As GlobalParameter = value
                Dim paramValue = paramElem.GetValue()
                Dim opt = GetGlobalParameterOption(paramElem.Document, paramElem)

                For Each optCond As GlobalParameterOptCond In opt.Conditions
                    Dim valueLabel As String = ""
                    ' If a condition's value cannot be labelled, for example non-numeric text on a
                    ' numeric spec, it still adds a clause, just with an empty value.
                    Try


                        If TypeOf paramValue Is StringParameterValue Then
                            valueLabel = optCond.OptValue

                        ElseIf TypeOf paramValue Is IntegerParameterValue Then
                            Dim paramIntValue As IntegerParameterValue = paramValue
                            If paramElem.GetDefinition.GetDataType = Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo Then
                                ' Any positive number reads as "Yes". For example, "1" gives Yes
                                ' and "0" gives No; text that is not a number leaves the label
                                ' empty.
                                If CInt(optCond.OptValue) > 0 Then
                                    valueLabel = "Yes"
                                Else
                                    valueLabel = "No"
                                End If
                            Else
                                valueLabel = optCond.OptValue
                            End If

                        ElseIf TypeOf paramValue Is DoubleParameterValue Then
                            Dim paramDoubleValue As DoubleParameterValue = paramValue
                            valueLabel = UnitFormatUtils.Format(paramElem.Document.GetUnits, paramElem.GetDefinition.GetDataType, CDbl(optCond.OptValue), True)
                        End If
                    Catch ex As Exception
                    End Try

                    ' The separator is added before every clause except the first. For example,
                    ' two conditions give "If A Then Value = 1 OR If B Then Value = 2", and an
                    ' option with no conditions gives an empty string.
                    If Not String.IsNullOrEmpty(retVal) Then
                        retVal &= " OR "
                    End If
                    retVal &= "If " & optCond.Rule & " Then Value = " & valueLabel
                Next

            End If
        Catch ex As Exception
        End Try
        Return retVal


    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
