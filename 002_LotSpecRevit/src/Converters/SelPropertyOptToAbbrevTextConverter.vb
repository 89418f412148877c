Imports System.Globalization
Imports System.Windows.Data
Imports LotSpec.Revit.Models

Namespace Converters
''' <summary>
''' Tab header of a property option condition: its rule, cut to 15 characters. A condition
''' without a rule shows "(no rule)".
''' </summary>
Public Class SelPropertyOptToAbbrevTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim cond = TryCast(value, PropertyOptCond)
        If cond Is Nothing Then Return ""
        If String.IsNullOrEmpty(cond.Rule) Then Return "(no rule)"
        If cond.Rule.Length > 15 Then Return cond.Rule.Substring(0, 15) & "..."
        Return cond.Rule
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
