' Shows the value stored in one option condition of a global parameter, formatted according to the
' kind of value the parameter currently holds. For string and integer parameters the condition's
' raw stored text is shown. For double parameters that text is parsed as a number and formatted
' with the document's unit settings for the parameter's spec. Null or wrong-type input, other
' value kinds and any failure, such as text that cannot be parsed as a number, give an empty
' string.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class GlobalParameterOptCondToDisplayValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return ""
            End If
            If TypeOf value Is GlobalParameterOptCond Then
                Dim globalParamOptCond As GlobalParameterOptCond = value
                ' The parameter's live value is read only to learn its storage kind; the text
                ' shown always comes from the condition.
                Dim paramElem As GlobalParameter = globalParamOptCond.GlobalParameterOpt.Elem
                Dim paramValue = paramElem.GetValue()
                If TypeOf paramValue Is StringParameterValue Then
                    Return globalParamOptCond.OptValue

                ElseIf TypeOf paramValue Is IntegerParameterValue Then
                    Return globalParamOptCond.OptValue

                ElseIf TypeOf paramValue Is DoubleParameterValue Then
                    Dim paramDoubleValue As DoubleParameterValue = paramValue
                    ' The final argument marks the formatted text as meant for editing rather than
                    ' plain display.
                    Return UnitFormatUtils.Format(paramElem.Document.GetUnits, paramElem.GetDefinition.GetDataType, CDbl(globalParamOptCond.OptValue), True)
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
