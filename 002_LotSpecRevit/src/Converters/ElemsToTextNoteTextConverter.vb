' Summarises the text of a bound collection of text notes for a WPF binding. Null or empty input
' shows nothing. If every note has the same trimmed text, that text is shown; any difference shows
' a *VARIES* marker instead.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Converters
Public Class ElemsToTextNoteTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return ""
        Else
            Dim elems As List(Of Element) = TryCast(value, ObservableCollection(Of Element)).ToList
            If elems.Count = 0 Then Return ""
            Dim firstElem As TextNote = TryCast(elems(0), TextNote)
            ' If everything is empty and/or same we show the value else we conisder everything is different
            Dim firstElemText As String = firstElem.Text.Trim
            ' The comparison uses trimmed text, so notes that differ only in surrounding
            ' whitespace count as equal. For example, "A " and "A" give "A", while "A" and "B"
            ' give *VARIES*. The first note is compared with itself.
            For Each elem As TextNote In elems
                If elem.Text.Trim <> firstElemText Then
                    Return "*VARIES*"
                End If
            Next
            Return firstElemText
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
