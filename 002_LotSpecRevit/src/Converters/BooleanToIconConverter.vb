Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
''' <summary>
''' Expander icon of a tree row: a minus sign when True (expanded), a plus sign otherwise.
''' </summary>
Public Class BooleanToIconConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim data = If(TypeOf value Is Boolean AndAlso CBool(value), "M0,3 H8 V5 H0 Z", "M0,3 H3 V0 H5 V3 H8 V5 H5 V8 H3 V5 H0 Z")
        Return New DrawingImage(New GeometryDrawing(Brushes.DodgerBlue, Nothing, Geometry.Parse(data)))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
