' Creates the automatic exterior dimension strings for one side (front, back, left or right) of a
' plan view, plus interior wall dimensions that run along that side. Wall corner points from the
' auto-dim list become tiny detail-line ticks, and those ticks are the references for the wall
' string and the overall string. Opening points become ticks as well, which are grouped with the
' wall ticks around them into opening strings. Interior dims are taken to wall core faces where
' the temporary guide lines cross interior walls. All strings are stacked outward from the side's
' outermost point, one per row, at offsets derived from the view model's spacing settings.
Imports Autodesk.Revit.DB
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Partial Public Module AutoDimTools
#Region "Add Methods - Ext Side Dims"
    ''' <summary>
    ''' Results come back through the four ByRef parameters, and any that were not created stay
    ''' Nothing. dmOverall is the end-to-end string, dmJogs is the string through every wall tick,
    ''' dmOpgs holds one string per run of bays that contain openings, and dmIntWalls holds one
    ''' string per interior guide line that produced at least two core faces. Every guide line in
    ''' IntDimLines is deleted once it has been processed.
    ''' </summary>
    Public Sub AddExtSideDims(ByVal doc As Document, ByVal OptSels As List(Of OptSel), ByVal vm As ViewModel, ByVal ornt As Orientation, ByVal AutoDims As List(Of AutoDimModel), ByVal ExtOpgs As List(Of ExtOpeningAutoDimCond), ByVal IntWallModels As List(Of WallModel), ByVal IntDimLines As List(Of CurveElement), ByVal HideOverall As Boolean, ByVal HideOverallRule As String, ByRef dmOverall As DimensionModel, ByRef dmJogs As DimensionModel, ByRef dmOpgs As List(Of DimensionModel), ByRef dmIntWalls As List(Of DimensionModel))
        ' Reset the outputs first so that a side with fewer than two wall points returns all
        ' Nothing.
        dmOverall = Nothing
        dmJogs = Nothing
        dmIntWalls = Nothing
        dmOpgs = Nothing
        Dim crvTL As GraphicsStyle = Nothing
        ' The sub-transaction is never committed, so disposing it rolls back the temporary floor
        ' plan and detail curve. Only the line style found here is kept, and it existed before. A
        ' SubTransaction can only start inside a transaction that the caller already has open.
        Using stLnStyle As New SubTransaction(doc)
            stLnStyle.Start()
            ' Takes the first level the collector returns, which serves only as a host for the
            ' throwaway view that gives access to the available line styles.
            Dim lvl As Level = New FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Levels).WhereElementIsNotElementType()(0)
            Dim vpDayPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), lvl.Id)
            Dim tmpCurve = doc.Create.NewDetailCurve(vpDayPlan, Line.CreateBound(New XYZ(0, 0, 0), New XYZ(10, 0, 0)))
            For Each styId As ElementId In tmpCurve.GetLineStyleIds
                Dim ele As Element = doc.GetElement(styId)
                ' If no style has this name, crvTL stays Nothing and the ticks keep the default
                ' line style.
                If ele.Name = "<Thin Lines>" Then
                    crvTL = ele
                    Exit For
                End If
            Next
        End Using
        ' Comma-separated lists of segment rules from the view model, passed to
        ' HideDimensionSegments for the opening, wall and interior strings.
        Dim ExtOpgAutoDimHideDims As String() = vm.ExtOpgAutoDimHideDims.Split(",")
        Dim ExtWallAutoDimHideDims As String() = vm.ExtWallAutoDimHideDims.Split(",")
        Dim IntAutoDimHideDims As String() = vm.IntAutoDimHideDims.Split(",")
        ' OffsetFt and padding are tick lengths in feet. Each tick runs this far from its point,
        ' perpendicular to the side being dimensioned.
        Dim OffsetFt As Double = 0.02 '0.24 inches
        Dim padding As Double = 0.02 '0.24 inches
        Dim xLeft As Double
        Dim xRight As Double
        Dim yTop As Double
        Dim yBottom As Double
        Dim xyzBegin As XYZ = Nothing
        Dim xyzEnd As XYZ = Nothing
        Dim dimln As Line
        Dim lstAutoDimsSorted As List(Of AutoDimModel) = Nothing

        ' Wall points are sorted along the side's axis, rounded to 6 decimals so that points on
        ' the same line sort as ties. Ties are broken across the side: front by ascending Y, back
        ' by descending Y, left by ascending X, right by descending X. The tick skip test below
        ' keeps only the first of each tie group.
        If ornt = Orientation.Front Then
            lstAutoDimsSorted = AutoDims.Where(Function(adm) adm.IsWall And adm.IsFront).OrderBy(Function(adm) Math.Round(adm.xyz.X, 6)).ThenBy(Function(adm) adm.xyz.Y).ToList
        ElseIf ornt = Orientation.Back Then
            lstAutoDimsSorted = AutoDims.Where(Function(adm) adm.IsWall And adm.IsBack).OrderBy(Function(adm) Math.Round(adm.xyz.X, 6)).ThenBy(Function(adm) -adm.xyz.Y).ToList
        ElseIf ornt = Orientation.Left Then
            lstAutoDimsSorted = AutoDims.Where(Function(adm) adm.IsWall And adm.IsLeft).OrderBy(Function(adm) Math.Round(adm.xyz.Y, 6)).ThenBy(Function(adm) adm.xyz.X).ToList
        ElseIf ornt = Orientation.Right Then
            lstAutoDimsSorted = AutoDims.Where(Function(adm) adm.IsWall And adm.IsRight).OrderBy(Function(adm) Math.Round(adm.xyz.Y, 6)).ThenBy(Function(adm) -adm.xyz.X).ToList
        End If
        ' With fewer than two wall points there is nothing to dimension and all outputs stay
        ' Nothing. An orientation outside the four cases would leave the list Nothing here.
        If lstAutoDimsSorted.Count > 1 Then
            Dim lstOpgs As List(Of AutoDimModel) = Nothing
            If ornt = Orientation.Front Then
                ' Openings are sorted along the side's axis only, since they are used solely as
                ' ticks within bays.
                lstOpgs = AutoDims.Where(Function(adm) adm.IsOpening And adm.IsFront).OrderBy(Function(adm) adm.xyz.X).ToList
            ElseIf ornt = Orientation.Back Then
                lstOpgs = AutoDims.Where(Function(adm) adm.IsOpening And adm.IsBack).OrderBy(Function(adm) adm.xyz.X).ToList
            ElseIf ornt = Orientation.Left Then
                lstOpgs = AutoDims.Where(Function(adm) adm.IsOpening And adm.IsLeft).OrderBy(Function(adm) adm.xyz.Y).ToList
            ElseIf ornt = Orientation.Right Then
                lstOpgs = AutoDims.Where(Function(adm) adm.IsOpening And adm.IsRight).OrderBy(Function(adm) adm.xyz.Y).ToList
            End If
            Dim dimOff As Double
            If ornt = Orientation.Front Then
                dimOff = vm.AutoDimSpacing.FrontOffset
            ElseIf ornt = Orientation.Back Then
                dimOff = vm.AutoDimSpacing.BackOffset
            ElseIf ornt = Orientation.Left Then
                dimOff = vm.AutoDimSpacing.LeftOffset
            ElseIf ornt = Orientation.Right Then
                dimOff = vm.AutoDimSpacing.RightOffset
            End If
            ' Offsets and spacings are stored in inches and converted to feet here. For example,
            ' FrontOffset 24 gives 2 ft and FrontSpacing 12 gives 1 ft.
            dimOff = dimOff / 12
            Dim dimSpacing As Double
            If ornt = Orientation.Front Then
                dimSpacing = vm.AutoDimSpacing.FrontSpacing
            ElseIf ornt = Orientation.Back Then
                dimSpacing = vm.AutoDimSpacing.BackSpacing
            ElseIf ornt = Orientation.Left Then
                dimSpacing = vm.AutoDimSpacing.LeftSpacing
            ElseIf ornt = Orientation.Right Then
                dimSpacing = vm.AutoDimSpacing.RightSpacing
            End If
            dimSpacing = dimSpacing / 12
            ' Row offsets measured from the outermost point. jogOff is the opening row, ovlOff the
            ' interior row, opgOff the wall-tick row (dmJogs), and intOff the overall row. A value
            ' of 0 means that row was not needed and the next row takes the first slot.
            Dim jogOff As Double = 0
            Dim ovlOff As Double = 0
            Dim opgOff As Double = 0
            Dim intOff As Double = 0
            ' The opening row gets the first slot (dimOff) only when the side has openings of
            ' either kind.
            If lstOpgs.Count > 0 Or ExtOpgs.Count > 0 Then jogOff = dimOff
            ' The interior row goes one spacing beyond the opening row, or into the first slot
            ' when there are no openings. With offset 2 ft and spacing 1 ft it sits at 3 ft or at
            ' 2 ft. Without guide lines it collapses onto jogOff.
            If IntDimLines.Count > 0 Then
                If jogOff > 0 Then ovlOff = jogOff + dimSpacing Else ovlOff = dimOff
            Else
                ovlOff = jogOff
            End If
            ' Holds the references of the wall ticks in sorted order. The first and last entries
            ' also serve as the ends of the overall string.
            Dim refArr_Wall As New ReferenceArray
            For Each adm As AutoDimModel In lstAutoDimsSorted
                xyzBegin = adm.xyz
                If ornt = Orientation.Front Then
                    xyzEnd = New XYZ(xyzBegin.X, xyzBegin.Y + padding, xyzBegin.Z)
                ElseIf ornt = Orientation.Back Then
                    xyzEnd = New XYZ(xyzBegin.X, xyzBegin.Y - padding, xyzBegin.Z)
                ElseIf ornt = Orientation.Left Then
                    xyzEnd = New XYZ(xyzBegin.X + padding, xyzBegin.Y, xyzBegin.Z)
                ElseIf ornt = Orientation.Right Then
                    xyzEnd = New XYZ(xyzBegin.X - padding, xyzBegin.Y, xyzBegin.Z)
                End If
                ' Compares this point with the most recent tick along the side's axis only,
                ' ignoring the cross-axis coordinate. A point level with the previous tick is
                ' skipped, so no zero-length segment is created; for example, front points at
                ' X=10,Y=0 and X=10,Y=3 yield one tick.
                If refArr_Wall.Size > 0 Then
                    Dim crv1 As DetailCurve = doc.GetElement(refArr_Wall(refArr_Wall.Size - 1))
                    Dim ptStart As XYZ = Nothing
                    Dim ptEnd As XYZ = Nothing
                    If ornt = Orientation.Front Or ornt = Orientation.Back Then
                        ptStart = New XYZ(crv1.GeometryCurve.GetEndPoint(0).X, 0, 0)
                        ptEnd = New XYZ(xyzBegin.X, 0, 0)
                    Else
                        ptStart = New XYZ(0, crv1.GeometryCurve.GetEndPoint(0).Y, 0)
                        ptEnd = New XYZ(0, xyzBegin.Y, 0)
                    End If
                    ' IsAlmostEqualTo uses Revit's tolerance, so points that differ by less than
                    ' that are treated as the same position.
                    If ptStart.IsAlmostEqualTo(ptEnd) Then
                        GoTo SkipDetailLine
                    End If
                End If
                ' The tick is drawn in the target view, and its geometry reference, not the wall
                ' itself, becomes the dimension reference.
                dimln = Line.CreateBound(xyzBegin, xyzEnd)
                Dim crvLn1 As DetailCurve = doc.Create.NewDetailCurve(vm.View, dimln)
                If Not crvTL Is Nothing Then crvLn1.LineStyle = crvTL
                refArr_Wall.Append(crvLn1.GeometryCurve.Reference)
SkipDetailLine:
            Next
            '' WALLS
            '-------------------------------------------------------------------------------------------------------------
            If ornt = Orientation.Front Or ornt = Orientation.Back Then
                ' The span along the side comes from the first and last sorted wall points. For
                ' left and right, yTop holds the smaller Y and yBottom the larger, and all later
                ' extent tests rely on that order.
                xLeft = lstAutoDimsSorted(0).xyz.X
                xRight = lstAutoDimsSorted(lstAutoDimsSorted.Count - 1).xyz.X
            Else
                yTop = lstAutoDimsSorted(0).xyz.Y
                yBottom = lstAutoDimsSorted(lstAutoDimsSorted.Count - 1).xyz.Y
            End If
            ' Along with the span, only the outermost coordinate on the dimensioned side is
            ' needed: the minimum Y for front, maximum Y for back, minimum X for left and maximum
            ' X for right. Every row is offset from it.
            If ornt = Orientation.Front Then
                yTop = lstAutoDimsSorted.OrderBy(Function(adm) adm.xyz.Y).ToList(0).xyz.Y
            ElseIf ornt = Orientation.Back Then
                yBottom = lstAutoDimsSorted.OrderByDescending(Function(adm) adm.xyz.Y).ToList(0).xyz.Y
            ElseIf ornt = Orientation.Left Then
                xLeft = lstAutoDimsSorted.OrderBy(Function(adm) adm.xyz.X).ToList(0).xyz.X
            ElseIf ornt = Orientation.Right Then
                xRight = lstAutoDimsSorted.OrderByDescending(Function(adm) adm.xyz.X).ToList(0).xyz.X
            End If
            '' OPGS
            '-------------------------------------------------------------------------------------------------------------
            If lstOpgs.Count > 0 Then
                Dim opg As AutoDimModel
                If ornt = Orientation.Front Then
                    opg = lstOpgs.OrderBy(Function(adm) adm.xyz.Y)(0)
                    If opg.xyz.Y < yTop Then
                        yTop = opg.xyz.Y
                    End If
                ElseIf ornt = Orientation.Back Then
                    opg = lstOpgs.OrderByDescending(Function(adm) adm.xyz.Y)(0)
                    If opg.xyz.Y > yBottom Then
                        yBottom = opg.xyz.Y
                    End If
                ElseIf ornt = Orientation.Left Then
                    opg = lstOpgs.OrderBy(Function(adm) adm.xyz.X)(0)
                    If opg.xyz.X < xLeft Then
                        xLeft = opg.xyz.X
                    End If
                ElseIf ornt = Orientation.Right Then
                    opg = lstOpgs.OrderByDescending(Function(adm) adm.xyz.X)(0)
                    If opg.xyz.X > xRight Then
                        xRight = opg.xyz.X
                    End If
                End If
            End If
            '' EXTOPGS
            '-------------------------------------------------------------------------------------------------------------
            If ExtOpgs.Count > 0 Then
                For Each extOpg As ExtOpeningAutoDimCond In ExtOpgs
                    Dim extLP As LocationPoint = extOpg.ExtOpeningAutoDim.Elem.Location
                    If ornt = Orientation.Front Then
                        If extLP.Point.Y < yTop Then
                            yTop = extLP.Point.Y
                        End If
                    ElseIf ornt = Orientation.Back Then
                        If extLP.Point.Y > yBottom Then
                            yBottom = extLP.Point.Y
                        End If
                    ElseIf ornt = Orientation.Left Then
                        If extLP.Point.X < xLeft Then
                            xLeft = extLP.Point.X
                        End If
                    ElseIf ornt = Orientation.Right Then
                        If extLP.Point.X > xRight Then
                            xRight = extLP.Point.X
                        End If
                    End If
                Next
            End If
            '' INTWALLS
            '-------------------------------------------------------------------------------------------------------------
            If IntDimLines.Count > 0 Then
                If IntWallModels.Count > 0 Then
                    Dim wtm As List(Of WallTypeModel) = SettingTools.GetWallTypes(doc)
                    dmIntWalls = New List(Of DimensionModel)
                    For Each curveElem1 As DetailCurve In IntDimLines
                        Try
                            Dim lstIntWallsHV As New List(Of WallModel)
                            ' Only walls running across the dimension direction are tested:
                            ' vertical walls when IsHorizontal(ornt) is true, horizontal walls
                            ' otherwise.
                            If IsHorizontal(ornt) Then
                                lstIntWallsHV = IntWallModels.Where(Function(wm) wm.IsVert).ToList
                            Else
                                lstIntWallsHV = IntWallModels.Where(Function(wm) wm.IsHorz).ToList
                            End If
                            Dim lstWallFaces As New List(Of WallFaceModel)
                            For Each intWallModel As WallModel In lstIntWallsHV
                                Try
                                    ' Starts from the view model's mode; the three checks below
                                    ' can each replace it, and the later ones win: project wall
                                    ' type, then view-level wall type list, then the per-wall
                                    ' override for this view.
                                    Dim mode As IntAutoDimWallMode = vm.IntAutoDimWallMode.Value
                                    Dim curve1 = intWallModel.curve

                                    Dim curveStart1 As XYZ = curve1.GetEndPoint(0)
                                    Dim curveEnd1 As XYZ = curve1.GetEndPoint(1)
                                    ' The wall location line is moved to the guide line's
                                    ' elevation so the two can be intersected in the plan.
                                    Dim zVal As Double = curveElem1.GeometryCurve.GetEndPoint(0).Z
                                    Dim coreStart As XYZ = New XYZ(curveStart1.X, curveStart1.Y, zVal)
                                    Dim coreEnd As XYZ = New XYZ(curveEnd1.X, curveEnd1.Y, zVal)
                                    Dim dimLocationLine As Line = Line.CreateBound(coreStart, coreEnd)
                                    Dim results As New IntersectionResultArray
                                    Dim result = curveElem1.GeometryCurve.Intersect(dimLocationLine, results)
                                    ' Overlap from Curve.Intersect means the guide line actually
                                    ' crosses this wall; walls it misses add no faces.
                                    If result = SetComparisonResult.Overlap Then
                                        ' A project wall type setting applies only when its mode
                                        ' is 0 or higher and the view model does not ignore
                                        ' project wall types.
                                        For Each wtModel As WallTypeModel In wtm
                                            If wtModel.WallType.Id.IntegerValue = intWallModel.wall.WallType.Id.IntegerValue Then
                                                If wtModel.IntAutoDimWallMode.Value >= 0 Then
                                                    If Not vm.IgnoreProjIntAutoDimWallTypes Then
                                                        mode = wtModel.IntAutoDimWallMode.Value
                                                    End If
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        ' A wall type entry in the view model's list overrides
                                        ' only when it is checked for this view level. The first
                                        ' entry with a matching type id ends the search in both
                                        ' loops.
                                        For Each wtModel As WallTypeModel In vm.IntAutoDimWallTypes
                                            If wtModel.WallType.Id.IntegerValue = intWallModel.wall.WallType.Id.IntegerValue Then
                                                If wtModel.IsCheckedViewLevel Then
                                                    mode = wtModel.IntAutoDimWallMode.Value
                                                End If
                                                Exit For
                                            End If
                                        Next

                                        Dim wallOverride As IntAutoDimWallOverride = GetIntAutoDimWallOverride(intWallModel.wall)
                                        For Each viewOverride As ViewModel In wallOverride.Views
                                            ' The combined tests mean that only an override with
                                            ' IsChecked True for exactly this view sets the mode;
                                            ' unchecked or undecided entries are passed over.
                                            If viewOverride.IsChecked = True OrElse Not viewOverride.IsChecked.HasValue Then
                                                If viewOverride.View.Id.IntegerValue = vm.View.Id.IntegerValue AndAlso viewOverride.IsChecked.HasValue Then
                                                    mode = viewOverride.IntAutoDimWallMode.Value
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        ' BothCores adds two faces for the wall and each
                                        ' single-core mode adds one. Any other mode adds none, so
                                        ' that wall is not dimensioned.
                                        If mode = IntAutoDimWallMode.BothCores OrElse
                                                mode = IntAutoDimWallMode.InteriorCoreOnly Then
                                            'Calc Offset by Core - InteriorCore
                                            Dim refWallFacesSide1 = HostObjectUtils.GetSideFaces(intWallModel.wall, ShellLayerType.Interior)
                                            ' The face from GetSideFaces is used for sorting,
                                            ' while the core reference is parsed from the wall's
                                            ' unique id plus a fixed suffix; the exterior side
                                            ' below uses a different suffix.
                                            lstWallFaces.Add(New WallFaceModel(doc, refWallFacesSide1(0), Reference.ParseFromStableRepresentation(doc, intWallModel.wall.UniqueId + ":-9999:3")))

                                        End If
                                        If mode = IntAutoDimWallMode.BothCores OrElse
                                                mode = IntAutoDimWallMode.ExteriorCoreOnly Then
                                            Dim refWallFacesSide1 = HostObjectUtils.GetSideFaces(intWallModel.wall, ShellLayerType.Exterior)
                                            lstWallFaces.Add(New WallFaceModel(doc, refWallFacesSide1(0), Reference.ParseFromStableRepresentation(doc, intWallModel.wall.UniqueId + ":-9999:2")))
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                            Next
                            ' A dimension needs at least two references, so a guide line crossing
                            ' fewer than two core faces gives no string and only has its line
                            ' deleted.
                            If lstWallFaces.Count >= 2 Then
                                Dim lstDimWallModels As New List(Of WallFaceModel)
                                If IsHorizontal(ornt) Then
                                    ' Faces are ordered by the start point of the first edge of
                                    ' their first loop, along the dimension direction, so the
                                    ' references go in order along the line.
                                    lstDimWallModels = lstWallFaces.OrderBy(Function(wfm) wfm.face.EdgeLoops(0)(0).AsCurve.GetEndPoint(0).X).ToList
                                Else
                                    lstDimWallModels = lstWallFaces.OrderBy(Function(wfm) wfm.face.EdgeLoops(0)(0).AsCurve.GetEndPoint(0).Y).ToList
                                End If
                                Dim refWallFacesCores As New ReferenceArray
                                For Each wfm As WallFaceModel In lstDimWallModels
                                    refWallFacesCores.Append(wfm.refCore)
                                Next
                                ' The interior string is drawn parallel to the side at the
                                ' interior row offset, spanning the full outer extent.
                                If ornt = Orientation.Front Then
                                    xyzBegin = New XYZ(xLeft, yTop - (ovlOff), 0)
                                    xyzEnd = New XYZ(xRight, yTop - (ovlOff), 0)
                                ElseIf ornt = Orientation.Back Then
                                    xyzBegin = New XYZ(xLeft, yBottom + (ovlOff), 0)
                                    xyzEnd = New XYZ(xRight, yBottom + (ovlOff), 0)
                                ElseIf ornt = Orientation.Left Then
                                    xyzBegin = New XYZ(xLeft - (ovlOff), yTop, 0)
                                    xyzEnd = New XYZ(xLeft - (ovlOff), yBottom, 0)
                                ElseIf ornt = Orientation.Right Then
                                    xyzBegin = New XYZ(xRight + (ovlOff), yTop, 0)
                                    xyzEnd = New XYZ(xRight + (ovlOff), yBottom, 0)
                                End If
                                dimln = Line.CreateBound(xyzBegin, xyzEnd)
                                Dim dim1 As DimensionModel = New DimensionModel(doc, vm.View,
                                                                                doc.Create.NewDimension(vm.View, dimln, refWallFacesCores, vm.AutoDimInteriorType),
                                                                                                           IsHorizontal(ornt))
                                HideDimensionSegments(doc, vm.View, dim1, IntAutoDimHideDims)
                                dmIntWalls.Add(dim1)
                            End If

                            ' The guide line is removed whether or not a dimension was made, and a
                            ' failed delete is ignored.
                            Try
                                doc.Delete(curveElem1.Id)
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception
                            ' If anything fails for this guide line, the line is still deleted and
                            ' the error is added to the app's failure messages. The loop then
                            ' continues with the next guide line.
                            Try
                                doc.Delete(curveElem1.Id)
                            Catch
                            End Try
                            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New Common.Models.FailureMessage(ex.StackTrace, "Error adding interior auto dimension : " & ex.Message))
                        End Try

                    Next
                End If
            End If
            ' If no interior string was actually made, the interior row is released, so the rows
            ' after it move one slot inward.
            If dmIntWalls Is Nothing Then
                ovlOff = jogOff
            ElseIf dmIntWalls.Count < 1 Then
                ovlOff = jogOff
            End If
            ' The wall-tick row is only used with more than two wall points; otherwise opgOff
            ' equals ovlOff and takes no row of its own. Continuing the example, with 2 ft offset,
            ' 1 ft spacing, openings and one interior string, the rows are 2, 3, 4 and the overall
            ' at 5 ft.
            If lstAutoDimsSorted.Count > 2 Then
                If ovlOff > 0 Then opgOff = ovlOff + dimSpacing Else opgOff = dimOff
            Else
                opgOff = ovlOff
            End If
            ' The overall row always goes one spacing beyond the previous row, or into the first
            ' slot when no other row was used.
            If opgOff > 0 Then
                intOff = opgOff + dimSpacing
            Else
                intOff = dimOff
            End If
            ' dmJogs is skipped for exactly two wall points, because it would repeat the overall,
            ' and for spans shorter than Revit's short-curve tolerance, which cannot carry a
            ' dimension line.
            If (ornt = Orientation.Front OrElse ornt = Orientation.Back) AndAlso
                lstAutoDimsSorted.Count <> 2 AndAlso xRight - xLeft > doc.Application.ShortCurveTolerance OrElse
                (ornt = Orientation.Left OrElse ornt = Orientation.Right) AndAlso
                lstAutoDimsSorted.Count <> 2 AndAlso yBottom - yTop > doc.Application.ShortCurveTolerance Then
                If ornt = Orientation.Front Then
                    xyzBegin = New XYZ(xLeft, yTop - (opgOff), 0)
                    xyzEnd = New XYZ(xRight, yTop - (opgOff), 0)
                ElseIf ornt = Orientation.Back Then
                    xyzBegin = New XYZ(xLeft, yBottom + (opgOff), 0)
                    xyzEnd = New XYZ(xRight, yBottom + (opgOff), 0)
                ElseIf ornt = Orientation.Left Then
                    xyzBegin = New XYZ(xLeft - (opgOff), yTop, 0)
                    xyzEnd = New XYZ(xLeft - (opgOff), yBottom, 0)
                ElseIf ornt = Orientation.Right Then
                    xyzBegin = New XYZ(xRight + (opgOff), yTop, 0)
                    xyzEnd = New XYZ(xRight + (opgOff), yBottom, 0)
                End If
                dimln = Line.CreateBound(xyzBegin, xyzEnd)
                ' References all wall ticks in sorted order, so each segment spans from one wall
                ' point to the next.
                dmJogs = New DimensionModel(doc, vm.View, doc.Create.NewDimension(vm.View, dimln, refArr_Wall, vm.AutoDimWallType), IsHorizontal(ornt))
                HideDimensionSegments(doc, vm.View, dmJogs, ExtWallAutoDimHideDims)
            End If

            ' The overall string needs the same minimum span; its placement is computed before the
            ' hide rule is checked.
            If (ornt = Orientation.Front OrElse ornt = Orientation.Back) AndAlso xRight - xLeft > doc.Application.ShortCurveTolerance OrElse
                (ornt = Orientation.Left OrElse ornt = Orientation.Right) AndAlso yBottom - yTop > doc.Application.ShortCurveTolerance Then
                If ornt = Orientation.Front Then
                    xyzBegin = New XYZ(xLeft, yTop - (intOff), 0)
                    xyzEnd = New XYZ(xRight, yTop - (intOff), 0)
                ElseIf ornt = Orientation.Back Then
                    xyzBegin = New XYZ(xLeft, yBottom + (intOff), 0)
                    xyzEnd = New XYZ(xRight, yBottom + (intOff), 0)
                ElseIf ornt = Orientation.Left Then
                    xyzBegin = New XYZ(xLeft - (intOff), yTop, 0)
                    xyzEnd = New XYZ(xLeft - (intOff), yBottom, 0)
                ElseIf ornt = Orientation.Right Then
                    xyzBegin = New XYZ(xRight + (intOff), yTop, 0)
                    xyzEnd = New XYZ(xRight + (intOff), yBottom, 0)
                End If
                ' The overall is made when HideOverall is False, or when it is True with a
                ' non-empty rule that OptionRule.SolveRule evaluates as False for the current
                ' option selections. HideOverall True with an empty rule always hides it.
                If _
                HideOverall = False OrElse (
                    HideOverall = True AndAlso
                Not String.IsNullOrEmpty(HideOverallRule) AndAlso
                Not OptionRule.SolveRule(OptSels, HideOverallRule)) Then
                    Dim refArr_Overall As New ReferenceArray
                    ' Only the first and last wall ticks are referenced, giving a single segment
                    ' across the full span.
                    refArr_Overall.Append(refArr_Wall(0))
                    refArr_Overall.Append(refArr_Wall(refArr_Wall.Size - 1))
                    dimln = Line.CreateBound(xyzBegin, xyzEnd)
                    dmOverall = New DimensionModel(doc, vm.View,
                                                                       doc.Create.NewDimension(vm.View, dimln, refArr_Overall, vm.AutoDimWallType),
                                                                       IsHorizontal(ornt))
                End If
            End If

            ' Opening strings are built by splitting the wall ticks into bays and dimensioning the
            ' bays that contain openings.
            If lstOpgs.Count > 0 Or ExtOpgs.Count > 0 Then
                Dim wallTicks As New List(Of DetailCurve)
                ' Each reference in refArr_Wall belongs to a tick detail curve, so GetElement
                ' recovers the tick and its position.
                For Each ref1 As Reference In refArr_Wall
                    Dim detailCrv As DetailCurve = doc.GetElement(ref1)
                    wallTicks.Add(detailCrv)
                Next
                Dim sortedWallTicks As List(Of DetailCurve) = Nothing
                ' Ticks are reordered by their start point along the side's axis, which the bay
                ' loop needs so that each bay's start lies below its end.
                If ornt = Orientation.Front Or ornt = Orientation.Back Then
                    sortedWallTicks = wallTicks.OrderBy(Function(crv) crv.GeometryCurve.GetEndPoint(0).X).ToList
                ElseIf ornt = Orientation.Left Or ornt = Orientation.Right Then
                    sortedWallTicks = wallTicks.OrderBy(Function(crv) crv.GeometryCurve.GetEndPoint(0).Y).ToList
                End If
                Dim openingTicks As New List(Of DetailCurve)
                ' Openings from AutoDims become ticks like the wall ticks, but no coincidence skip
                ' is applied here.
                For Each adm As AutoDimModel In lstOpgs
                    xyzBegin = adm.xyz
                    If ornt = Orientation.Front Then
                        xyzEnd = New XYZ(xyzBegin.X, xyzBegin.Y + OffsetFt, xyzBegin.Z)
                    ElseIf ornt = Orientation.Back Then
                        xyzEnd = New XYZ(xyzBegin.X, xyzBegin.Y - OffsetFt, xyzBegin.Z)
                    ElseIf ornt = Orientation.Left Then
                        xyzEnd = New XYZ(xyzBegin.X + OffsetFt, xyzBegin.Y, xyzBegin.Z)
                    ElseIf ornt = Orientation.Right Then
                        xyzEnd = New XYZ(xyzBegin.X - OffsetFt, xyzBegin.Y, xyzBegin.Z)
                    End If
                    Dim ldr As Line = Line.CreateBound(xyzBegin, xyzEnd)
                    Dim crvLn2 As DetailCurve = doc.Create.NewDetailCurve(vm.View, ldr)
                    If Not crvTL Is Nothing Then crvLn2.LineStyle = crvTL
                    openingTicks.Add(crvLn2)
                Next

                '' CREATE DIM REFS FOR WALLS / JOGS
                '' --------------------------------------------------------------------------------------------
                Dim refArr_WallJogs1 As New List(Of ReferenceArray)

                ' ij is the index of the current bay's start tick, and the last bay starts at
                ' Count - 2. The outer loop makes one reference array per run of bays, and the
                ' inner loop extends that run while consecutive bays contain openings.
                Dim ij As Int32 = 0
                While True
                    ' With ticks A, B, C, D and openings in AB and BC only, the run gets A, AB's
                    ' openings, B, BC's openings and C. The empty bay CD then ends the run, giving
                    ' one string from A to C.
                    Dim refArr_JogsCalcd As New ReferenceArray 'This refArr groups coincident (bounded) wall dims  
                    While True
                        Dim bay As New WallBay 'the bay between this wall tick and the next
                        bay.StartTick = sortedWallTicks(ij)
                        bay.EndTick = sortedWallTicks(ij + 1)
                        ' Bay tests are strict, so an opening tick lying exactly on a wall tick
                        ' belongs to neither bay.
                        Dim openingTicksInBay As List(Of DetailCurve) = Nothing
                        If ornt = Orientation.Front Or ornt = Orientation.Back Then
                            openingTicksInBay = openingTicks.Where(AddressOf bay.ContainsAlongX).ToList
                        ElseIf ornt = Orientation.Left Or ornt = Orientation.Right Then
                            openingTicksInBay = openingTicks.Where(AddressOf bay.ContainsAlongY).ToList
                        End If
                        ' Exterior openings are assigned to a bay by their location point, which
                        ' must also lie strictly between the two ticks.
                        Dim lstOpgs2 As New List(Of ExtOpeningAutoDimCond)
                        For Each eOpgs As ExtOpeningAutoDimCond In ExtOpgs
                            Dim eoLP As LocationPoint = eOpgs.ExtOpeningAutoDim.Elem.Location
                            If ornt = Orientation.Front Or ornt = Orientation.Back Then
                                If eoLP.Point.X > bay.StartTick.GeometryCurve.GetEndPoint(0).X _
                                    And eoLP.Point.X < bay.EndTick.GeometryCurve.GetEndPoint(0).X Then
                                    lstOpgs2.Add(eOpgs)
                                End If
                            ElseIf ornt = Orientation.Left Or ornt = Orientation.Right Then
                                If eoLP.Point.Y > bay.StartTick.GeometryCurve.GetEndPoint(0).Y _
                                    And eoLP.Point.Y < bay.EndTick.GeometryCurve.GetEndPoint(0).Y Then
                                    lstOpgs2.Add(eOpgs)
                                End If
                            End If
                        Next
                        ' A bay with no openings of either kind ends the current run without
                        ' adding references.
                        If (openingTicksInBay.Count > 0 Or lstOpgs2.Count > 0) Then
                            ' The start tick is added only for the first bay of a run; every later
                            ' bay's start is the previous bay's end tick, which is already in the
                            ' array.
                            If refArr_JogsCalcd.Size < 1 Then
                                refArr_JogsCalcd.Append(bay.StartTick.GeometryCurve.Reference)
                            End If
                            For Each dc As DetailCurve In openingTicksInBay
                                refArr_JogsCalcd.Append(dc.GeometryCurve.Reference)
                            Next

                            ' ComputeReferences is needed so the opening's instance geometry
                            ' carries references. IncludeNonVisibleObjects also brings in lines
                            ' that are not shown in this view.
                            Dim geoOptions As New Autodesk.Revit.DB.Options
                            With geoOptions
                                .IncludeNonVisibleObjects = True
                                .ComputeReferences = True
                                .View = vm.View
                            End With

                            For Each lstOpgs2item As ExtOpeningAutoDimCond In lstOpgs2
                                Dim eOpgElem As Element = lstOpgs2item.ExtOpeningAutoDim.Elem
                                Dim strGeoRefInstId As String = ""


                                'UniqueId:0:INSTANCE:229256:1:SURFACE
                                For Each obj As GeometryObject In eOpgElem.get_Geometry(geoOptions)
                                    ' Scans the instance geometry for the first Line with a
                                    ' reference, then takes the text before its first colon. That
                                    ' text fills the slot between INSTANCE and the index in the
                                    ' references built below, following the format shown in the
                                    ' comment above.
                                    If TypeOf (obj) Is GeometryInstance Then
                                        Dim geoInst As GeometryInstance = obj
                                        For Each item As GeometryObject In geoInst.GetInstanceGeometry
                                            If TypeOf (item) Is Line Then
                                                Dim geoLine As Line = item
                                                If Not geoLine.Reference Is Nothing Then
                                                    Dim refStable As String = geoLine.Reference.ConvertToStableRepresentation(doc)
                                                    Dim indxColon As Int32 = refStable.IndexOf(":")
                                                    strGeoRefInstId = refStable.Substring(0, indxColon)
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                Next

                                ' Each flag adds one reference in the same format, differing only
                                ' in the index after the instance id: 1 for DimCenter, 0 for
                                ' DimLeft and 2 for DimRight. If no line was found, the id slot is
                                ' empty.
                                If lstOpgs2item.DimCenter Then
                                    Dim strRef As String = eOpgElem.UniqueId & ":0:INSTANCE:" & strGeoRefInstId & ":1:SURFACE"
                                    refArr_JogsCalcd.Append(Reference.ParseFromStableRepresentation(doc, strRef))
                                End If
                                If lstOpgs2item.DimLeft Then
                                    Dim strRef As String = eOpgElem.UniqueId & ":0:INSTANCE:" & strGeoRefInstId & ":0:SURFACE"
                                    refArr_JogsCalcd.Append(Reference.ParseFromStableRepresentation(doc, strRef))
                                End If
                                If lstOpgs2item.DimRight Then
                                    Dim strRef As String = eOpgElem.UniqueId & ":0:INSTANCE:" & strGeoRefInstId & ":2:SURFACE"
                                    refArr_JogsCalcd.Append(Reference.ParseFromStableRepresentation(doc, strRef))
                                End If
                            Next
                            ' The end tick closes this bay. If the next bay also has openings, it
                            ' is added to the same array without repeating this tick.
                            refArr_JogsCalcd.Append(bay.EndTick.GeometryCurve.Reference)
                            ij = ij + 1
                            If ij = sortedWallTicks.Count - 1 Then
                                Exit While
                            End If
                        Else
                            ' Both branches leave the inner loop, so an empty bay always ends the
                            ' current run; the outer loop then starts a fresh array at the next
                            ' bay.
                            ij = ij + 1
                            If ij = sortedWallTicks.Count - 1 Then
                                Exit While
                            Else
                                Exit While
                            End If
                        End If
                    End While
                    ' A run holds at least a start tick, one opening and an end tick. The size
                    ' check drops arrays that are empty because the bay that ended them had no
                    ' openings.
                    If refArr_JogsCalcd.Size > 1 Then
                        refArr_WallJogs1.Add(refArr_JogsCalcd)
                    End If
                    ' The walk finishes when the start index reaches the last tick, meaning every
                    ' bay has been visited.
                    If ij = sortedWallTicks.Count - 1 Then
                        Exit While
                    End If
                End While
                ' Opening strings need the same minimum span as the other rows; below it dmOpgs
                ' stays Nothing even though the opening ticks were drawn.
                If (ornt = Orientation.Front OrElse ornt = Orientation.Back) AndAlso xRight - xLeft > doc.Application.ShortCurveTolerance OrElse
                    (ornt = Orientation.Left OrElse ornt = Orientation.Right) AndAlso yBottom - yTop > doc.Application.ShortCurveTolerance Then
                    If ornt = Orientation.Front Then
                        xyzBegin = New XYZ(xLeft, yTop - (jogOff), 0)
                        xyzEnd = New XYZ(xRight, yTop - (jogOff), 0)
                    ElseIf ornt = Orientation.Back Then
                        xyzBegin = New XYZ(xLeft, yBottom + (jogOff), 0)
                        xyzEnd = New XYZ(xRight, yBottom + (jogOff), 0)
                    ElseIf ornt = Orientation.Left Then
                        xyzBegin = New XYZ(xLeft - (jogOff), yTop, 0)
                        xyzEnd = New XYZ(xLeft - (jogOff), yBottom, 0)
                    ElseIf ornt = Orientation.Right Then
                        xyzBegin = New XYZ(xRight + (jogOff), yTop, 0)
                        xyzEnd = New XYZ(xRight + (jogOff), yBottom, 0)
                    End If

                    dimln = Line.CreateBound(xyzBegin, xyzEnd)
                    ' Every run is dimensioned on the same line at the opening row. Each string
                    ' only covers the part between its own first and last references, so separate
                    ' runs sit side by side on one row.
                    dmOpgs = New List(Of DimensionModel)
                    For Each lstRefArrOpgs As ReferenceArray In refArr_WallJogs1
                        Dim dm1 As New DimensionModel(doc, vm.View,
                                                                       doc.Create.NewDimension(vm.View, dimln, lstRefArrOpgs, vm.AutoDimOpeningType),
                                                                       IsHorizontal(ornt))
                        HideDimensionSegments(doc, vm.View, dm1, ExtOpgAutoDimHideDims)
                        dmOpgs.Add(dm1)

                    Next
                End If
            End If
        End If
    End Sub
#End Region

    ' One bay between two consecutive wall ticks: tells which opening ticks fall strictly inside it,
    ' along X for front/back sides and along Y for left/right sides.
    Private Class WallBay
        Public StartTick As DetailCurve
        Public EndTick As DetailCurve

        ''' <summary>
        ''' Compares start points only, using strict bounds. This assumes StartTick lies before
        ''' EndTick along X, which holds for ticks taken in sorted order.
        ''' </summary>
        Public Function ContainsAlongX(c As DetailCurve) As Boolean
            Dim x = c.GeometryCurve.GetEndPoint(0).X
            Return x > StartTick.GeometryCurve.GetEndPoint(0).X AndAlso x < EndTick.GeometryCurve.GetEndPoint(0).X
        End Function

        ''' <summary>
        ''' Same test along Y for left and right sides, again relying on the ticks being sorted
        ''' ascending by Y.
        ''' </summary>
        Public Function ContainsAlongY(c As DetailCurve) As Boolean
            Dim y = c.GeometryCurve.GetEndPoint(0).Y
            Return y > StartTick.GeometryCurve.GetEndPoint(0).Y AndAlso y < EndTick.GeometryCurve.GetEndPoint(0).Y
        End Function
    End Class
End Module
