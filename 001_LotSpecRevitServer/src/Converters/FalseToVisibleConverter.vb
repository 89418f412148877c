' Maps a bound Boolean to WPF Visibility in inverted form, showing the element only while the flag
' is False; it converts one way only.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
    Public Class FalseToVisibleConverter
    Implements IValueConverter

    ''' <summary>
    ''' Convert bool to visbility
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As Visibility
        ' The Object is compared late-bound, so a boxed Boolean from the binding is compared by
        ' its value.
        If value = False Then
            result = Visibility.Visible
        Else
            ' Collapsed rather than Hidden, so the element also gives up its layout space.
            result = Visibility.Collapsed
        End If
        Return result
    End Function

    ''' <summary>
    ''' Convert back not needed; no implementation.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace
