' Formats a global parameter's current value for display. Strings pass through unchanged. Yes/No
' parameters show "Yes" when the stored integer is positive and "No" otherwise, other integers
' return the number itself, and doubles are formatted with the document's units for the
' parameter's spec. Null input, other value kinds and any exception give an empty string.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class GlobalParameterToDisplayValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return ""
            End If
            If TypeOf value Is GlobalParameter Then
                Dim paramElem As GlobalParameter = value
                Dim paramValue = paramElem.GetValue()
                If TypeOf paramValue Is StringParameterValue Then
                    Dim paramStrValue As StringParameterValue = paramValue
                    Return paramStrValue.Value

                ElseIf TypeOf paramValue Is IntegerParameterValue Then
                    Dim paramIntValue As IntegerParameterValue = paramValue
                    ' Yes/No parameters store an integer, so the spec type, not the value kind,
                    ' decides whether a label is shown. For example, 1 gives "Yes" and 0 gives
                    ' "No".
                    If paramElem.GetDefinition.GetDataType = Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo Then
                        If paramIntValue.Value > 0 Then
                            Return "Yes"
                        Else
                            Return "No"
                        End If
                    Else
                        ' The integer is returned as a number, not as a string.
                        Return paramIntValue.Value
                    End If
                ElseIf TypeOf paramValue Is DoubleParameterValue Then
                    Dim paramDoubleValue As DoubleParameterValue = paramValue
                    ' Formatting goes through the document's unit settings, so a value held in
                    ' Revit's internal units is shown in the project's display units.
                    Return UnitFormatUtils.Format(paramElem.Document.GetUnits, paramElem.GetDefinition.GetDataType, paramDoubleValue.Value, True)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
