' Moves a dimension segment's text in a Revit view when the text is wider than the segment can
' hold. It reads arrow size, text gap and witness-line extension from the dimension types, scaled
' by the view scale. It then checks whether the neighbouring segment or the neighbouring dimension
' leaves room beside the segment's end. If one side has room, the text goes there along the
' dimension line. Otherwise it is pushed past an end and offset across the line, above or below
' depending on the room to the adjacent dimensions and the orientation. The segment model's stored
' text extents move by the same delta, and the segment is flagged as relocated.
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Enums
Imports LotSpec.Revit.Models
Partial Public Module AutoDimTools

#Region "Private Methods"


    ''' <summary>
    ''' dsmLeft/dsmRight and dmLeft/dmRight are the neighbouring segment and neighbouring dimension
    ''' on each side, and dmAbove/dmBelow are the dimensions stacked beside this one; any of them
    ''' may be Nothing. Nothing happens unless the text overflows the segment and its position is
    ''' adjustable.
    ''' </summary>
    Private Sub RelocateDimensionSegment(doc As Document, vm As ViewModel, dm As DimensionModel, dsm As DimensionSegmentModel, dsmLeft As DimensionSegmentModel, dsmRight As DimensionSegmentModel, dmLeft As DimensionModel, dmRight As DimensionModel, WidthFactor As Double, HeightFactor As Double, Spacing As Double, dmAbove As DimensionModel, dmBelow As DimensionModel, ornt As Orientation)


#Region "Variables"

        Dim ds As DimensionSegment = dsm.DimensionSegment


        '***Left and Right ext line
        Dim extLineLeftWidth As Double
        ' Text-to-line gap of this dimension's type × view scale, used as part of the
        ' perpendicular offsets.
        Dim extLineRightWidth As Double
        ' Text-to-line gap of dmBelow's type; stays 0 when there is no dimension below.
        Dim extLineAbove As Double
        ' Witness-line extension of this dimension's type × view scale.
        Dim extLineBelow As Double
        Dim extLineAboveHeight As Double
        Dim extLineBelowHeight As Double

        Dim bSmart As Boolean?

        Dim dsLeft As DimensionSegment
        Dim dsRight As DimensionSegment


        Dim bLeft As Boolean
        Dim bRight As Boolean


        Dim rA3 As Double, ptOneSideMaxX As Double, rTmp As Double?, sungExistingLength As Double, nsText As Double, ptY As Double

#End Region

