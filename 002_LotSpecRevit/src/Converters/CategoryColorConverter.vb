Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
''' <summary>
''' Fill of a category icon: one colour for every category, none when there is no category.
''' </summary>
Public Class CategoryColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Brushes.Transparent
        Return Brushes.SteelBlue
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
