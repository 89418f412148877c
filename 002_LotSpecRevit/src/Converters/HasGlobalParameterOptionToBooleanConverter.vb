' Reports whether a global parameter has any option conditions. It looks up the parameter's option
' through GetGlobalParameterOption and returns True only when that option has at least one
' condition. Null input, non-parameter input and any exception give False.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class HasGlobalParameterOptionToBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then
                Return False
            End If
            If TypeOf value Is GlobalParameter Then
                Dim paramElem As GlobalParameter = value
                ' Any exception, including one caused by a missing option, is caught and ends in
                ' False.
                Dim opt = GetGlobalParameterOption(paramElem.Document, paramElem)
                If opt.Conditions.Count > 0 Then
                    Return True
                End If
            End If
        Catch ex As Exception
        End Try
        Return False


    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
