' Turns a batch property option filter into a one-line WHERE clause for display in a WPF binding.
' Each condition's parameter is looked up on the element of the property option that owns the
' filter. Its name, comparison and value are joined in the order of the conditions. The converter
' is one-way: ConvertBack always returns Nothing.
Imports LotSpec.Revit
Imports LotSpec.Revit.Models
Imports Autodesk.Revit.DB
Namespace Global.LotSpec.Revit.Converters

Public Class BatchPropertyOptFilterToDisplayConverter
    Implements System.Windows.Data.IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            If value Is Nothing Then
                Return ""
            End If

            If TypeOf value Is BatchPropertyOptFilter Then
                Dim Filter As BatchPropertyOptFilter = CType(value, BatchPropertyOptFilter)
                Dim RetVal As String = ""

                ' Conditions without a usable parameter id are skipped and add no text, so a
                ' filter with none of them gives an empty string rather than "WHERE ". For
                ' example, conditions Width equal to 10 and Mark not equal to A give "WHERE Width
                ' = 10 AND Mark <> A".
                For Each Cond In Filter.Conditions
                    If Cond.ParameterId IsNot Nothing AndAlso Cond.ParameterId <> ElementId.InvalidElementId Then
                        If String.IsNullOrEmpty(RetVal) Then
                            RetVal = "WHERE "
                        Else
                            RetVal &= " AND "
                        End If

                        ' The parameter comes from the element of the filter's parent property
                        ' option, looked up by its id.
                        Dim Param As Parameter = ProjectTools.GetParameterById(Cond.BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem, Cond.ParameterId.IntegerValue)
                        RetVal &= Param.Definition.Name
                        If Cond.IsEqual Then
                            RetVal &= " = "
                        Else
                            RetVal &= " <> "
                        End If
                        ' Parameters stored as element ids show a placeholder here instead of the
                        ' stored option value.
                        If Param.StorageType = StorageType.ElementId Then
                            RetVal &= "*See Edit Dialog*"
                        Else
                            RetVal &= Cond.OptValue
                        End If
                    End If
                Next
                Return RetVal
            End If  'is BatchPropertyOptFilter check

        Catch ex As Exception

        End Try
        ' Any exception raised while building the text is swallowed, so the binding shows an empty
        ' string. A value of any other type also ends here.
        Return ""

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Nothing

    End Function

End Class

End Namespace
