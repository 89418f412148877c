' Formats a property option condition as "IF rule THEN name = value" for a WPF binding. The
' parameter's name and storage type are read from the option's element. ConvertBack returns
' Nothing.
Imports LotSpec.Revit
Imports LotSpec.Revit.Models
Imports Autodesk.Revit.DB
Namespace Global.LotSpec.Revit.Converters

Public Class PropertyOptCondToDisplayConverter
    Implements System.Windows.Data.IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            If value Is Nothing Then
                Return ""
            End If

            If TypeOf value Is PropertyOptCond Then
                Dim Cond As PropertyOptCond = CType(value, PropertyOptCond)
                Dim RetVal As String = ""

                RetVal = "IF " & Cond.Rule & " THEN "
                ' With no usable parameter id the text stops after "THEN ", for example "IF Corner
                ' THEN ".
                If Cond.ParameterId IsNot Nothing AndAlso Cond.ParameterId <> ElementId.InvalidElementId Then

                    ' The stored integer id is treated as a BuiltInParameter value when the
                    ' parameter is looked up on the element. Any exception while building the text
                    ' is caught below, and the binding then gets an empty string.
                    Dim Param As Parameter = Cond.PropertyOpt.Elem.Parameter(CType(Cond.ParameterId.IntegerValue, BuiltInParameter))
                    RetVal &= Param.Definition.Name & " = "
                    If Param.StorageType = StorageType.ElementId Then
                        RetVal &= "*See Edit Dialog*"
                    Else
                        RetVal &= Cond.OptValue
                    End If
                End If
                Return RetVal
            End If  'is PropertyOptCond check

        Catch ex As Exception

        End Try
        Return ""

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Nothing

    End Function

End Class

End Namespace
