Imports System.Globalization
Imports System.Windows.Data

Namespace Helpers.Converters
''' <summary>
''' Shows a text in upper case; Nothing stays Nothing.
''' </summary>
Public Class StringToUpperCase
    Implements IValueConverter

    ''' <summary>
    ''' Converts with the binding's culture rather than the current thread's, so casing rules such
    ''' as the Turkish dotted i follow the culture the binding supplies.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return value.ToString.ToUpper(culture)
    End Function

    ''' <summary>
    ''' Returning Binding.DoNothing makes a two-way binding leave its source unchanged, so the
    ''' upper-cased text is display only.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
