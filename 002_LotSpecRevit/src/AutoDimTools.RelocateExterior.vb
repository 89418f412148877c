Option Explicit On
Option Strict On

Imports Autodesk.Revit
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Partial Public Module AutoDimTools

    ''' <summary>
    ''' Moves the text of each visible segment in the jog, interior wall and opening strings of
    ''' one side. Each segment is moved relative to its neighbouring segments, its neighbouring
    ''' strings of the same kind, and the strings laid out inside and outside it. Each pass runs
    ''' only when its own relocate option in vm is on.
    ''' </summary>
    Private Sub RelocateExtAutoDims(doc As Document, vm As ViewModel, dmOverall As DimensionModel, dmJogs As DimensionModel, dmOpgs As List(Of DimensionModel), dmIntWalls As List(Of DimensionModel), ornt As Orientation)
        ' Any exception ends all three passes and is recorded in the solve log, and segments
        ' already moved keep their new text positions.
        Try

            'get spacing
            Dim spacing As Double 'amount to offset first segment to from extension line. 
            ' If ornt matches none of the four sides, spacing stays 0.
            If ornt = Orientation.Front Then spacing = vm.AutoDimSpacing.FrontSpacing
            If ornt = Orientation.Back Then spacing = vm.AutoDimSpacing.BackSpacing
            If ornt = Orientation.Left Then spacing = vm.AutoDimSpacing.LeftSpacing
            If ornt = Orientation.Right Then spacing = vm.AutoDimSpacing.RightSpacing

            'relocate the dimension segment text
            '1. Setup Jog dimensions
            If dmJogs IsNot Nothing AndAlso vm.ExtWallAutoDimRelocateDims Then

                Dim dsmJogs As List(Of DimensionSegmentModel) = Nothing
                ' Sorting by current text position makes list neighbours spatial neighbours,
                ' which the previous/next lookups below rely on.
                If IsHorizontal(ornt) Then
                    'get list of string dimensions sorted from most left to right for better slection in UI.
                    dsmJogs = dmJogs.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.X).ToList
                Else
                    'get list of string dimensions sorted from bottom to top for better slection in UI.
                    dsmJogs = dmJogs.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.Y).ToList
                End If

                Dim index As Integer = 0
                For Each segment As DimensionSegmentModel In dsmJogs

                    ' Hidden segments are skipped but still advance the index, so the index
                    ' keeps matching the segment's position in dsmJogs. A visible segment's
                    ' previous or next neighbour may therefore be a hidden segment.
                    If segment.IsHidden = True Then
                        index += 1
                        Continue For
                    End If

                    'value of neighbouring previous segment
                    Dim dsmjogPrev As DimensionSegmentModel = Nothing
                    Dim dsmjogNext As DimensionSegmentModel = Nothing
                    If index > 0 Then dsmjogPrev = dsmJogs(index - 1)
                    ' With 4 segments, index 0 gets no previous and next = dsmJogs(1), and
                    ' index 3 gets previous = dsmJogs(2) and no next.
                    If index < dsmJogs.Count - 1 Then dsmjogNext = dsmJogs(index + 1)

                    Dim dmPrev As DimensionModel = Nothing
                    Dim dmNext As DimensionModel = Nothing

                    ' Front and Right stack the strings as openings, then interior walls, then
                    ' jogs, then overall, and Back and Left reverse that order. A missing
                    ' layer is skipped, so the next existing one is used. Only the first entry
                    ' of the unsorted list stands for a whole layer.
                    If ornt = Orientation.Front Or ornt = Orientation.Right Then
                        'set dmNext - quick cheat
                        dmNext = dmOverall

                        'set dmPrev
                        If dmIntWalls IsNot Nothing AndAlso dmIntWalls.Count > 0 Then
                            'use first element as reference. 
                            dmPrev = dmIntWalls(0)
                        ElseIf dmOpgs IsNot Nothing AndAlso dmOpgs.Count > 0 Then
                            'use first element as reference. 
                            dmPrev = dmOpgs(0)
                        End If
                    Else
                        'set dmPrev - quick cheat
                        dmPrev = dmOverall

                        'set dmNext
                        If dmIntWalls IsNot Nothing AndAlso dmIntWalls.Count > 0 Then
                            'use first element as reference. 
                            dmNext = dmIntWalls(0)
                        ElseIf dmOpgs IsNot Nothing AndAlso dmOpgs.Count > 0 Then
                            'use first element as reference. 
                            dmNext = dmOpgs(0)
                        End If
                    End If

                    ' Jogs form a single string, so there are no neighbouring jog strings to
                    ' pass.
                    RelocateDimensionSegment(doc, vm, dmJogs, segment, dsmjogPrev, dsmjogNext, Nothing, Nothing,
                                             CDbl(vm.ExtWallAutoDimRelocateWidthFactor),
                                             CDbl(vm.ExtWallAutoDimRelocateHeightFactor),
                                             spacing,
                                             dmPrev, dmNext, ornt)
                    index += 1
                Next

            End If

            '2. Setup Interior Walls dimensions
            If dmIntWalls IsNot Nothing AndAlso
                dmIntWalls.Count > 0 AndAlso
                vm.IntAutoDimRelocateDims Then

                Dim dmIntsSorted As List(Of DimensionModel) = Nothing
                If IsHorizontal(ornt) Then
                    'get list of string dimensions sorted from most left to right for better slection in UI.
                    dmIntsSorted = dmIntWalls.OrderBy(Function(dm) dm.OrigX).ToList
                Else
                    'get list of string dimensions sorted from bottom to top for better slection in UI.
                    dmIntsSorted = dmIntWalls.OrderBy(Function(dm) dm.OrigY).ToList
                End If
                Dim indexDmInts As Integer = 0
                For Each dmInt As DimensionModel In dmIntsSorted
                    Dim dsmIntWalls As List(Of DimensionSegmentModel) = Nothing
                    If IsHorizontal(ornt) Then
                        'get list of string dimensions sorted from most left to right for better slection in UI.
                        dsmIntWalls = dmInt.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.X).ToList
                    Else
                        'get list of string dimensions sorted from bottom to top for better slection in UI.
                        dsmIntWalls = dmInt.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.Y).ToList
                    End If

                    Dim indexDsms As Integer = 0
                    For Each segment As DimensionSegmentModel In dsmIntWalls

                        ' The index still has to advance so that dsmPrev and dsmNext point to
                        ' the true list neighbours.
                        If segment.IsHidden = True Then
                            indexDsms += 1
                            Continue For
                        End If

                        Dim dsmPrev As DimensionSegmentModel = Nothing
                        Dim dsmNext As DimensionSegmentModel = Nothing
                        If indexDsms > 0 Then dsmPrev = dsmIntWalls(indexDsms - 1)
                        If indexDsms < dsmIntWalls.Count - 1 Then dsmNext = dsmIntWalls(indexDsms + 1)

                        Dim dmPrev As DimensionModel = Nothing
                        Dim dmNext As DimensionModel = Nothing

                        If ornt = Orientation.Front Or ornt = Orientation.Right Then
                            'SET dmPrev
                            If dmOpgs IsNot Nothing AndAlso dmOpgs.Count > 0 Then
                                'use first element as reference. 
                                dmPrev = dmOpgs(0)
                            End If

                            'SET dmNext
                            If dmJogs IsNot Nothing Then
                                ' Without jogs, the overall string is the next outer string.
                                dmNext = dmJogs
                            Else
                                dmNext = dmOverall
                            End If
                        Else
                            'SET dmPrev
                            If dmJogs IsNot Nothing Then
                                dmPrev = dmJogs
                            Else
                                dmPrev = dmOverall
                            End If

                            'SET dmNext
                            If dmOpgs IsNot Nothing AndAlso dmOpgs.Count > 0 Then
                                'use first element as reference. 
                                dmNext = dmOpgs(0)
                            End If
                        End If

                        'setup previous and next interior wall dimensions
                        Dim dmIntPrev As DimensionModel = Nothing
                        Dim dmIntNext As DimensionModel = Nothing
                        ' Neighbouring strings come from the sorted list, not from dmIntWalls.
                        ' The first string gets no previous string and the last gets no next
                        ' one.
                        If indexDmInts > 0 Then dmIntPrev = dmIntsSorted(indexDmInts - 1)
                        If indexDmInts < dmIntsSorted.Count - 1 Then dmIntNext = dmIntsSorted(indexDmInts + 1)

                        RelocateDimensionSegment(doc, vm, dmInt, segment, dsmPrev, dsmNext, dmIntPrev, dmIntNext,
                                                 CDbl(vm.IntAutoDimRelocateWidthFactor),
                                                 CDbl(vm.ExtOpgAutoDimRelocateHeightFactor),
                                                 spacing, dmPrev, dmNext, ornt)
                        indexDsms += 1
                    Next
                    ' This is incremented only after all segments of this string are done, so
                    ' every segment of one interior string sees the same neighbouring strings.
                    indexDmInts += 1
                Next

            End If

            '3. Setup OPG dimensions
            If dmOpgs IsNot Nothing AndAlso
                    dmOpgs.Count > 0 AndAlso
                    vm.ExtOpgAutoDimRelocateDims Then
                Dim dmOpgsSorted As List(Of DimensionModel) = Nothing
                If IsHorizontal(ornt) Then
                    'get list of string dimensions sorted from most left to right for better slection in UI.
                    dmOpgsSorted = dmOpgs.OrderBy(Function(dm) dm.OrigX).ToList
                Else
                    'get list of string dimensions sorted from bottom to top for better slection in UI.
                    dmOpgsSorted = dmOpgs.OrderBy(Function(dm) dm.OrigY).ToList
                End If
                Dim indexDmOpgs As Integer = 0
                For Each dmOpg As DimensionModel In dmOpgsSorted
                    Dim dsmOpgs As List(Of DimensionSegmentModel) = Nothing
                    If IsHorizontal(ornt) Then
                        'get list of string dimensions sorted from most left to right for better slection in UI.
                        dsmOpgs = dmOpg.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.X).ToList
                    Else
                        'get list of string dimensions sorted from bottom to top for better slection in UI.
                        dsmOpgs = dmOpg.DimensionSegments.OrderBy(Function(dsmTmp) dsmTmp.DimensionSegment.TextPosition.Y).ToList
                    End If

                    Dim indexDsms As Integer = 0
                    For Each segment As DimensionSegmentModel In dsmOpgs

                        If segment.IsHidden = True Then
                            indexDsms += 1
                            Continue For
                        End If

                        Dim dsmPrev As DimensionSegmentModel = Nothing
                        Dim dsmNext As DimensionSegmentModel = Nothing
                        If indexDsms > 0 Then dsmPrev = dsmOpgs(indexDsms - 1)
                        If indexDsms < dsmOpgs.Count - 1 Then dsmNext = dsmOpgs(indexDsms + 1)

                        Dim dmPrev As DimensionModel = Nothing
                        Dim dmNext As DimensionModel = Nothing

                        ' Openings sit at one end of the stack, so only one side gets an outer
                        ' string. dmPrev stays Nothing on Front and Right, and dmNext stays
                        ' Nothing on Back and Left.
                        If ornt = Orientation.Front Or ornt = Orientation.Right Then
                            'SET dmNext
                            If dmIntWalls IsNot Nothing AndAlso dmIntWalls.Count > 0 Then
                                'use first element as reference. 
                                dmNext = dmIntWalls(0)
                            ElseIf dmJogs IsNot Nothing Then
                                dmNext = dmJogs
                            Else
                                dmNext = dmOverall
                            End If

                        Else
                            'SET dmPrev
                            If dmIntWalls IsNot Nothing AndAlso dmIntWalls.Count > 0 Then
                                'use first element as reference. 
                                dmPrev = dmIntWalls(0)
                            ElseIf dmJogs IsNot Nothing Then
                                dmPrev = dmJogs
                            Else
                                dmPrev = dmOverall
                            End If
                        End If

                        'setup previous and next opening dimensions
                        Dim dm_OpgPrev As DimensionModel = Nothing
                        Dim dm_OpgNext As DimensionModel = Nothing
                        If indexDmOpgs > 0 Then dm_OpgPrev = dmOpgsSorted(indexDmOpgs - 1)
                        ' The first and last opening strings get Nothing on their open side.
                        If indexDmOpgs < dmOpgsSorted.Count - 1 Then dm_OpgNext = dmOpgsSorted(indexDmOpgs + 1)

                        RelocateDimensionSegment(doc, vm, dmOpg, segment, dsmPrev, dsmNext, dm_OpgPrev, dm_OpgNext,
                                                 CDbl(vm.ExtOpgAutoDimRelocateWidthFactor),
                                                 CDbl(vm.ExtOpgAutoDimRelocateHeightFactor),
                                                 spacing, dmPrev, dmNext, ornt)
                        indexDsms += 1
                    Next
                    ' As with interior walls, this must stay outside the segment loop so the
                    ' string index counts strings, not segments.
                    indexDmOpgs += 1
                Next
            End If
        Catch ex As Exception
            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New Common.Models.FailureMessage(ex.StackTrace, "Error relocating auto dimensions : " & ex.Message))
        End Try

    End Sub

End Module
