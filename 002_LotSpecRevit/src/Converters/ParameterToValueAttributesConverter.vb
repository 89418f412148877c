' Shows a parameter's raw integer as a short suffix, for a PropertyModel whose parameter stores an
' integer. Any other storage type, and null or non-PropertyModel input, give an empty string.
Imports System.Globalization
Imports System.Windows.Data
Imports LotSpec.Revit.Models
Imports Autodesk.Revit.DB

Namespace Converters
Public Class ParameterToValueAttributesConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse Not TypeOf value Is PropertyModel Then
            Return ""
        End If
        Dim prop As PropertyModel = value
        Dim retVal As String = ""
        ' The integer is wrapped in parentheses with a leading space, so 3 gives " ( 3 )". This
        ' lets the text sit directly after another value.
        If prop.Parameter.StorageType = StorageType.Integer Then
            retVal = retVal & " ( " & prop.Parameter.AsInteger() & " )"
        ElseIf prop.Parameter.StorageType = StorageType.Double Then

        End If
        Return retVal

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
