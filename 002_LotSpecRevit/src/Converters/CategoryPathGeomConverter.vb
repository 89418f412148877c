Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
''' <summary>
''' Shape of a category icon (24 x 24): a plain square for every category, nothing when there is
''' no category.
''' </summary>
Public Class CategoryPathGeomConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Geometry.Empty
        Return Geometry.Parse("M4,4 H20 V20 H4 Z")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
