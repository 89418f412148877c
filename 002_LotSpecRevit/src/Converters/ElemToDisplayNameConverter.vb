' Turns a bound Revit element into a display string for a WPF binding: element types show as
' family name and type name, nested family type references the same way, and any other element
' shows its own name. Null or non-element input, and any exception while reading names, give an
' empty string; converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB

Namespace Converters
Public Class ElemToDisplayNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso TypeOf value Is Element Then
            Try
                Dim elem As Element = value
                Dim elemType As ElementType = TryCast(elem, ElementType)
                If elemType IsNot Nothing Then
                    Return elemType.FamilyName & ": " & elemType.Name
                End If
                ' This checks for an exact type match, so a subclass of NestedFamilyTypeReference
                ' falls through to the plain element name.
                If elem.GetType = GetType(NestedFamilyTypeReference) Then
                    Dim nestedElem As NestedFamilyTypeReference = elem
                    Return nestedElem.FamilyName & ": " & nestedElem.TypeName
                End If
                Return elem.Name
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
