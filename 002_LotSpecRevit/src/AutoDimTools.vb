Option Explicit On

Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Revit.Extensions
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Tools
Imports LotSpec.Revit.VisibilityTools
Imports PRIDEREL.Tools.Extensions

Partial Public Module AutoDimTools

#Region "Text/Dimension Layout"

    ''' <summary>
    ''' Only Front and Back count as horizontal; every other orientation is treated as vertical.
    ''' </summary>
    Private Function IsHorizontal(ByVal ornt As Orientation) As Boolean
        If ornt = Orientation.Front OrElse ornt = Orientation.Back Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetTextExtents(ByVal doc As Document, ByVal v As ViewPlan, ByVal dt As DimensionType, ByVal txt As String,
            ByVal IsHorizontal As Boolean, ByVal tp As XYZ) As BoundingBoxXYZ
        ' If the measuring call fails these stay zero, giving a zero-size box at tp.
        Dim w As Double = 0.0
        Dim h As Double = 0.0
        AutoDimTools.GetTextWidthHeight(doc, v, dt, txt, w, h) ' get width and height - Notes:  accurate but slow...
        w /= 12 ' convert from inches to feet
        h /= 12 ' convert from inches to feet
        ' For example, 24 in by 6 in text at tp (10, 5) gives a horizontal box from (9, 5) to (11,
        ' 5.5), centred on tp in X and rising h above it.
        Dim BB As New BoundingBoxXYZ
        If IsHorizontal Then
            BB.Min = New XYZ(tp.X - (w / 2), tp.Y, tp.Z)
            BB.Max = New XYZ(tp.X + (w / 2), tp.Y + h, tp.Z)
        Else
            ' Vertical text is centred on tp in Y and extends h to the left of tp in X.
            BB.Min = New XYZ(tp.X - h, tp.Y - (w / 2), tp.Z)
            BB.Max = New XYZ(tp.X, tp.Y + (w / 2), tp.Z)
        End If
        Return BB
    End Function
    Public Sub GetTextWidthHeight(ByVal doc As Document, ByVal v As ViewPlan, ByVal dt As DimensionType, ByVal txt As String,
            ByRef w As Double, ByRef h As Double)
        Try
            ' The subtransaction is never committed, so disposing it rolls back the duplicated
            ' type and the sample note. Only the measured size is kept. It needs an open
            ' transaction on doc.
            Using sub1 As New SubTransaction(doc)
                sub1.Start()
                Dim tnt As TextNoteType = CType(doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)), TextNoteType) ' get default text note type
                ' A GUID name keeps the temporary type from clashing with existing type names.
                Dim tnt2 As TextNoteType = CType(tnt.Duplicate(Guid.NewGuid.ToString), TextNoteType)
                tnt2.Parameter(BuiltInParameter.TEXT_FONT).Set(dt.Parameter(BuiltInParameter.TEXT_FONT).AsString) ' set font to be same as dimension font type
                tnt2.Parameter(BuiltInParameter.TEXT_SIZE).Set(dt.Parameter(BuiltInParameter.TEXT_SIZE).AsDouble) ' set size to be same as dimension text size type
                tnt2.Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).Set(dt.Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).AsDouble) ' set width scale to be same as dimension width scale type
                tnt2.Parameter(BuiltInParameter.TEXT_BACKGROUND).Set(0) ' set background to be "Opaque"
                Dim tno As New TextNoteOptions
                tno.HorizontalAlignment = HorizontalTextAlignment.Center
                tno.VerticalAlignment = VerticalTextAlignment.Middle
                tno.TypeId = tnt2.Id
                Dim tn As TextNote = TextNote.Create(doc, v.Id, New XYZ(0, 0, 0), txt, tno)
                doc.Regenerate()
                ' For example, a width of 0.01 ft at scale 48 gives 0.01 * 48 * 12 = 5.76 in.
                w = tn.Width * v.Scale * 12.0 '  convert from feet to inches
                h = tn.Height * v.Scale * 12.0 '  convert from feet to inches
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' dm is ByRef so the caller receives the rebuilt model when the dimension is recreated.
    ''' </summary>
    Private Sub HideDimensionSegments(ByVal doc As Document, ByVal v As ViewPlan, ByRef dm As DimensionModel, ByVal HideValues() As String)
        Try
            If dm.DimensionSegments IsNot Nothing AndAlso dm.DimensionSegments.Count > 0 Then
                ' first hide the specific "zero" segments that should be hidden
                For Each dsm As DimensionSegmentModel In dm.DimensionSegments
                    HideDimensionSegment(dsm, HideValues)
                Next
                ' next handle the end segments specially if they are ones that are designated to be hidden - in that case, re-create the dimension with the references that aren't hidden
                Try
                    Dim dsmSeg As IEnumerable(Of DimensionSegmentModel) = dm.DimensionSegments.Where(Function(dsmTmp As DimensionSegmentModel) dsmTmp.IsHidden = False)
                    If dsmSeg.Count < 1 Then
                        ' In CDH overlap case, all dsmSeg entries may be hidden
                        ' In this case delete the dimension entirely
                        doc.Delete(dm.Dimension.Id)
                    Else
                        ' A dimension has one more reference than it has segments. The first
                        ' reference bounds the first segment and the last reference bounds the
                        ' last segment.
                        If dm.DimensionSegments(0).IsHidden OrElse dm.DimensionSegments(dm.DimensionSegments.Count - 1).IsHidden Then
                            Dim refs As New ReferenceArray   ' create a new reference array removing the end references that are meant to be hidden
                            Dim k As Integer = 0
                            For Each r As Object In dm.Dimension.References
                                If k = 0 Then
                                    If dm.DimensionSegments(0).IsHidden = False Then refs.Append(CType(r, Reference)) ' include the first reference only if the first segment is not hidden
                                ElseIf k = dm.Dimension.References.Size - 1 Then
                                    If dm.DimensionSegments(dm.DimensionSegments.Count - 1).IsHidden = False Then refs.Append(CType(r, Reference))
                                Else
                                    refs.Append(CType(r, Reference)) ' all references in between last and first should be included
                                End If
                                k += 1
                            Next
                            If refs.Size > 1 Then   ' need at least two reference in reference array to recreate the dimension
                                Dim dimTmp As Dimension = dm.Dimension   ' cache old dimension temporarily so we can create new dimension below with remaining references so that it has new references
                                ' The new dimension reuses the old line and type, so only the end
                                ' references change.
                                dm = New DimensionModel(doc, v, doc.Create.NewDimension(v, CType(dm.Dimension.Curve, Autodesk.Revit.DB.Line), refs, dm.Dimension.DimensionType), dm.IsHorizontal)
                                doc.Delete(dimTmp.Id) ' delete previous dimension that had "hidden" references
                                ' The new end segments may also match hide values, so check again.
                                ' Each pass drops at least one reference, and it stops below two.
                                HideDimensionSegments(doc, v, dm, HideValues)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub HideDimensionSegment(ByVal dsm As DimensionSegmentModel, ByVal HideValues() As String)
        Dim TOLERANCE As Double = 0.00001
        Dim eval As New Evaluator
        Dim ds As DimensionSegment = dsm.DimensionSegment
        For i As Integer = 0 To HideValues.Count - 1
            If String.IsNullOrEmpty(HideValues(i)) = False Then
                ' Splitting on "a" turns "<= 34 and >= 0" into "<= 34 " and "nd >= 0"; the "nd" is
                ' stripped below. Every part must hold for the segment to hide.
                Dim hideValueArray() As String = HideValues(i).ToLower.Split("a"c)
                If hideValueArray.Count > 1 OrElse hideValueArray(0).Contains("<") OrElse hideValueArray(0).Contains(">") OrElse hideValueArray(0).Contains("=") = True Then
                    ' do Evaluator here...
                    ' <= 34 AND >= 0 (example)
                    Dim Hide As Boolean = True
                    For j As Integer = 0 To hideValueArray.Count - 1
                        Dim hideText As String = hideValueArray(j).Trim.ToLower
                        If hideText.StartsWith("nd") Then hideText = hideText.Remove(0, 2).Trim
                        ' The segment value is tested in inches at half a tolerance either side,
                        ' so a value at the boundary passes if either side does.
                        If eval.Eval(((ds.Value * 12) - (TOLERANCE / 2)) & " " & hideText) = False AndAlso
                                eval.Eval(((ds.Value * 12) + (TOLERANCE / 2)) & " " & hideText) = False Then
                            Hide = False
                            Exit For
                        End If
                    Next
                    If Hide = True Then
                        ds.ValueOverride = Chr(31) ' enter an invisible character here by using a code...
                        dsm.IsHidden = True
                        ' The first matching hide value wins.
                        Exit For
                    End If
                Else
                    ' Plain hide values are in inches and are compared in feet.
                    Dim tmp As Double = ds.Value - (CType(HideValues(i), Double) / 12.0)
                    If Math.Abs(tmp) <= TOLERANCE Then
                        ds.ValueOverride = Chr(31) ' enter an invisible character here by using a code...
                        dsm.IsHidden = True
                        Exit For
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub CleanupIntAutoDims(ByVal doc As Document, ByVal vm As ViewModel, ByVal dm As DimensionModel, ByVal ornt As Orientation)
        Dim v As View = vm.View
        Try
            If dm IsNot Nothing Then
                Dim dimSegModels As List(Of DimensionSegmentModel) = Nothing
                ' Sorting by text position along the dimension makes neighbours in the list also
                ' neighbours on the sheet.
                If IsHorizontal(ornt) Then
                    dimSegModels = dm.DimensionSegments.OrderBy(Function(dsmTmp As DimensionSegmentModel) dsmTmp.DimensionSegment.TextPosition.X).ToList
                Else
                    dimSegModels = dm.DimensionSegments.OrderBy(Function(dsmTmp As DimensionSegmentModel) dsmTmp.DimensionSegment.TextPosition.Y).ToList
                End If
                Dim i As Integer = 0
                For Each dsm As DimensionSegmentModel In dimSegModels
                    If dsm.IsHidden Then
                        ' hidden segments are skipped
                        i += 1
                    Else
                        Dim dsmLeft As DimensionSegmentModel = Nothing
                        Dim dsmRight As DimensionSegmentModel = Nothing
                        ' The end segments get Nothing on their open side. A neighbour may itself
                        ' be hidden.
                        If i > 0 Then
                            dsmLeft = dimSegModels(i - 1)
                        End If
                        If i < dimSegModels.Count - 1 Then
                            dsmRight = dimSegModels(i + 1)
                        End If
                        ' relocate the visible segment relative to its neighbours
                        RelocateDimensionSegment(doc, vm, dm, dsm, dsmLeft, dsmRight, Nothing, Nothing, CType(vm.IntAutoDimRelocateWidthFactor, Double), 0.0, 0.0, Nothing, Nothing, ornt)
                        i += 1
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

End Module
