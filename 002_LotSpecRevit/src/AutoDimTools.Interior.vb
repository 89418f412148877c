' Turns marker detail curves in plan views into interior dimension strings that measure across
' wall core faces. For each plan view that has a generating level, it gathers the marked curves
' and resolves the view's settings, using project settings when the view has none. It then lowers
' the cut and top clip planes to the level and collects the basic walls. For each marker it
' chooses wall faces, creates and trims the dimension, optionally relocates it, and deletes the
' marker. Finally it restores the view range. All edits run in SubTransactions, so the caller must
' already have an open Transaction on the document.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports LotSpec.Revit.Models
Imports System.IO

Partial Public Module AutoDimTools

    '
    'add interior auto-dimensions
    '   existing dims stay
    '   changed string to comma-sep list again - must inc ", "
    '

    Public Sub AddIntAutoDims(doc As Document)

        Dim sDefaultLS = LotSpecDefaults.GetLotSpecXML(doc)
        ' Reads the interior dimension type stored in the project settings. When none is stored,
        ' the document's default linear dimension type is used instead.
        Dim eIntDimTypeId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.AutoDimIntTypeSchema)
        If eIntDimTypeId Is Nothing Then eIntDimTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType) 'default
        Dim sIntDimType = CType(doc.GetElement(eIntDimTypeId), DimensionType)
        Dim sIntHideDims = SettingTools.GetGeneralProjectSetting(doc, MySchemas.IntAutoDimHideDimensionsSchema, False)
        ' Both settings come back as strings. The hide value is a comma-separated list that is
        ' split later, and the relocate value doubles as the width factor.
        Dim sIntRelocateDims = SettingTools.GetGeneralProjectSetting(doc, MySchemas.IntAutoDimRelocateDimensionsSchema, True)
        Dim IsProjIntAutoDimRelocateDims As Boolean = False
        ' Relocation is on whenever the relocate setting exists, even if it is empty. A missing
        ' setting turns relocation off and leaves an empty width factor string.
        If sIntRelocateDims Is Nothing Then sIntRelocateDims = "" Else IsProjIntAutoDimRelocateDims = True

        Dim solveViewSchema = MySchemas.SolveViewSchema
        Dim intAutoDimLineSchema = MySchemas.InteriorAutoDimLineSchema

        'get wall modes
        Dim wallAutoDimModeSchema As Schema = MySchemas.IntAutoDimWallModeSchema
        Dim intWallAutoDimMode As Integer = SettingTools.GetIntegerProjectSetting(doc, wallAutoDimModeSchema)
        ' Any negative stored value is replaced with enum value 1 before the cast, so the project
        ' mode is always a non-negative member.
        If intWallAutoDimMode < 0 Then intWallAutoDimMode = 1
        Dim projIntAutoDimWallMode As IntAutoDimWallMode = CType(intWallAutoDimMode, IntAutoDimWallMode)
        ' Project-level wall type list, each entry with its own wall mode. It is used later as the
        ' first override layer when choosing which core faces a wall contributes.
        Dim wallTypes As List(Of WallTypeModel) = SettingTools.GetWallTypes(doc)

        'for each plan view:
        Dim viewPlans = New FilteredElementCollector(doc).OfClass(GetType(ViewPlan)).Select(Function(vp) CType(vp, ViewPlan)).Where(Function(vp) vp.GenLevel IsNot Nothing)
        ' Views without a generating level are excluded, because the wall filter and the view
        ' range reset both rely on GenLevel.
        For Each viewPlan In viewPlans

            'collect all detail lines 
            Dim colCurves = New FilteredElementCollector(doc, viewPlan.Id)
            Dim allCurves = colCurves.OfCategory(BuiltInCategory.OST_Lines).OfType(Of CurveElement)
            ' Only curves that pass IsIntAutoDimLine are processed. A view with no such marker is
            ' skipped before its view range is touched.
            Dim listCurves = colCurves.Select(Function(ceTmp) CType(ceTmp, CurveElement)).Where(Function(ce) IsIntAutoDimLine(ce)).ToList
            If listCurves.Count < 1 Then Continue For 'no detail lines found

            Dim uidoc = New UIDocument(doc)

            'get autodim settings for viewplan
            Dim vm = New ViewModel(viewPlan)
            ' Loads the view's own stored auto-dimension settings. A stored interior type is what
            ' marks the view as having its own settings (IsChecked).
            vm.GetAutoDimSettings(doc)
            If vm.AutoDimInteriorType Is Nothing Then
                vm.AutoDimInteriorType = sIntDimType
            Else
                vm.IsChecked = True
            End If

            'if not checked, get project settings (do not override view setting values)
            If Not vm.IsChecked Then
                vm.IntAutoDimHideDims = sIntHideDims
                vm.IntAutoDimRelocateDims = IsProjIntAutoDimRelocateDims
                vm.IntAutoDimRelocateWidthFactor = sIntRelocateDims
            End If

            'remove all "interior" dim segments
            Dim arrIntHideDims As String() = vm.IntAutoDimHideDims.Split(CChar(","))

            'get wall model and set wall type
            If vm.IntAutoDimWallMode.Value < 0 Then vm.IntAutoDimWallMode = New EnumModel(projIntAutoDimWallMode.ToString(), projIntAutoDimWallMode)

            'update viewrange to include interior dim detail lines
            'hold current settings
            'find all RVT walls in this view
            'create new detail lines at exterior faces, number of walls
            Dim listWallsInView As New List(Of WallModel)

            ' Saves the cut and top clip planes' levels and offsets so they can be restored
            ' exactly after the markers are processed.
            Dim prvrng As PlanViewRange = viewPlan.GetViewRange()

            Dim LevelId As ElementId = prvrng.GetLevelId(PlanViewPlane.CutPlane)
            Dim TopClipLevelId As ElementId = prvrng.GetLevelId(PlanViewPlane.TopClipPlane)
            Dim CutOffset As Double = prvrng.GetOffset(PlanViewPlane.CutPlane)
            Dim TopClipOffset As Double = prvrng.GetOffset(PlanViewPlane.TopClipPlane)

            Dim BottomClipLevel As Level = CType(doc.GetElement(prvrng.GetLevelId(PlanViewPlane.BottomClipPlane)), Level)
            ' Absolute elevation of the bottom clip plane. For example, a bottom level at 10 with
            ' an offset of -2 gives 8. It is the lower bound in the wall filter.
            Dim lvElev As Double = BottomClipLevel.Elevation + prvrng.GetOffset(PlanViewPlane.BottomClipPlane)

            ' Puts the cut and top clip planes at the generating level with zero offset before the
            ' walls are collected. The bottom clip plane is left as it is.
            Using subt = New SubTransaction(doc)
                subt.Start()
                prvrng.SetLevelId(PlanViewPlane.CutPlane, viewPlan.GenLevel.Id)
                prvrng.SetLevelId(PlanViewPlane.TopClipPlane, viewPlan.GenLevel.Id)
                prvrng.SetOffset(PlanViewPlane.CutPlane, 0)
                prvrng.SetOffset(PlanViewPlane.TopClipPlane, 0)
                viewPlan.SetViewRange(prvrng)
                subt.Commit()
            End Using
            ' Regenerates so the new view range takes effect before the wall collector and the
            ' view-specific bounding boxes are read.
            doc.Regenerate()

            'find walls to create new detail lines from
            Using subt = New SubTransaction(doc)
                subt.Start()
                Dim wallcollector = New FilteredElementCollector(doc, viewPlan.Id).OfCategory(BuiltInCategory.OST_Walls)
                For Each ewall As Element In wallcollector
                    If TypeOf ewall Is Wall Then
                        Dim wall As Wall = CType(ewall, Wall)
                        ' Only basic walls are kept. Other kinds are skipped before their side
                        ' faces could be requested.
                        If wall.WallType.Kind <> WallKind.Basic Then Continue For
                        Dim bb As BoundingBoxXYZ = ewall.BoundingBox(viewPlan)
                        If bb IsNot Nothing Then
                            ' A wall is kept when its box rises above the generating level and
                            ' starts below lvElev. With a level at 10 and lvElev at 8, a wall
                            ' spanning 5 to 20 qualifies, but one spanning 9 to 20 does not.
                            If bb.Max.Z > viewPlan.GenLevel.Elevation AndAlso bb.Min.Z < lvElev Then
                                listWallsInView.Add(New WallModel(wall))
                            End If
                        End If
                    End If
                Next

                For Each iauto As CurveElement In listCurves

                    ' Each marker gets its own Try. An exception skips the rest of that marker,
                    ' including its deletion, and moves on to the next one.
                    Try
                        'current detail line element
                        Dim iautoElem As Element = doc.GetElement(iauto.Id)

                        Dim aline As IntAutoDimLine = GetIntAutoDimLine(iauto, False)
                        ' Markers with an exterior orientation are left untouched here and are not
                        ' deleted.
                        If aline.ExteriorOrientation <> Orientation.None Then Continue For

                        If (TypeOf iautoElem Is DetailNurbSpline) Then
                            ' A spline marker is only usable when it points to its original
                            ' straight line through OffsetLineId.
                            If aline.OffsetLineId Is Nothing OrElse aline.OffsetLineId = ElementId.InvalidElementId Then Continue For
                        End If

                        'get orig and offset detail line
                        Dim iautoOrig As CurveElement = Nothing
                        ' When an original line exists, the marker is an offset copy of it. The
                        ' dimension is then placed on the original, and the first wall pass below
                        ' runs against it.
                        If aline.OffsetLineId IsNot Nothing AndAlso aline.OffsetLineId <> ElementId.InvalidElementId Then iautoOrig = CType(doc.GetElement(aline.OffsetLineId), CurveElement)

                        'get create line at exterior orig line
                        Dim lineAtExt As Line = Nothing
                        ' The dimension is drawn along the original line when one exists,
                        ' otherwise along the marker itself.
                        If iautoOrig Is Nothing Then
                            lineAtExt = Line.CreateBound(iauto.GeometryCurve.GetEndPoint(0), iauto.GeometryCurve.GetEndPoint(1))
                        Else
                            lineAtExt = Line.CreateBound(iautoOrig.GeometryCurve.GetEndPoint(0), iautoOrig.GeometryCurve.GetEndPoint(1))
                        End If

                        'find all walls along same orientation - do before adding the dim string line

                        'dim plane
                        Dim isVert As Boolean = False
                        Dim isHorz As Boolean = False
                        If TypeOf iautoElem Is DetailLine Then
                            Dim pSE As XYZ = iauto.GeometryCurve.GetEndPoint(0)
                            Dim pEE As XYZ = iauto.GeometryCurve.GetEndPoint(1)
                            ' isVert is set when both ends share nearly the same Y, meaning the
                            ' line runs along X. isHorz is set when they share X. A diagonal line
                            ' skips the marker.
                            If New XYZ(0, pSE.Y, 0).IsAlmostEqualTo(New XYZ(0, pEE.Y, 0)) Then 'approx vertical
                                isVert = True
                            ElseIf New XYZ(pSE.X, 0, 0).IsAlmostEqualTo(New XYZ(pEE.X, 0, 0)) Then 'approx horizontal
                                isHorz = True
                            Else
                                Continue For
                            End If
                        ElseIf TypeOf iautoElem Is DetailNurbSpline Then
                            ' A spline's own geometry is not straight, so its orientation is taken
                            ' from the original line's endpoints.
                            If iautoOrig Is Nothing Then Continue For 'should be covered in if above
                            Dim pSE As XYZ = iautoOrig.GeometryCurve.GetEndPoint(0)
                            Dim pEE As XYZ = iautoOrig.GeometryCurve.GetEndPoint(1)
                            If New XYZ(0, pSE.Y, 0).IsAlmostEqualTo(New XYZ(0, pEE.Y, 0)) Then 'approx vertical
                                isVert = True
                            ElseIf New XYZ(pSE.X, 0, 0).IsAlmostEqualTo(New XYZ(pEE.X, 0, 0)) Then 'approx horizontal
                                isHorz = True
                            Else
                                Continue For
                            End If
                        Else
                            Continue For 'not supported detail type
                        End If

                        Dim allWalls As New List(Of WallModel)
                        If isVert Then
                            ' Only walls whose flag matches the marker's orientation flag are
                            ' tested for intersection.
                            allWalls = listWallsInView.Where(Function(wm) wm.IsVert).ToList
                        ElseIf isHorz Then
                            allWalls = listWallsInView.Where(Function(wm) wm.IsHorz).ToList
                        End If

                        'collect all faces of walls
                        Dim listWF As New List(Of WallFaceModel)
                        Dim walls2del As New List(Of WallModel)

                        ' Wall location curves are moved to this Z so that the intersection test
                        ' is done in the marker's plane.
                        Dim elev As Double = iauto.GeometryCurve.GetEndPoint(0).Z 'same as IntAutoDimLayer elev

                        'if int-ext dim, get all faces from all walls
                        If (iautoOrig IsNot Nothing) Then

                            'filter walls that have a "wallface cursor location" inside the detail line
                            'for each walls, find the cursor face that is closest to extdetailline
                            For Each aWall As WallModel In allWalls
                                Try
                                    ' Wall mode precedence starts with the view mode. A project
                                    ' wall type, then a view-level wall type, then a per-wall
                                    ' per-view override can each replace it, and later layers win.
                                    Dim wallMode As IntAutoDimWallMode = CType(vm.IntAutoDimWallMode.Value, IntAutoDimWallMode)

                                    Dim wallPB As XYZ = aWall.curve.GetEndPoint(0)
                                    Dim wallPE As XYZ = aWall.curve.GetEndPoint(1)
                                    Dim wallPB1 As XYZ = New XYZ(wallPB.X, wallPB.Y, elev)
                                    Dim wallPE1 As XYZ = New XYZ(wallPE.X, wallPE.Y, elev)
                                    Dim wallLine As Line = Line.CreateBound(wallPB1, wallPE1)

                                    Dim results As IntersectionResultArray = New IntersectionResultArray
                                    ' For two bounded lines, Overlap is the result when they
                                    ' intersect, so only walls that the line actually crosses are
                                    ' used.
                                    If iautoOrig.GeometryCurve.Intersect(wallLine, results) = SetComparisonResult.Overlap Then
                                        'check for specific wall types
                                        For Each wallType In wallTypes
                                            If wallType.WallType.Id.IntegerValue = aWall.wall.WallType.Id.IntegerValue Then
                                                ' Only the first matching project wall type is
                                                ' consulted. Its mode applies when it is
                                                ' non-negative and the view does not ignore project
                                                ' wall types.
                                                If wallType.IntAutoDimWallMode.Value >= 0 AndAlso Not vm.IgnoreProjIntAutoDimWallTypes Then
                                                    wallMode = CType(wallType.IntAutoDimWallMode.Value, IntAutoDimWallMode) 'override
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        'check for specific wall types view level
                                        For Each vmWallType In vm.IntAutoDimWallTypes
                                            If vmWallType.WallType.Id.IntegerValue = aWall.wall.WallType.Id.IntegerValue Then
                                                ' A view-level wall type entry overrides the mode
                                                ' only when its view-level box is checked. This
                                                ' happens regardless of the project setting.
                                                If vmWallType.IsCheckedViewLevel Then
                                                    wallMode = CType(vmWallType.IntAutoDimWallMode.Value, IntAutoDimWallMode) 'override
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        'check for wall override
                                        Dim aWallOverride As IntAutoDimWallOverride = GetIntAutoDimWallOverride(aWall.wall)

                                        For Each vmWallOverride In aWallOverride.Views
                                            ' Overrides stored on the wall itself apply only to
                                            ' entries that are checked and match this view. If
                                            ' several match, the last one wins.
                                            If vmWallOverride.IsChecked AndAlso vmWallOverride.View.Id.IntegerValue = vm.View.Id.IntegerValue Then 'override
                                                wallMode = CType(vmWallOverride.IntAutoDimWallMode.Value, IntAutoDimWallMode)
                                            End If
                                        Next

                                        If wallMode = IntAutoDimWallMode.BothCores OrElse wallMode = IntAutoDimWallMode.InteriorCoreOnly Then
                                            ' Interior-core mode adds a face built from the first
                                            ' interior side face and a reference parsed from the
                                            ' wall's unique id with suffix 3. Exterior-core mode
                                            ' uses the exterior side with suffix 2, and both-cores
                                            ' mode adds both. A wall with no side face throws on
                                            ' Item(0) and is skipped by the Catch.
                                            Dim wallSubI As IList(Of Reference) = HostObjectUtils.GetSideFaces(aWall.wall, ShellLayerType.Interior)
                                            listWF.Add(New WallFaceModel(doc, wallSubI.Item(0), Reference.ParseFromStableRepresentation(doc, aWall.wall.UniqueId & ":-9999:3")))
                                        End If
                                        If wallMode = IntAutoDimWallMode.BothCores OrElse wallMode = IntAutoDimWallMode.ExteriorCoreOnly Then
                                            Dim wallSubX As IList(Of Reference) = HostObjectUtils.GetSideFaces(aWall.wall, ShellLayerType.Exterior)
                                            listWF.Add(New WallFaceModel(doc, wallSubX.Item(0), Reference.ParseFromStableRepresentation(doc, aWall.wall.UniqueId & ":-9999:2")))
                                        End If

                                        walls2del.Add(aWall)
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If

                        'remove walls found
                        For Each item In walls2del
                            ' Removes the walls already handled by the first pass, so they cannot
                            ' add their faces a second time.
                            allWalls.Remove(item)
                        Next

                        'collect all faces from remaining walls
                        For Each aWall As WallModel In allWalls
                            Try
                                Dim wallMode As IntAutoDimWallMode = CType(vm.IntAutoDimWallMode.Value, IntAutoDimWallMode)

                                Dim wallPB As XYZ = aWall.curve.GetEndPoint(0)
                                Dim wallPE As XYZ = aWall.curve.GetEndPoint(1)
                                Dim wallPB1 As XYZ = New XYZ(wallPB.X, wallPB.Y, elev)
                                Dim wallPE1 As XYZ = New XYZ(wallPE.X, wallPE.Y, elev)
                                Dim wallLine As Line = Line.CreateBound(wallPB1, wallPE1)

                                Dim results As IntersectionResultArray = New IntersectionResultArray

                                'does aline intersect wall
                                If iauto.GeometryCurve.Intersect(wallLine, results) = SetComparisonResult.Overlap Then

                                    Dim wallSubI As IList(Of Reference) = HostObjectUtils.GetSideFaces(aWall.wall, ShellLayerType.Interior)
                                    Dim wallSubX As IList(Of Reference) = HostObjectUtils.GetSideFaces(aWall.wall, ShellLayerType.Exterior)

                                    'for compare
                                    Dim facef As Face = TryCast(doc.GetElement(wallSubI.Item(0)).GetGeometryObjectFromReference(wallSubI.Item(0)), Face)
                                    Dim facel As Face = TryCast(doc.GetElement(wallSubX.Item(0)).GetGeometryObjectFromReference(wallSubX.Item(0)), Face)
                                    Dim v0 As XYZ
                                    Dim v1 As XYZ
                                    ' For an isVert marker, faces are compared by X, the axis the
                                    ' line runs along. Otherwise they are compared by Y.
                                    If isVert Then
                                        v0 = New XYZ(facef.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).X, 0, 0)
                                        v1 = New XYZ(facel.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).X, 0, 0)
                                    Else
                                        v0 = New XYZ(0, facef.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).Y, 0)
                                        v1 = New XYZ(0, facel.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).Y, 0)
                                    End If
                                    Dim isFace As Boolean = False
                                    For Each f0 In listWF
                                        Dim f1 As XYZ
                                        If isVert Then
                                            f1 = New XYZ(f0.face.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).X, 0, 0)
                                        Else
                                            f1 = New XYZ(0, f0.face.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).Y, 0)
                                        End If
                                        ' A wall is skipped when either of its side faces sits at
                                        ' the same position as a face already collected. For
                                        ' example, an interior face at X 12.5 matches an existing
                                        ' face at X 12.5, so the wall adds nothing and no
                                        ' duplicate references reach the string.
                                        If v0.IsAlmostEqualTo(f1) OrElse v1.IsAlmostEqualTo(f1) Then
                                            isFace = True
                                            Exit For
                                        End If
                                    Next
                                    ' Same mode precedence as in the first pass, applied only to
                                    ' walls that brought no duplicate face position.
                                    If Not isFace Then
                                        'check for specific wall types
                                        For Each wallType In wallTypes
                                            If wallType.WallType.Id.IntegerValue = aWall.wall.WallType.Id.IntegerValue Then
                                                If wallType.IntAutoDimWallMode.Value >= 0 AndAlso Not vm.IgnoreProjIntAutoDimWallTypes Then
                                                    wallMode = CType(wallType.IntAutoDimWallMode.Value, IntAutoDimWallMode) 'override
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        'check for specific wall types view level
                                        For Each vmWallType In vm.IntAutoDimWallTypes
                                            If vmWallType.WallType.Id.IntegerValue = aWall.wall.WallType.Id.IntegerValue Then
                                                If vmWallType.IsCheckedViewLevel Then
                                                    wallMode = CType(vmWallType.IntAutoDimWallMode.Value, IntAutoDimWallMode) 'override
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        'check for wall override
                                        Dim aWallOverride As IntAutoDimWallOverride = GetIntAutoDimWallOverride(aWall.wall)
                                        For Each vmWallOverride In aWallOverride.Views
                                            If vmWallOverride.IsChecked AndAlso vmWallOverride.View.Id.IntegerValue = vm.View.Id.IntegerValue Then 'override
                                                wallMode = CType(vmWallOverride.IntAutoDimWallMode.Value, IntAutoDimWallMode)
                                            End If
                                        Next

                                        If wallMode = IntAutoDimWallMode.BothCores OrElse wallMode = IntAutoDimWallMode.InteriorCoreOnly Then
                                            listWF.Add(New WallFaceModel(doc, wallSubI.Item(0), Reference.ParseFromStableRepresentation(doc, aWall.wall.UniqueId & ":-9999:3")))
                                        End If
                                        If wallMode = IntAutoDimWallMode.BothCores OrElse wallMode = IntAutoDimWallMode.ExteriorCoreOnly Then
                                            listWF.Add(New WallFaceModel(doc, wallSubX.Item(0), Reference.ParseFromStableRepresentation(doc, aWall.wall.UniqueId & ":-9999:2")))
                                        End If
                                    End If

                                End If
                            Catch ex As Exception
                            End Try
                        Next

                        ' A dimension needs at least two references. With fewer faces nothing is
                        ' created, but the markers are still deleted below.
                        If listWF.Count >= 2 Then

                            Dim listWFSorted As New List(Of WallFaceModel)
                            ' Sorting by position along the line's axis puts the references in
                            ' order across the string.
                            If isVert Then
                                listWFSorted = listWF.OrderBy(Function(wfm) wfm.face.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).X).ToList
                            ElseIf isHorz Then
                                listWFSorted = listWF.OrderBy(Function(wfm) wfm.face.EdgeLoops(0).Item(0).AsCurve.GetEndPoint(0).Y).ToList
                            End If

                            'create strings and settings...
                            'string
                            Dim acrArr As ReferenceArray = New ReferenceArray
                            For Each wf As WallFaceModel In listWFSorted
                                acrArr.Append(wf.refCore)
                            Next

                            ' Creates the dimension along lineAtExt with the view's interior type,
                            ' and wraps it in a DimensionModel with the orientation flag.
                            Dim dim1 = New DimensionModel(doc, CType(vm.View, ViewPlan), doc.Create.NewDimension(viewPlan, lineAtExt, acrArr, vm.AutoDimInteriorType), isVert)

                            'get orientation
                            Dim dimBB = dim1.Dimension.BoundingBox(vm.View)
                            Dim orienBB As Orientation = Orientation.None
                            If isVert Then
                                ' Decides which side of the line the dimension extends toward. For
                                ' example, a line at Y 10 with a box from 9.8 to 11.5 gives 1.5
                                ' against 0.2, so the result is Front. A tie goes to Back.
                                Dim offsetRt = dimBB.Max.Y - lineAtExt.GetEndPoint(0).Y
                                Dim offsetLt = lineAtExt.GetEndPoint(0).Y - dimBB.Min.Y
                                If (offsetRt > offsetLt) Then
                                    orienBB = Orientation.Front
                                Else
                                    orienBB = Orientation.Back
                                End If
                            Else
                                ' Here offsetRt measures the extent toward lower X. A line at X 5
                                ' with a box from 3 to 5.4 gives 2 against 0.4, so the result is
                                ' Right. A tie goes to Left.
                                Dim offsetRt = lineAtExt.GetEndPoint(0).X - dimBB.Min.X
                                Dim offsetLt = dimBB.Max.X - lineAtExt.GetEndPoint(0).X
                                If (offsetRt > offsetLt) Then
                                    orienBB = Orientation.Right
                                Else
                                    orienBB = Orientation.Left
                                End If
                            End If

                            'dialogue "hide-dims-from-interior" (current string)
                            HideDimensionSegments(doc, CType(vm.View, ViewPlan), dim1, arrIntHideDims)

                            ' Relocation runs only when enabled for the view or inherited from the
                            ' project. It receives the side chosen above.
                            If vm.IntAutoDimRelocateDims Then
                                'cleanup
                                CleanupIntAutoDims(doc, vm, dim1, orienBB)
                            End If
                        End If

                        Try
                            ' Markers are removed whether or not a dimension was made. The
                            ' original line is deleted too, and any deletion error is ignored.
                            doc.Delete(iauto.Id)
                            If (iautoOrig IsNot Nothing) Then doc.Delete(iautoOrig.Id)
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                    End Try

                Next

                ' Commits all wall and dimension work for this view before the view range is
                ' restored.
                subt.Commit()
            End Using

            'reset viewrange
            Using subt = New SubTransaction(doc)
                subt.Start()
                ' Puts back the saved cut and top clip planes. The bottom clip plane was never
                ' changed, so it needs no reset.
                prvrng.SetLevelId(PlanViewPlane.CutPlane, LevelId)
                prvrng.SetLevelId(PlanViewPlane.TopClipPlane, TopClipLevelId)
                prvrng.SetOffset(PlanViewPlane.CutPlane, CutOffset)
                prvrng.SetOffset(PlanViewPlane.TopClipPlane, TopClipOffset)
                viewPlan.SetViewRange(prvrng)
                subt.Commit()
            End Using
            ' Regenerates so the restored view range is applied before the next view is processed.
            doc.Regenerate()

        Next
    End Sub

    ' A detail line or spline marked with interior auto-dimension line data.
    Private Function IsIntAutoDimLine(ce As CurveElement) As Boolean
        ' Any other curve element type returns False. A curve counts as a marker only when it
        ' holds a valid entity stored under the interior auto-dimension line schema.
        Return (TypeOf ce Is DetailNurbSpline OrElse TypeOf ce Is DetailCurve) AndAlso ce.GetEntity(MySchemas.InteriorAutoDimLineSchema).IsValid
    End Function

End Module
