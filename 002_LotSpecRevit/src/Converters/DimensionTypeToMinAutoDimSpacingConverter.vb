' Computes minimum lengths for automatic dimensions drawn with a given dimension type and returns
' them as display text. Text height comes from measuring a sample string inside a transaction that
' is rolled back. Gap and arrow sizes come from the type's parameters, and all of them are scaled
' to 48ths of an inch.
Imports LotSpec.Revit
Imports Autodesk.Revit.DB
Namespace Global.LotSpec.Revit.Converters

Public Class DimensionTypeToMinAutoDimSpacingConverter
    Implements System.Windows.Data.IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim dt As DimensionType = CType(value, DimensionType)
        If dt Is Nothing Then Return Nothing

        Dim mult As Integer = 48 '12 #/ft * 4 for 48ths
        Dim TextWidth As Double = 0
        Dim TextHeight As Double = 0
        ' The measurement runs in a transaction that is always rolled back, so anything
        ' GetTextWidthHeight creates or changes in the document is discarded.
        Using t As New Transaction(dt.Document, "Get Text Dimensions")
            t.Start()
            AutoDimTools.GetTextWidthHeight(dt.Document, dt.Document.ActiveView, dt, "1234567890", TextWidth, TextHeight)
            t.RollBack()
        End Using

        ' Revit stores these lengths in feet, and multiplying by 12 and then by 48 gives 48ths of
        ' an inch. For example, an arrowhead length of 0.0078125 ft (3/32 in) becomes 4.5.
        Dim GapLeft = dt.Parameter(BuiltInParameter.DIM_ARROWHEAD_GAP_PLUS_DIM_LINE_GAP_TO_TEXT).AsDouble * 12 * mult
        Dim ArrowLength = dt.Parameter(BuiltInParameter.DIM_ARROW_HEAD_LENGTH).AsDouble * 12 * mult
        Dim GapRight = dt.Parameter(BuiltInParameter.SPOTS_LINE_GAP).AsDouble * 12 * mult

        'The line gap is read from the dimension style, since reading it from the type throws an exception.
        Dim SuppExtGap = 0.0
        Try

            Dim ds As ElementType = CType(dt.Document.GetElement(dt.Parameter(BuiltInParameter.LINE_FORMAT_DRAWN_BY_STYLE).AsElementId), ElementType)
            SuppExtGap = ds.Parameter(BuiltInParameter.DIM_OVERRIDE_LINE_GAP_VALUE).AsDouble * 12 * mult
        Catch ex As Exception
            'ignore errors
        End Try

        ' A full run needs twice the text height plus both gaps and the arrow. A broken line needs
        ' twice the text height, the left gap and half the line gap. If the style lookup failed,
        ' SuppExtGap stays 0.
        Dim MinLengthFullRun = TextHeight * 2 + GapLeft + ArrowLength + GapRight
        Dim MinLengthBrokenLine = TextHeight * 2 + GapLeft + SuppExtGap / 2

        Return "Min FR = " & MinLengthFullRun.ToString & ", " & "Min BL = " & MinLengthBrokenLine.ToString

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Nothing

    End Function

End Class

End Namespace
