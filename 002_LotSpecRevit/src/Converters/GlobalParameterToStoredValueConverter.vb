' Shows a global parameter's raw stored value as text, with no unit formatting and no Yes/No
' labels. Strings pass through, while integers and doubles are converted with ToString. As a
' result, doubles appear in Revit's internal units and Yes/No parameters appear as their stored
' integer. Null input, other input types, other value kinds and any exception give an empty
' string.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class GlobalParameterToStoredValueConverter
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
                    Return paramIntValue.Value.ToString

                ElseIf TypeOf paramValue Is DoubleParameterValue Then
                    Dim paramDoubleValue As DoubleParameterValue = paramValue
                    ' Double.ToString follows the current thread culture, so the decimal separator
                    ' depends on the machine's settings, not on the document's units.
                    Return paramDoubleValue.Value.ToString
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
