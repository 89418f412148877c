Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports LotSpec.Revit.Models

Namespace Converters
''' <summary>
''' Command parameter taken from the element itself: the GlobalParameterOptCond it shows, or
''' Nothing when its DataContext is something else.
''' </summary>
Public Class GetGlobalParameterOptCondConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim elem = TryCast(value, FrameworkElement)
        If elem Is Nothing Then Return Nothing
        Return TryCast(elem.DataContext, GlobalParameterOptCond)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
