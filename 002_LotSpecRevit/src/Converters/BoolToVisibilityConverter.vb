Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' True shows the element; False or Nothing collapses it.
''' </summary>
Public Class BoolToVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Any value that is not a boxed Boolean, such as the string "True" or the Integer 1, also
    ''' collapses, because the type test runs before CBool.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function

    ''' <summary>
    ''' Only Visibility.Visible maps back to True; Hidden, Collapsed and any non-Visibility value
    ''' give False.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
    End Function
End Class
End Namespace