#Region "Main Function"

        ' Overflow test: e.g. TextWidth 1.2, Value 1.0, WidthFactor 1 gives True.
        bSmart = dsm.TextWidth > ds.Value * WidthFactor

        ' Only a True overflow result passes. Segments whose text Revit will not let move are left
        ' untouched.
        If (bSmart = Nothing OrElse bSmart) AndAlso ds.IsTextPositionAdjustable() Then
            extLineLeftWidth = 0
            Try
                ' If the arrowhead lookup or its parameter read throws, extLineLeftWidth stays 0
                ' and the sizing continues without the arrow term.
                Dim dimTypeLeft As ElementType = doc.GetElement(dm.Dimension.DimensionType.Parameter(BuiltInParameter.DIM_LEADER_ARROWHEAD).AsElementId())

                extLineLeftWidth = dimTypeLeft.Parameter(BuiltInParameter.ARROW_SIZE).AsDouble * vm.View.Scale
            Catch ex As Exception
            End Try


            extLineRightWidth = dm.Dimension.DimensionType.Parameter(BuiltInParameter.TEXT_DIST_TO_LINE).AsDouble() * vm.View.Scale
            If dmBelow IsNot Nothing Then extLineAbove = dmBelow.Dimension.DimensionType.Parameter(BuiltInParameter.TEXT_DIST_TO_LINE).AsDouble() * vm.View.Scale
            extLineBelow = dm.Dimension.DimensionType.Parameter(BuiltInParameter.WITNS_LINE_EXTENSION).AsDouble() * vm.View.Scale

            dsLeft = Nothing
            If dsmLeft IsNot Nothing Then dsLeft = dsmLeft.DimensionSegment

            dsRight = Nothing
            If dsmRight IsNot Nothing Then dsRight = dsmRight.DimensionSegment

            bLeft = False
            bRight = False

            '***If text is left of leftmost horizontal dimension. Not Total Dimension. This checks all horizontal dimensions of same type. Will fail on Simplex/Duplex
            rA3 = dsm.TextWidth * 1.25 + extLineLeftWidth / 2
            ' rA3 is the room needed beside a neighbouring dimension: 1.25 text widths plus half
            ' an arrow. For example, TextWidth 1 and arrow 0.4 give 1.45. With no neighbouring
            ' segment and no neighbouring dimension, the left side counts as free.
            If dsLeft Is Nothing Then
                If dmLeft Is Nothing Then
                    bLeft = True
                Else

                    If dm.IsHorizontal Then

                        ' Takes dmLeft's segment with the largest text X, which is the one nearest
                        ' this dimension. The index assumes dmLeft has at least one segment.
                        ' Reassigning dsmLeft only changes this local copy.
                        dsmLeft = dmLeft.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.X).ToList()(dmLeft.DimensionSegments.Count - 1)

                        ' Free room = half that segment's length minus half its text width, plus
                        ' the gap between the two dimensions' bounding boxes in this view.
                        rTmp = dsmLeft.DimensionSegment.Value / 2
                        sungExistingLength = dsmLeft.TextWidth / 2

                        rTmp = rTmp - sungExistingLength

                        nsText = dm.Dimension.BoundingBox(vm.View).Min.X - dmLeft.Dimension.BoundingBox(vm.View).Max.X
                        rTmp = rTmp + nsText

                        ptOneSideMaxX = rTmp
                        '***If (text is left of left most dimension) OrElse (there is at least two dimension segment and distance between segments is greater than text given text in same text type)
                        If ptOneSideMaxX > rA3 Then
                            bLeft = True
                        End If
                    Else

                        ' Vertical case: same measure as above along Y, taking the neighbour
                        ' segment with the largest text Y.
                        dsmLeft = dmLeft.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.Y).ToList()(dmLeft.DimensionSegments.Count - 1)

                        rTmp = dsmLeft.DimensionSegment.Value / 2
                        sungExistingLength = dsmLeft.TextWidth / 2

                        rTmp = rTmp - sungExistingLength

                        nsText = dm.Dimension.BoundingBox(vm.View).Min.Y - dmLeft.Dimension.BoundingBox(vm.View).Max.Y
                        rTmp = rTmp + nsText

                        ptOneSideMaxX = rTmp
                        '***If (text is left of left most dimension) OrElse (there is at least two dimension segment and distance between segments is greater than text given text in same text type)
                        If ptOneSideMaxX > rA3 Then
                            bLeft = True
                        End If
                    End If
                End If
            Else
                ' An adjacent segment on the same dimension qualifies if its length exceeds arrow
                ' + 2.5 × this text width + its own text width. For example, 0.4 + 2.5 + 1 = 3.9,
                ' so a 5.0 segment qualifies.
                rTmp = dsLeft.Value
                nsText = extLineLeftWidth + dsm.TextWidth * 2.5 + dsmLeft.TextWidth
                If rTmp > nsText Then
                    bLeft = True
                End If
            End If

            '***If text is right of rightmost horizontal dimension. Not Total Dimension. This checks all horizontal dimensions of same type. Will fail on Simplex/Duplex
            If dsRight Is Nothing Then
                If dmRight Is Nothing Then
                    bRight = True
                Else

                    If dm.IsHorizontal Then
                        ' Mirror of the left check: takes dmRight's segment with the smallest X
                        ' (or Y), i.e. its nearest one. The gap is measured from this dimension's
                        ' max to dmRight's min.
                        dsmRight = dmRight.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.X).ToList()(0)

                        rTmp = dsmRight.DimensionSegment.Value / 2
                        sungExistingLength = dsmRight.TextWidth / 2

                        rTmp = rTmp - sungExistingLength

                        nsText = dmRight.Dimension.BoundingBox(vm.View).Min.X - dm.Dimension.BoundingBox(vm.View).Max.X
                        rTmp = rTmp + nsText

                        ptOneSideMaxX = rTmp
                        If ptOneSideMaxX > rA3 Then
                            bRight = True
                        End If
                    Else
                        dsmRight = dmRight.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.Y).ToList()(0)
                        rTmp = dsmRight.DimensionSegment.Value / 2
                        sungExistingLength = dsmRight.TextWidth / 2

                        rTmp = rTmp - sungExistingLength

                        nsText = dmRight.Dimension.BoundingBox(vm.View).Min.Y - dm.Dimension.BoundingBox(vm.View).Max.Y
                        rTmp = rTmp + nsText

                        ptOneSideMaxX = rTmp
                        If ptOneSideMaxX > rA3 Then
                            bRight = True
                        End If
                    End If
                End If
            Else
                ' Same threshold as the left side, using the arrow size and the right neighbour's
                ' text width.
                rTmp = dsRight.Value
                nsText = extLineLeftWidth + dsm.TextWidth * 2.5 + dsmRight.TextWidth
                If rTmp > nsText Then
                    bRight = True
                End If

            End If

            ' When both sides qualify, keep one. If only one adjacent segment exists, the text
            ' goes to the side without it. If both exist, it goes beside the longer one, and a tie
            ' goes right.
            If bLeft And bRight Then
                If dsLeft Is Nothing OrElse dsRight Is Nothing Then
                    If dsLeft Is Nothing Then
                        bRight = False
                    Else
                        bLeft = False
                    End If
                Else
                    If dsLeft.Value > dsRight.Value Then
                        bRight = False
                    Else
                        bLeft = False
                    End If
                End If
            End If


            ' fMaxX/fMaxY become the new text position. Every path that reaches the final
            ' assignment sets both.
            Dim fMaxX As Double = 0
            Dim fMaxY As Double = 0
            ' Z is kept unchanged for both the new position and the moved extents.
            Dim ptZ As Double = ds.TextPosition.Z

            If bLeft Or bRight Then

                ' Side placement along the line: the text centre moves past the segment end by
                ' half the segment, half an arrow and half the text width. For example, X 10,
                ' Value 2, arrow 0.4, TextWidth 1 gives 10 − 1 − 0.2 − 0.5 = 8.3 on the left.
                If dm.IsHorizontal Then
                    If bLeft Then
                        ptY = ds.TextPosition.X
                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY - sungExistingLength
                        '***To the left
                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp - sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp - rA3

                        fMaxX = rTmp

                        fMaxY = ds.TextPosition.Y

                    ElseIf bRight Then
                        ptY = ds.TextPosition.X

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY + sungExistingLength

                        '***To the right
                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp + sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp + rA3

                        fMaxX = rTmp

                        fMaxY = ds.TextPosition.Y
                    End If

                Else
                    If bLeft Then
                        ' Vertical dimension: X stays, and the same end offset is applied to Y.
                        fMaxX = ds.TextPosition.X

                        ptY = ds.TextPosition.Y

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY - sungExistingLength

                        '***To the left
                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp - sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp - rA3

                        fMaxY = rTmp

                    ElseIf bRight Then
                        fMaxX = ds.TextPosition.X

                        ptY = ds.TextPosition.Y

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY + sungExistingLength

                        '*** To the right
                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp + sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp + rA3

                        fMaxY = rTmp
                    End If
                End If
            Else
                ' Neither side has room, so the text is pushed past an end and also offset across
                ' the line. This measures the clearance needed toward dmAbove: text gap + 2 × text
                ' height, plus dmAbove's witness extension for Front/Right orientations, otherwise
                ' half its arrow size.
                If dmAbove IsNot Nothing Then
                    extLineAboveHeight = extLineRightWidth + dsm.TextHeight * 2 '(dimension width and spacing)
                    If ornt = Orientation.Front OrElse ornt = Orientation.Right Then
                        extLineAboveHeight = extLineAboveHeight + dmAbove.Dimension.DimensionType.Parameter(BuiltInParameter.WITNS_LINE_EXTENSION).AsDouble() * vm.View.Scale
                    Else
                        Try
                            Dim dimTypeAbove As ElementType = doc.GetElement(dmAbove.Dimension.DimensionType.Parameter(BuiltInParameter.DIM_LEADER_ARROWHEAD).AsElementId())

                            extLineAboveHeight = extLineAboveHeight + dimTypeAbove.Parameter(BuiltInParameter.ARROW_SIZE).AsDouble * vm.View.Scale / 2
                        Catch ex As Exception
                        End Try
                    End If

                End If

                If dmBelow IsNot Nothing Then
                    ' Clearance toward dmBelow uses dmBelow's text gap, 2 × text height, and this
                    ' dimension's witness extension (Front/Right) or half its arrow size.
                    extLineBelowHeight = extLineAbove + dsm.TextHeight * 2 '(dimension width and spacing)
                    If ornt = Orientation.Front OrElse ornt = Orientation.Right Then
                        extLineBelowHeight = extLineBelowHeight + dm.Dimension.DimensionType.Parameter(BuiltInParameter.WITNS_LINE_EXTENSION).AsDouble() * vm.View.Scale
                    Else
                        Try
                            Dim dimType As ElementType = doc.GetElement(dm.Dimension.DimensionType.Parameter(BuiltInParameter.DIM_LEADER_ARROWHEAD).AsElementId())

                            extLineBelowHeight = extLineBelowHeight + dimType.Parameter(BuiltInParameter.ARROW_SIZE).AsDouble * vm.View.Scale / 2
                        Catch ex As Exception
                        End Try
                    End If
                End If

                Dim moveUp As Boolean

                Dim distance As Double = 0
                moveUp = False

                ' Front/Right prefer below (negative offset), then above (+TextHeight), else
                ' −Spacing/12. Other orientations try above first, then below, else +Spacing/12.
                ' Available room is Spacing/12 × HeightFactor; a missing neighbour always counts
                ' as room.
                If ornt = Orientation.Front OrElse ornt = Orientation.Right Then
                    If dmBelow Is Nothing OrElse Spacing / 12 * HeightFactor >= extLineBelowHeight Then
                        distance = -(extLineRightWidth + dsm.TextHeight + extLineBelow)
                    ElseIf dmAbove Is Nothing OrElse Spacing / 12 * HeightFactor >= extLineAboveHeight Then
                        distance = dsm.TextHeight
                    Else
                        distance = -(Spacing / 12)
                    End If
                Else
                    If dmAbove Is Nothing OrElse Spacing / 12 * HeightFactor >= extLineAboveHeight Then
                        distance = dsm.TextHeight
                    ElseIf dmBelow Is Nothing OrElse Spacing / 12 * HeightFactor >= extLineBelowHeight Then
                        distance = -(extLineRightWidth + dsm.TextHeight + extLineLeftWidth / 2)
                    Else
                        distance = Spacing / 12
                    End If
                End If

                ' With no right-hand segment the text goes past the positive end; otherwise past
                ' the negative end, using the same end offset as the side placement.
                If dsRight Is Nothing Then
                    moveUp = True
                End If

                If dm.IsHorizontal Then
                    If moveUp Then
                        ptY = ds.TextPosition.X

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY + sungExistingLength

                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp + sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp + rA3

                        fMaxX = rTmp
                    Else
                        ptY = ds.TextPosition.X

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY - sungExistingLength

                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp - sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp - rA3

                        fMaxX = rTmp
                    End If


                    ' The perpendicular offset is added to Y for horizontal dimensions.
                    fMaxY = ds.TextPosition.Y + distance
                Else
                    ' For vertical dimensions the offset is subtracted from X, so a positive
                    ' distance moves the text toward smaller X.
                    fMaxX = ds.TextPosition.X - distance
                    If moveUp Then
                        ptY = ds.TextPosition.Y

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY + sungExistingLength

                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp + sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp + rA3

                        fMaxY = rTmp
                    Else
                        ptY = ds.TextPosition.Y

                        nsText = ds.Value
                        sungExistingLength = nsText / 2
                        rTmp = ptY - sungExistingLength

                        sungExistingLength = extLineLeftWidth / 2
                        rTmp = rTmp - sungExistingLength

                        rA3 = dsm.TextWidth / 2
                        rTmp = rTmp - rA3

                        fMaxY = rTmp
                    End If
                End If
            End If

            ' Deltas from the old text position are applied to the stored text extents so they
            ' stay in step with the moved text.
            Dim fDeltaX As Double = fMaxX - ds.TextPosition.X
            Dim fDeltaY As Double = fMaxY - ds.TextPosition.Y

            Dim bb As New BoundingBoxXYZ
            bb.Min = New XYZ(dsm.TextExtents.Min.X + fDeltaX, dsm.TextExtents.Min.Y + fDeltaY, ptZ)
            bb.Max = New XYZ(dsm.TextExtents.Max.X + fDeltaX, dsm.TextExtents.Max.Y + fDeltaY, ptZ)

            dsm.TextExtents = bb

            ' Writing TextPosition changes the Revit element, so this needs an open transaction on
            ' doc.
            ds.TextPosition = New XYZ(fMaxX, fMaxY, ptZ)

            ' Marks the segment model as moved once its text position and extents have been
            ' rewritten.
            dsm.IsRelocated = True

        End If

#End Region

    End Sub

#End Region

End Module
