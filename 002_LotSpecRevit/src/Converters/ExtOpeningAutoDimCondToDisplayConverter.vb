' Formats an exterior opening auto-dimension condition as text for a WPF binding, such as
' "LEFT/CENTER @FRONT/BACK". The part before the @ comes from the DimLeft, DimRight and DimCenter
' flags. The part after it comes from IsFront, IsBack, IsLeft and IsRight. Each group is written
' in that fixed order. The converter is one-way, and ConvertBack returns Nothing.
Imports LotSpec.Revit
Imports LotSpec.Revit.Models

Namespace Global.LotSpec.Revit.Converters
Public Class ExtOpeningAutoDimCondToDisplayConverter
    Implements System.Windows.Data.IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Try
            If value Is Nothing Then
                Return ""
            End If

            If TypeOf value Is ExtOpeningAutoDimCond Then
                Dim Cond As ExtOpeningAutoDimCond = CType(value, ExtOpeningAutoDimCond)
                Dim RetVal As String = ""

                ' A slash is added before a word only when an earlier flag of the same group was
                ' set, so a slash never leads or doubles. For example, DimRight and DimCenter set
                ' give "RIGHT/CENTER".
                If Cond.DimLeft Then
                    RetVal &= "LEFT"
                End If
                If Cond.DimRight Then
                    If Cond.DimLeft Then
                        RetVal &= "/"
                    End If
                    RetVal &= "RIGHT"
                End If
                If Cond.DimCenter Then
                    If Cond.DimLeft OrElse Cond.DimRight Then
                        RetVal &= "/"
                    End If
                    RetVal &= "CENTER"
                End If

                ' " @" is appended whatever the flags are, so a condition with no flags set shows
                ' just " @".
                RetVal &= " @"

                If Cond.IsFront Then
                    RetVal &= "FRONT"
                End If
                If Cond.IsBack Then
                    If Cond.IsFront Then
                        RetVal &= "/"
                    End If
                    RetVal &= "BACK"
                End If
                If Cond.IsLeft Then
                    If Cond.IsFront OrElse Cond.IsBack Then
                        RetVal &= "/"
                    End If
                    RetVal &= "LEFT"
                End If
                If Cond.IsRight Then
                    If Cond.IsFront OrElse Cond.IsBack OrElse Cond.IsLeft Then
                        RetVal &= "/"
                    End If
                    RetVal &= "RIGHT"
                End If

                Return RetVal
            End If  'is ExtOpeningAutoDimCond check

        Catch ex As Exception

        End Try
        ' Exceptions and values of other types both end here with an empty string.
        Return ""

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Nothing

    End Function

End Class
End Namespace
