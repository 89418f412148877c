' Reports whether a bound value is the invalid element id, for use as an enable flag in a WPF
' binding. ConvertBack returns Nothing.
Imports LotSpec.Revit
Imports Autodesk.Revit.DB
Namespace Global.LotSpec.Revit.Converters

''' <summary>
''' Class returns True if level value = ElementId.InvalidElementId.
''' </summary>

Public Class IsInvalidElementIdToEnableConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' TryCast yields Nothing for a null value or for any non-ElementId, and both cases return
        ' False. Only an ElementId equal to InvalidElementId returns True.
        Dim Id As ElementId = TryCast(value, ElementId)
        If Id Is Nothing Then
            Return False
        ElseIf value Is Nothing OrElse CType(value, ElementId) = ElementId.InvalidElementId Then
            Return True
        End If
        Return False

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Nothing

    End Function

End Class

End Namespace
