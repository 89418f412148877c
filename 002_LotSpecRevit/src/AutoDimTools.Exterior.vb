' For every plan view that has a generating level, the routine rebuilds its exterior
' auto-dimensions. It first resolves project-wide defaults for dimension types, hide and relocate
' settings, spacing and interior wall mode, and uses them to fill gaps in each view's stored
' settings. It turns the placed AutoDim(LotSpec) annotation markers into AutoDimModel records and
' deletes all of those markers. It sorts valid exterior opening conditions and interior
' auto-dimension lines by side, and collects basic walls that overlap the level-to-cut-plane band.
' It then calls AddExtSideDims and RelocateExtAutoDims for Front, Back, Left and Right in that
' order, clearing the four dimension holders to Nothing between sides so that one side's values
' are not handed to the next.
Imports LotSpec.Revit
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports System.Windows
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Global.LotSpec.Revit
Partial Public Module AutoDimTools
    ''' <summary>
    ''' Deletes elements and opens SubTransactions, so the caller must already have a Revit
    ''' transaction open on doc. OptSels is not read here; it is passed unchanged to each
    ''' AddExtSideDims call.
    ''' </summary>
    Sub AddExtAutoDims(doc As Document, OptSels As List(Of OptSel))
        ' gets Auto Dimension Spacing Settings from schema
        Dim adSpacing As AutoDimSpacing = GetProjectAutoDimSpacing(doc)

        'Get Default Dimension Type for exterior auto dimensions
        Dim eletypeid As ElementId = GetElemIdProjectSetting(doc, AutoDimWallTypeSchema)
        ' When the project setting holds no element id, the project's default linear dimension
        ' type is used; the opening and interior types below fall back the same way.
        If eletypeid Is Nothing Then
            eletypeid = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        End If
        Dim extautodimwalltype As DimensionType = doc.GetElement(eletypeid)

        'Get Default Dimension Type for exterior opening auto dimensions
        eletypeid = GetElemIdProjectSetting(doc, AutoDimOpeningTypeSchema)
        If eletypeid Is Nothing Then
            eletypeid = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        End If
        Dim extautodimopeningtype As DimensionType = doc.GetElement(eletypeid)

        'Get Default Dimension Type for interior auto dimensions
        eletypeid = GetElemIdProjectSetting(doc, AutoDimIntTypeSchema)
        If eletypeid Is Nothing Then
            eletypeid = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType)
        End If
        Dim intautodimwalltype As DimensionType = doc.GetElement(eletypeid)

        ' These hide settings are kept as raw strings and are only copied onto views that are not
        ' yet checked, or onto views without an interior type in the case of the interior setting.
        Dim extopgdimhidedims As String =
            GetGeneralProjectSetting(doc,
                ExtOpgAutoDimHideDimensionsSchema, False)
        Dim extwalldimhidedims As String =
            GetGeneralProjectSetting(doc,
                ExtWallAutoDimHideDimensionsSchema, False)
        Dim intdimhidedims As String =
             GetGeneralProjectSetting(doc,
                IntAutoDimHideDimensionsSchema, False)
        ' "1" stays as the factor whenever the opening relocate setting is absent or cannot be
        ' split into two parts.
        Dim autoAutoDimRelocateStairHeightFactor As String = "1"
        Dim autoAutoDimRelocateMullionHeightFactor As String = "1"
        Dim extstairmullionrelocatedims As String =
            GetGeneralProjectSetting(doc,
                ExtOpgAutoDimRelocateDimensionsSchema, True)
        Dim extopgdimrelocatedims As Boolean = False
        ' A non-Nothing setting turns relocation on even if the parsing below fails.
        If Not extstairmullionrelocatedims Is Nothing Then
            extopgdimrelocatedims = True
            Try
                ' The text is split on commas and each part is trimmed of commas and spaces, so
                ' "1.5, 2" gives "1.5" and "2". With only "1.5", reading index 1 throws and the
                ' exception is swallowed, which leaves the first factor at "1.5" and the second at
                ' "1".
                Dim widthheightfactor() As String = extstairmullionrelocatedims.Split(",")
                autoAutoDimRelocateStairHeightFactor = widthheightfactor(0).Trim(",").Trim
                autoAutoDimRelocateMullionHeightFactor = widthheightfactor(1).Trim(",").Trim
            Catch ex As Exception

            End Try
        End If

        ' Exterior wall relocation uses the same parsing and the same defaults as the opening
        ' setting above, but keeps them in separate variables.
        Dim extautoAutoDimRelocateStairHeightFactor As String = "1"
        Dim extautoAutoDimRelocateMullionHeightFactor As String = "1"
        Dim extwallrelocatedims As String =
            GetGeneralProjectSetting(doc,
                ExtWallAutoDimRelocateDimensionsSchema, True)
        Dim extwalldimrelocatedims As Boolean = False
        If Not extwallrelocatedims Is Nothing Then
            extwalldimrelocatedims = True
            Try
                Dim widthheightfactor() As String = extwallrelocatedims.Split(",")
                extautoAutoDimRelocateStairHeightFactor = widthheightfactor(0).Trim(",").Trim
                extautoAutoDimRelocateMullionHeightFactor = widthheightfactor(1).Trim(",").Trim
            Catch ex As Exception

            End Try
        End If

        ' The interior relocate setting is not split. The whole string later becomes the interior
        ' width factor.
        Dim intwallrelocatedims As String =
            GetGeneralProjectSetting(doc,
                IntAutoDimRelocateDimensionsSchema, True)

        Dim intdimrelocatedims As Boolean = False
        ' A missing interior setting becomes an empty string with relocation left off. Any value
        ' at all turns relocation on.
        If intwallrelocatedims Is Nothing Then
            intwallrelocatedims = ""
        Else
            intdimrelocatedims = True
        End If

        'Get Interior Auto Dim Wall Mode
        Dim intautodimwallmode As Integer =
            GetIntegerProjectSetting(doc, IntAutoDimWallModeSchema)
        ' Any negative stored mode falls back to mode 1.
        If intautodimwallmode < 0 Then
            intautodimwallmode = 1
        End If
        ' The enum value is needed only for its name, which labels the EnumModel assigned to views
        ' that have no wall mode set.
        Dim mode = CType(intautodimwallmode, IntAutoDimWallMode)

        Dim solveviewschemaobj = SolveViewSchema()

        'Add AutoDims already made for user to see
        'Start with views already checked
        Dim vpcol1 As New FilteredElementCollector(doc)
        vpcol1.OfClass(GetType(ViewPlan))
        ' Only plan views passing isPlan are processed, since the view-range reset and wall filter
        ' below use view.GenLevel.
        Dim lvcol = vpcol1.Select(Function(vp) DirectCast(vp, ViewPlan)).
            Where(AddressOf isPlan)
        For Each view As ViewPlan In lvcol
            Dim viewmodel As New ViewModel(view)
            ' Stored per-view settings are loaded first. Every property still Nothing afterwards
            ' is then filled from the project defaults.
            viewmodel.GetAutoDimSettings(doc)
            ' A view that already stores a wall dimension type is marked checked, and it then
            ' keeps its own hide and relocate settings instead of the project ones.
            If viewmodel.AutoDimWallType Is Nothing Then
                viewmodel.AutoDimWallType = extautodimwalltype
            Else
                viewmodel.IsChecked = True
            End If

            If viewmodel.AutoDimOpeningType Is Nothing Then
                viewmodel.AutoDimOpeningType = extautodimopeningtype
            End If

            ' The exterior opening factors go to the width/height factor properties in split
            ' order, so the first value becomes the width factor and the second the height factor.
            If Not viewmodel.IsChecked Then
                viewmodel.ExtOpgAutoDimHideDims = extopgdimhidedims
                viewmodel.ExtWallAutoDimHideDims = extwalldimhidedims
                viewmodel.ExtOpgAutoDimRelocateDims = extopgdimrelocatedims
                viewmodel.ExtOpgAutoDimRelocateWidthFactor = autoAutoDimRelocateStairHeightFactor
                viewmodel.ExtOpgAutoDimRelocateHeightFactor = autoAutoDimRelocateMullionHeightFactor
                viewmodel.ExtWallAutoDimRelocateDims = extwalldimrelocatedims
                viewmodel.ExtWallAutoDimRelocateWidthFactor = extautoAutoDimRelocateStairHeightFactor
                viewmodel.ExtWallAutoDimRelocateHeightFactor = extautoAutoDimRelocateMullionHeightFactor
            End If

            If viewmodel.AutoDimSpacing Is Nothing Then
                viewmodel.AutoDimSpacing = adSpacing
            End If

            ' The interior settings are filled as one group, and only when the view has no
            ' interior dimension type stored.
            If viewmodel.AutoDimInteriorType Is Nothing Then
                viewmodel.AutoDimInteriorType = intautodimwalltype
                viewmodel.IntAutoDimHideDims = intdimhidedims
                viewmodel.IntAutoDimRelocateDims = intdimrelocatedims
                viewmodel.IntAutoDimRelocateWidthFactor = intwallrelocatedims
            End If

            ' A negative wall mode value means the view has none stored, so the project mode is
            ' assigned.
            If viewmodel.IntAutoDimWallMode.Value < 0 Then
                viewmodel.IntAutoDimWallMode =
                    New EnumModel(mode.ToString, intautodimwallmode)
            End If

            Dim automodels As New List(Of AutoDimModel)
            ' The collector is scoped to this view, so markers placed in other views are left for
            ' their own pass.
            Dim fec As New FilteredElementCollector(doc, view.Id)
            fec.OfCategory(BuiltInCategory.OST_GenericAnnotation)
            fec.OfClass(GetType(FamilyInstance))
            ' The collector is limited to generic annotation family instances, and only those from
            ' the AutoDim(LotSpec) family, which the auto-dimension settings load, are kept.
            Dim annosymmodels = fec.Select(Function(AnnoSym) DirectCast(AnnoSym, AnnotationSymbol)).
                Where(Function(AnnoSym) AnnoSym.AnnotationSymbolType.Family.Name = "AutoDim(LotSpec)")

            ' Every AutoDim marker is deleted, including those that produce no model, so markers
            ' are consumed by one run.
            Dim idtodel As New List(Of ElementId)

            For Each ads In annosymmodels

                idtodel.Add(ads.Id)

                ' Opening and Wall are read from the symbol's type, while Front, Back, Left and
                ' Right are read from the instance itself.
                Dim openingparam =
                    ads.AnnotationSymbolType.LookupParameter("Opening")
                Dim wallparam =
                    ads.AnnotationSymbolType.LookupParameter("Wall")
                Dim openingincluded As Boolean = False
                Dim wallincluded As Boolean = False
                If Not openingparam Is Nothing AndAlso
                    openingparam.AsInteger > 0 Then
                    openingincluded = True
                End If
                If Not wallparam Is Nothing AndAlso
                    wallparam.AsInteger > 0 Then
                    wallincluded = True
                End If

                ' Both type parameters must exist and their sum must be positive. For example,
                ' Opening=1 and Wall=0 passes with only openingincluded set, while 0 and 0 skips
                ' the marker.
                If Not openingparam Is Nothing AndAlso
                        Not wallparam Is Nothing Then
                    If openingparam.AsInteger +
                        wallparam.AsInteger > 0 Then

                        Dim frontparam = ads.LookupParameter("Front")
                        Dim backparam = ads.LookupParameter("Back")
                        Dim leftparam = ads.LookupParameter("Left")
                        Dim rightparam = ads.LookupParameter("Right")

                        If Not frontparam Is Nothing AndAlso
                            Not backparam Is Nothing AndAlso
                            Not leftparam Is Nothing AndAlso
                            Not rightparam Is Nothing Then

                            ' At least one side flag must be on. For example, Front=1 with the
                            ' rest at 0 gives a sum of 1, and the marker becomes a model for the
                            ' front side.
                            If frontparam.AsInteger +
                                backparam.AsInteger +
                                leftparam.AsInteger +
                                rightparam.AsInteger > 0 Then

                                ' The marker's insertion point is copied into the model before the
                                ' element is deleted below.
                                Dim adlp = CType(ads.Location, LocationPoint)
                                Dim adxyz = adlp.Point


                                automodels.Add(New AutoDimModel(
                                                  openingincluded,
                                                  wallincluded,
                                                  frontparam.AsInteger,
                                                  backparam.AsInteger,
                                                  leftparam.AsInteger,
                                                  rightparam.AsInteger,
                                                  adxyz))
                            End If
                        End If

                    End If
                End If


            Next
            ' Deletion waits until the loop ends, because the Revit document cannot be modified
            ' while a FilteredElementCollector over it is being iterated.
            doc.Delete(idtodel)

            Dim frontextopeningcond As New List(Of ExtOpeningAutoDimCond)
            Dim backextopeningcond As New List(Of ExtOpeningAutoDimCond)
            Dim leftextopeningcond As New List(Of ExtOpeningAutoDimCond)
            Dim rightextopeningcond As New List(Of ExtOpeningAutoDimCond)
            ' Invalid opening auto-dims are skipped. A valid one contributes at most its first
            ' condition to each side, but it can contribute to several sides.
            For Each extopeningad In GetExtOpeningAutoDims(doc, view)
                If extopeningad.IsValid = False Then
                    Continue For
                Else
                    Dim frontcondition =
                        extopeningad.Conditions.
                        Where(Function(cond) cond.IsFront).ToList
                    If frontcondition.Count > 0 Then
                        frontextopeningcond.Add(frontcondition(0))
                    End If
                    Dim backcondition =
                        extopeningad.Conditions.
                        Where(Function(cond) cond.IsBack).ToList
                    If backcondition.Count > 0 Then
                        backextopeningcond.Add(backcondition(0))
                    End If
                    Dim leftcondition =
                        extopeningad.Conditions.
                        Where(Function(cond) cond.IsLeft).ToList
                    If leftcondition.Count > 0 Then
                        leftextopeningcond.Add(leftcondition(0))
                    End If
                    Dim rightcondition =
                        extopeningad.Conditions.
                        Where(Function(cond) cond.IsRight).ToList
                    If rightcondition.Count > 0 Then
                        rightextopeningcond.Add(rightcondition(0))
                    End If
                End If
            Next

            Dim frontintextwallauto As New List(Of CurveElement)
            Dim backintextwallauto As New List(Of CurveElement)
            Dim leftintextwallauto As New List(Of CurveElement)
            Dim rightintextwallauto As New List(Of CurveElement)
            ' Interior auto-dimension lines are bucketed by the exterior side they face, resolving
            ' each DimensionLineId to its CurveElement. Lines with any other orientation are
            ' ignored.
            For Each intal In GetIntAutoDimLines(doc, viewmodel.View)
                If intal.ExteriorOrientation = Orientation.Front Then
                    frontintextwallauto.Add(
                        DirectCast(
                            doc.GetElement(
                                intal.DimensionLineId), CurveElement))
                ElseIf intal.ExteriorOrientation = Orientation.Back Then
                    backintextwallauto.Add(
                        DirectCast(
                            doc.GetElement(
                                intal.DimensionLineId), CurveElement))
                ElseIf intal.ExteriorOrientation = Orientation.Left Then
                    leftintextwallauto.Add(
                        DirectCast(
                            doc.GetElement(
                                intal.DimensionLineId), CurveElement))
                ElseIf intal.ExteriorOrientation = Orientation.Right Then
                    rightintextwallauto.Add(
                        DirectCast(
                            doc.GetElement(
                                intal.DimensionLineId), CurveElement))
                End If
            Next
            'need to solve view height and save and reset
            Dim walllist As New List(Of WallModel)
            Dim totaldimsinview = frontintextwallauto.Count +
                backintextwallauto.Count +
                leftintextwallauto.Count +
                rightintextwallauto.Count

            ' Walls are gathered only when the view has at least one interior auto-dimension line,
            ' so otherwise walllist is passed to AddExtSideDims empty.
            If totaldimsinview > 0 Then
                ' The original bottom and view-depth settings are saved so they can be restored
                ' after the temporary change below.
                Dim viewrange = view.GetViewRange
                Dim origbaselvlid = viewrange.GetLevelId(PlanViewPlane.BottomClipPlane)
                Dim origtoplevelid = viewrange.GetLevelId(PlanViewPlane.ViewDepthPlane)
                Dim origoffsetbelowlvl = viewrange.GetOffset(PlanViewPlane.BottomClipPlane)
                Dim origoffsetabovelvl = viewrange.GetOffset(PlanViewPlane.ViewDepthPlane)

                ' The cut height is the cut-plane level elevation plus its offset. If that level
                ' is not found, 1000.0 is used as the upper bound instead.
                Dim viewlevel = DirectCast(doc.GetElement(
                    viewrange.GetLevelId(PlanViewPlane.CutPlane)), Level)
                Dim cpheight As Double
                If Not viewlevel Is Nothing Then
                    cpheight = viewlevel.Elevation +
                        viewrange.GetOffset(PlanViewPlane.CutPlane)
                Else
                    cpheight = 1000.0R
                End If

                ' The bottom and view-depth planes are moved to the generating level with zero
                ' offset, and the per-view wall bounding boxes below are read under this range.
                Using sst As New SubTransaction(doc)
                    sst.Start()
                    viewrange.SetLevelId(PlanViewPlane.BottomClipPlane,
                        view.GenLevel.Id)
                    viewrange.SetLevelId(PlanViewPlane.ViewDepthPlane,
                        view.GenLevel.Id)
                    viewrange.SetOffset(PlanViewPlane.BottomClipPlane, 0)
                    viewrange.SetOffset(PlanViewPlane.ViewDepthPlane, 0)
                    view.SetViewRange(viewrange)
                    sst.Commit()
                End Using

                'get all wall modified elevations
                Dim wallColl As New FilteredElementCollector(doc, view.Id)
                wallColl.OfCategory(BuiltInCategory.OST_Walls)

                For Each wall In wallColl
                    If TypeOf wall Is Wall Then
                        Dim wallsub = DirectCast(wall, Wall)
                        ' Only basic walls are kept, so curtain and stacked walls are skipped.
                        If wallsub.WallType.Kind <> WallKind.Basic Then
                            Continue For
                        End If
                        Dim bblayer = wall.BoundingBox(view)
                        If Not bblayer Is Nothing Then
                            ' A wall is kept when its box overlaps the band from the level to the
                            ' cut height. With the level at 0 and the cut at 4, a wall from 3 to
                            ' 10 is kept and a wall from 5 to 10 is not.
                            If bblayer.Max.Z >= view.GenLevel.Elevation AndAlso
                                bblayer.Min.Z <= cpheight Then
                                walllist.Add(New WallModel(wallsub))
                            End If
                        End If
                    End If
                Next

                'reset heights
                Using sst As New SubTransaction(doc)
                    sst.Start()
                    viewrange.SetLevelId(PlanViewPlane.BottomClipPlane,
                        origbaselvlid)
                    viewrange.SetLevelId(PlanViewPlane.ViewDepthPlane,
                        origtoplevelid)
                    viewrange.SetOffset(PlanViewPlane.BottomClipPlane,
                        origoffsetbelowlvl)
                    viewrange.SetOffset(PlanViewPlane.ViewDepthPlane,
                        origoffsetabovelvl)
                    view.SetViewRange(viewrange)
                    sst.Commit()
                End Using
            End If


            ' These holders carry the side's overall and additional-wall dimensions from
            ' AddExtSideDims into RelocateExtAutoDims.
            Dim frontoveralldim As DimensionModel = Nothing
            Dim backoveralldim As DimensionModel = Nothing
            Dim frontaddlwallswlen As List(Of DimensionModel) = Nothing
            Dim backaddlwallswlen As List(Of DimensionModel) = Nothing

            ' Each side receives all marker models but only its own opening conditions and
            ' interior lines, along with that side's hide-overall settings from the view's
            ' spacing.
            AddExtSideDims(doc,
                OptSels,
                viewmodel,
                Orientation.Front,
                automodels, frontextopeningcond, walllist, frontintextwallauto,
                viewmodel.AutoDimSpacing.HideFrontOverall,
                viewmodel.AutoDimSpacing.HideFrontOverallRule,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen)

            ' Relocation for a side runs right after that side's dimensions are added, using the
            ' holders just filled.
            RelocateExtAutoDims(doc,
                viewmodel,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen,
                Orientation.Front)

            ' The holders are cleared so the next side starts without this side's dimensions.
            frontoveralldim = Nothing
            backoveralldim = Nothing
            frontaddlwallswlen = Nothing
            backaddlwallswlen = Nothing

            AddExtSideDims(doc,
                OptSels,
                viewmodel,
                Orientation.Back,
                automodels, backextopeningcond, walllist, backintextwallauto,
                viewmodel.AutoDimSpacing.HideBackOverall,
                viewmodel.AutoDimSpacing.HideBackOverallRule,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen)

            RelocateExtAutoDims(doc,
                viewmodel,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen,
                Orientation.Back)

            frontoveralldim = Nothing
            backoveralldim = Nothing
            frontaddlwallswlen = Nothing
            backaddlwallswlen = Nothing

            AddExtSideDims(doc,
                OptSels,
                viewmodel,
                Orientation.Left,
                automodels, leftextopeningcond, walllist, leftintextwallauto,
                viewmodel.AutoDimSpacing.HideLeftOverall,
                viewmodel.AutoDimSpacing.HideLeftOverallRule,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen)

            RelocateExtAutoDims(doc,
                viewmodel,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen,
                Orientation.Left)

            frontoveralldim = Nothing
            backoveralldim = Nothing
            frontaddlwallswlen = Nothing
            backaddlwallswlen = Nothing

            AddExtSideDims(doc,
                OptSels,
                viewmodel,
                Orientation.Right,
                automodels, rightextopeningcond, walllist, rightintextwallauto,
                viewmodel.AutoDimSpacing.HideRightOverall,
                viewmodel.AutoDimSpacing.HideRightOverallRule,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen)

            RelocateExtAutoDims(doc,
                viewmodel,
                frontoveralldim,
                backoveralldim,
                frontaddlwallswlen,
                backaddlwallswlen,
                Orientation.Right)
        Next
    End Sub

    ' Plan views with a generating level: the view range is reset to that level.
    Private Function isPlan(v As ViewPlan) As Boolean
        ' Views without a generating level are excluded, since the loop reads view.GenLevel.Id and
        ' view.GenLevel.Elevation.
        Return v.GenLevel IsNot Nothing
    End Function
End Module
End Namespace
