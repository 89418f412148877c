' Inverts a bound Boolean, for example to enable a control while a flag is off; the reverse
' direction is not converted.
Imports System.Windows.Data
Namespace Converters
    Public Class NegateBooleanConverter
    Implements IValueConverter

    ''' <summary>
    ''' Negate a bool.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A value equal to True gives False; otherwise the result is True.
        If value = True Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Convert back not needed; no implementation.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
