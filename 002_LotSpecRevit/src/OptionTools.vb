' Reads and writes the option data kept on Revit elements through extensible storage, turning
' MySchemas entities into the object, property, transform, text, scope box, global parameter,
' auto-dimension and batch property models and back. Readers usually build one model per element
' with a valid entity; savers delete any existing entity and write a fresh one, most inside their
' own transaction. Scope box data is built in stages: GetScopeBoxOptions, then
' GetScopeBoxOptionViews for views and bounding boxes, then GetScopeBoxOptElems for enclosed
' elements. Batch options live as a GUID-keyed list on the project information element. The
' Distinct functions group elements with matching options so they can be edited together.
Imports System.Windows.Documents
Imports System.Collections.ObjectModel
Imports LotSpec.Revit.Models
Imports LotSpec.Common.Models
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common

Public Module OptionTools

#Region "Option Retrieval"

    ''' <summary>
    ''' Returns the reference plane category elements (OST_CLines) whose DATUM_VOLUME_OF_INTEREST
    ''' parameter holds ScopeBoxId, so only planes tied to that scope box come back. The element id
    ''' rule with FilterNumericEquals matches the id exactly; a scope box with no associated planes
    ''' yields an empty list.
    ''' </summary>
    Public Function GetScopeBoxPlanes(doc As Document, ScopeBoxId As ElementId) As List(Of Element)

        Dim iParamId As BuiltInParameter = BuiltInParameter.DATUM_VOLUME_OF_INTEREST
        Dim pId As ElementId = New ElementId(iParamId)
        Dim pvp As ParameterValueProvider = New ParameterValueProvider(pId)
        Dim fnrv As FilterNumericRuleEvaluator = New FilterNumericEquals()
        Dim r As FilterRule = New FilterElementIdRule(pvp, fnrv, ScopeBoxId)
        Dim f As ElementParameterFilter = New ElementParameterFilter(r)
        Dim col As FilteredElementCollector = New FilteredElementCollector(doc)
        ' OfCategory and WherePasses narrow col itself, so the ToList below enumerates only the
        ' filtered elements.
        col.OfCategory(BuiltInCategory.OST_CLines).WherePasses(f)

        Return col.ToList
    End Function
    ''' <summary>
    ''' Adds to each ScopeBoxOpt.Elems the elements of its views whose in-view bounding box lies
    ''' strictly inside the scope box's stored bounding box in plan, X and Y only. It reads sbo.bb
    ''' and sbo.Views, which GetScopeBoxOptionViews fills, so that call has to come first; a scope
    ''' box with no bb is skipped. Elements are appended to whatever Elems already holds, and an
    ''' element already present by id is not added twice.
    ''' </summary>
    Public Sub GetScopeBoxOptElems(doc As Document, sbos As List(Of ScopeBoxOpt))
        Dim schema As Schema = MySchemas.SolveViewSchema()

        Dim col As FilteredElementCollector = New FilteredElementCollector(doc)
        col.OfClass(GetType(ViewPlan))

        ' Only non-template plan views carrying a valid solve-view entity are searched;
        ' GetScopeBoxOptionViews uses the same view filter, so the views it attaches are the ones
        ' walked here.
        Dim viewplans As List(Of ViewPlan) = (From vp As ViewPlan In col.ToElements Where vp.IsTemplate = False And vp.GetEntity(schema).IsValid).ToList


        For Each vp As ViewPlan In viewplans

            'skip the view if it is not one of the views of the scope boxes
            Dim SkipSb As Boolean = True
            ' A view that belongs to no scope box is skipped before any of its elements are
            ' collected, since none of them could be matched to a scope box.
            For Each sbo As ScopeBoxOpt In sbos
                Dim SbInClosedArea As List(Of View) = (From vTmp As View In sbo.Views Where vTmp.Id = vp.Id).ToList()
                If SbInClosedArea.Count > 0 Then
                    SkipSb = False
                    Exit For
                End If
            Next
            If SkipSb Then
                Continue For
            End If

            ' The collector holds only elements visible in this view, and the bounding boxes below
            ' are taken in the same view.
            Dim col1 As FilteredElementCollector = New FilteredElementCollector(doc, vp.Id)
            col1.WhereElementIsNotElementType()

            For Each elem As Element In col1
                If elem.IsValidObject = False Then Continue For

                ' MEP systems, reference and base points, stacked wall members, cameras and any
                ' element inside a group are excluded, so a group's members never enter a scope
                ' box option one by one.
                If TypeOf elem Is Autodesk.Revit.DB.Mechanical.MechanicalSystem OrElse
                        TypeOf elem Is Autodesk.Revit.DB.Plumbing.PipingSystem OrElse
                        TypeOf elem Is Autodesk.Revit.DB.Electrical.ElectricalSystem OrElse
                        TypeOf elem Is ReferencePoint OrElse
                        TypeOf elem Is BasePoint OrElse
                        (TypeOf elem Is Wall AndAlso TryCast(elem, Wall).IsStackedWallMember) OrElse
                        (elem.Category IsNot Nothing AndAlso elem.Category.Id.IntegerValue = CInt(BuiltInCategory.OST_Cameras)) OrElse
                        elem.GroupId <> ElementId.InvalidElementId Then
                    Continue For
                End If


                ' BoundingBox(vp) can be Nothing for an element with no extents in the view; such
                ' elements are passed over.
                Dim bbElem As BoundingBoxXYZ = elem.BoundingBox(vp)
                If bbElem IsNot Nothing Then
                    For Each sbo As ScopeBoxOpt In sbos
                        If sbo.bb Is Nothing Then Continue For

                        'make sure the view is one of the views of the scope box
                        Dim SbInClosedArea As Integer = (From vTmp As View In sbo.Views Where vTmp.Id = vp.Id).Count()
                        ' The view test is repeated per scope box because the earlier test only
                        ' showed that the view belongs to some scope box, not to this one.
                        If SbInClosedArea < 1 Then Continue For

                        'test that elem is not already added to sbo
                        Dim AlreadyAddedCount As Integer = (From elemTmp In sbo.Elems Where elemTmp.Id = elem.Id).Count
                        If AlreadyAddedCount >= 1 Then Continue For

                        ' Containment is strict on all four sides and ignores Z. Example: scope
                        ' box X 0 to 100, Y 0 to 50; an element spanning X 10 to 20, Y 5 to 8 is
                        ' added, while one spanning X 0 to 20 fails Min.X > 0 and is left out
                        ' although it only touches the edge.
                        If bbElem.Min.X > sbo.bb.Min.X AndAlso
                        bbElem.Max.X < sbo.bb.Max.X AndAlso
                        bbElem.Min.Y > sbo.bb.Min.Y AndAlso
                        bbElem.Max.Y < sbo.bb.Max.Y Then
                            sbo.Elems.Add(elem)
                        End If
                    Next
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Returns one ObjectOpt per non-type element carrying a valid object option entity, searching
    ''' the whole document, or only the elements visible in v when a view is given.
    ''' </summary>
    Public Function GetObjectOptions(doc As Document, Optional v As View = Nothing) As List(Of ObjectOpt)
        Dim schema As Schema = MySchemas.ObjectOptionSchema()

        Dim objOpts As New List(Of ObjectOpt)

        Dim col As FilteredElementCollector
        If v Is Nothing Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If


        col.WhereElementIsNotElementType()
        ' The Where is deferred, so GetEntity runs as the loop enumerates.
        Dim elems As IEnumerable(Of Element) = col.Where(Function(elem) elem.GetEntity(schema).IsValid)
        For Each elem In elems
            objOpts.Add(GetObjectOption(elem))
        Next

        Return objOpts
    End Function

    ''' <summary>
    ''' Wraps elem in an ObjectOpt and copies its stored Rule string; for an element without the
    ''' entity Rule is not assigned here.
    ''' </summary>
    Public Function GetObjectOption(elem As Element) As ObjectOpt
        Dim schema As Schema = MySchemas.ObjectOptionSchema()

        Dim opt As New ObjectOpt
        opt.Elem = elem

        If elem.GetEntity(schema).IsValid Then
            opt.Rule = elem.GetEntity(schema).Get(Of String)("Rule")
        End If

        Return opt
    End Function

    ''' <summary>
    ''' Builds a ScopeBoxOpt for each scope box (OST_VolumeOfInterest) carrying the scope box option
    ''' entity, optionally limited to v. With OptSels given, OnlyTrue keeps scope boxes having at
    ''' least one condition that OptionRule.SolveRule accepts and OnlyFalse keeps those having none;
    ''' OnlyTrue wins if both are set. Without OptSels both flags are ignored and every scope box
    ''' with the entity is returned. Views, bounding box and area are not set here;
    ''' GetScopeBoxOptionViews adds them.
    ''' </summary>
    Public Function GetScopeBoxOptions(doc As Document, Optional v As View = Nothing, Optional OptSels As List(Of OptSel) = Nothing, Optional OnlyTrue As Boolean = False, Optional OnlyFalse As Boolean = False) As List(Of ScopeBoxOpt)

        Dim schema As Schema = MySchemas.ScopeBoxOptionSchema()

        Dim ScopeBoxOpts As New List(Of ScopeBoxOpt)

        Dim col As FilteredElementCollector
        If v Is Nothing Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If

        col.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
        Dim elems As IEnumerable(Of Element) = col.Where(Function(elem As Element) elem.GetEntity(schema).IsValid)
        For Each elem As Element In elems

            Dim opt As New ScopeBoxOpt()
            opt.ScopeBox = elem
            opt.Conditions = New ObservableCollection(Of ScopeBoxOptCond)

            ' Each stored condition entity becomes a ScopeBoxOptCond holding its rule and its four
            ' plane ids resolved to elements through doc.GetElement.
            For Each ent As Entity In elem.GetEntity(schema).Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New ScopeBoxOptCond(opt, "")
                ConditionsObj.Rule = ent.Get(Of String)("Rule")


                Dim refpFrom1Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("FromPlane1")
                Dim refpFrom2Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("FromPlane2")
                Dim refpTo1Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("ToPlane1")
                Dim refpTo2Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("ToPlane2")

                'Set up reference planes for From grid
                ConditionsObj.FromPlane1 = doc.GetElement(refpFrom1Id)
                ConditionsObj.FromPlane2 = doc.GetElement(refpFrom2Id)

                ConditionsObj.ToPlane1 = doc.GetElement(refpTo1Id)
                ConditionsObj.ToPlane2 = doc.GetElement(refpTo2Id)

                ' The From and To points are set only when all four planes resolve and both
                ' intersections exist; if either pair fails neither flag is raised, while the
                ' resolved plane elements stay on the condition. GetScopeBoxOptionForEdit handles
                ' the two pairs separately instead.
                If ConditionsObj.FromPlane1 IsNot Nothing AndAlso
                        ConditionsObj.FromPlane2 IsNot Nothing AndAlso
                    ConditionsObj.ToPlane1 IsNot Nothing AndAlso
                        ConditionsObj.ToPlane2 IsNot Nothing Then
                    ' Each point is the intersection of the lines taken from a pair of reference
                    ' planes, so two planes crossing at a corner give that corner.
                    Dim xyzFrom As XYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ConditionsObj.FromPlane1), ProjectTools.GetLineFromRefPlane(ConditionsObj.FromPlane2))
                    Dim xyzTo As XYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ConditionsObj.ToPlane1), ProjectTools.GetLineFromRefPlane(ConditionsObj.ToPlane2))
                    If xyzFrom IsNot Nothing AndAlso xyzTo IsNot Nothing Then
                        ConditionsObj.FromPlanesSet = True
                        ConditionsObj.ToPlanesSet = True
                        ConditionsObj.xyzFrom = xyzFrom
                        ConditionsObj.xyzTo = xyzTo
                    End If
                End If

                opt.Conditions.Add(ConditionsObj)
            Next

            ' ConditionsFiltered is a deferred query; SolveRule only runs when Count is called in
            ' one of the filtering branches below.
            Dim ConditionsFiltered = From con In opt.Conditions Where OptionRule.SolveRule(OptSels, con.Rule)

            ' Example: a scope box with rules "A" and "B" where only "B" solves true for OptSels
            ' has a filtered count of 1, so OnlyTrue keeps it and OnlyFalse drops it.
            If OnlyTrue AndAlso OptSels IsNot Nothing Then
                'add scope box if there are one or more conditions that apply for the given OptSels
                If ConditionsFiltered.Count > 0 Then ScopeBoxOpts.Add(opt)
            ElseIf OnlyFalse AndAlso OptSels IsNot Nothing Then
                'just get scope boxes that do not apply for given OptSels
                If ConditionsFiltered.Count < 1 Then ScopeBoxOpts.Add(opt)
            Else
                ScopeBoxOpts.Add(opt)
            End If

        Next

        Return ScopeBoxOpts
    End Function
    ''' <summary>
    ''' For every non-template plan view with the solve-view entity, attaches the view to each scope
    ''' box that has a bounding box in that view. The first such bounding box becomes ScopeBoxOpt.bb
    ''' and its plan area becomes Area; later views do not replace them, and GetScopeBoxOptElems
    ''' relies on both. The list is passed ByRef, but the work is done by changing the ScopeBoxOpt
    ''' objects it holds.
    ''' </summary>
    Public Sub GetScopeBoxOptionViews(doc As Document, ByRef ScopeBoxOpts As List(Of ScopeBoxOpt))
        Dim schema As Schema = MySchemas.SolveViewSchema()

        'Get collection of ViewPlans
        Dim col As FilteredElementCollector = New FilteredElementCollector(doc)
        col.OfClass(GetType(ViewPlan))

        Dim viewplans As List(Of ViewPlan) = (From vp As ViewPlan In col.ToElements Where vp.IsTemplate = False And vp.GetEntity(schema).IsValid).ToList
        For Each vp As ViewPlan In viewplans
            Dim count As Integer = 0
            For Each ScopeBoxOpt As ScopeBoxOpt In ScopeBoxOpts

                ' The scope box's bounding box in vp is Nothing when it has no extents in that
                ' view, so such views are not attached to it.
                Dim bb As BoundingBoxXYZ = ScopeBoxOpt.ScopeBox.BoundingBox(vp)
                If bb Is Nothing Then
                    Continue For
                End If

                If ScopeBoxOpt.bb Is Nothing Then
                    ScopeBoxOpt.bb = bb
                End If
                ' Area is taken once, from the X and Y extents only. Example: Min (0, 0) and Max
                ' (30, 40) give 30 × 40 = 1200 square feet, since Revit measures internally in
                ' feet; a nonzero Area is kept.
                If ScopeBoxOpt.Area = 0 Then
                    Dim lngth As Double = bb.Max.X - bb.Min.X
                    Dim wth As Double = bb.Max.Y - bb.Min.Y
                    ScopeBoxOpt.Area = lngth * wth
                End If
                ScopeBoxOpt.Views.Add(vp)
                count = count + 1
            Next
        Next

    End Sub

    ''' <summary>
    ''' Loads one scope box's option for editing, returning Nothing when the element has no scope
    ''' box option entity. Unlike GetScopeBoxOptions, the From and To plane pairs are resolved
    ''' independently: a pair whose lines give no intersection is cleared, while the other pair can
    ''' still be set.
    ''' </summary>
    Public Function GetScopeBoxOptionForEdit(doc As Document, ScopeBoxElem As Element) As ScopeBoxOpt
        Dim schema As Schema = MySchemas.ScopeBoxOptionSchema()

        If ScopeBoxElem.GetEntity(schema).IsValid = False Then Return Nothing

        Dim opt As New ScopeBoxOpt()
        opt.ScopeBox = ScopeBoxElem
        opt.Conditions = New ObservableCollection(Of ScopeBoxOptCond)

        For Each ent As Entity In ScopeBoxElem.GetEntity(schema).Get(Of IList(Of Entity))("Conditions")
            Dim ConditionsObj As New ScopeBoxOptCond(opt, "")
            ConditionsObj.Rule = ent.Get(Of String)("Rule")

            Dim refpFrom1Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("FromPlane1")
            Dim refpFrom2Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("FromPlane2")
            Dim refpTo1Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("ToPlane1")
            Dim refpTo2Id As Autodesk.Revit.DB.ElementId = ent.Get(Of Autodesk.Revit.DB.ElementId)("ToPlane2")

            'Set up reference planes for From grid
            ConditionsObj.FromPlane1 = doc.GetElement(refpFrom1Id)
            ConditionsObj.FromPlane2 = doc.GetElement(refpFrom2Id)

            ' If only one plane of the pair resolves, that plane stays on the condition and
            ' FromPlanesSet is left untouched.
            If ConditionsObj.FromPlane1 IsNot Nothing AndAlso ConditionsObj.FromPlane2 IsNot Nothing Then
                Dim xyzFrom As XYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ConditionsObj.FromPlane1), ProjectTools.GetLineFromRefPlane(ConditionsObj.FromPlane2))
                If xyzFrom IsNot Nothing Then
                    ConditionsObj.FromPlanesSet = True
                    ConditionsObj.xyzFrom = xyzFrom
                Else
                    ConditionsObj.FromPlane1 = Nothing
                    ConditionsObj.FromPlane2 = Nothing
                End If
            End If

            'Set up reference planes for To grid
            ConditionsObj.ToPlane1 = doc.GetElement(refpTo1Id)
            ConditionsObj.ToPlane2 = doc.GetElement(refpTo2Id)

            If ConditionsObj.ToPlane1 IsNot Nothing AndAlso ConditionsObj.ToPlane2 IsNot Nothing Then
                Dim xyzTo As XYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(ConditionsObj.ToPlane1), ProjectTools.GetLineFromRefPlane(ConditionsObj.ToPlane2))
                If xyzTo IsNot Nothing Then
                    ConditionsObj.ToPlanesSet = True
                    ConditionsObj.xyzTo = xyzTo
                Else
                    ConditionsObj.ToPlane1 = Nothing
                    ConditionsObj.ToPlane2 = Nothing
                End If
            End If

            ' When both points exist and match, From and To are the same corner, so the planes are
            ' dropped and both points cleared while both Set flags are raised. The points are
            ' compared by their text form, so two points that format identically count as equal
            ' even if they differ beyond the printed precision.
            If ConditionsObj.xyzFrom IsNot Nothing AndAlso
                ConditionsObj.xyzTo IsNot Nothing AndAlso
                    ConditionsObj.xyzFrom.ToString = ConditionsObj.xyzTo.ToString Then
                ConditionsObj.FromPlane1 = Nothing
                ConditionsObj.FromPlane2 = Nothing
                ConditionsObj.ToPlane1 = Nothing
                ConditionsObj.ToPlane2 = Nothing
                ConditionsObj.FromPlanesSet = True
                ConditionsObj.ToPlanesSet = True
                ConditionsObj.xyzFrom = Nothing
                ConditionsObj.xyzTo = Nothing
            End If


            opt.Conditions.Add(ConditionsObj)
        Next

        Return opt
    End Function

    ''' <summary>
    ''' Returns a TransformOpt for each non-type element, in v when given, carrying the transform
    ''' option entity, skipping those whose entity holds no conditions.
    ''' </summary>
    Public Function GetTransformOptions(doc As Document, Optional v As View = Nothing) As List(Of TransformOpt)
        Dim schema As Schema = MySchemas.TransformOptionSchema()

        Dim TransformOpts As New List(Of TransformOpt)

        Dim col As FilteredElementCollector
        If v Is Nothing Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If

        col.WhereElementIsNotElementType()
        Dim elems As IEnumerable(Of Element) = col.Where(Function(elem) elem.GetEntity(schema).IsValid)
        For Each elem In elems

            Dim opt As TransformOpt = GetTransformOption(doc, elem)
            ' The collector already required a valid entity, so GetTransformOption has created
            ' Conditions and this check only drops entities with an empty list.
            If opt.Conditions.Count > 0 Then
                TransformOpts.Add(opt)
            End If

        Next

        Return TransformOpts
    End Function

    ''' <summary>
    ''' Reads the transform conditions stored on elem; Conditions is created only when the entity is
    ''' valid. Each flag's detail fields are read only when that flag is set, and a Rotate or Mirror
    ''' flag without usable plane ids is switched off here, so callers see a rotation or mirror only
    ''' when its planes were stored.
    ''' </summary>
    Public Function GetTransformOption(doc As Document, elem As Element) As TransformOpt
        Dim schema As Schema = MySchemas.TransformOptionSchema()

        Dim opt As New TransformOpt
        opt.Elem = elem

        If elem.GetEntity(schema).IsValid Then
            Dim ent As Entity = elem.GetEntity(schema)

            opt.Conditions = New ObservableCollection(Of TransformOptCond)

            For Each tent As Entity In ent.Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New TransformOptCond(opt, "")

                ConditionsObj.Rule = tent.Get(Of String)("Rule")

                ConditionsObj.Translate = tent.Get(Of Boolean)("Translate")

                If ConditionsObj.Translate Then
                    ' Offsets are read in inches and rounded to six decimals, the same rounding
                    ' applied on save. Example: a stored 12.3456789 inches reads back as
                    ' 12.345679.
                    ConditionsObj.X = Math.Round(tent.Get(Of Double)("X", UnitTypeId.Inches), 6)
                    ConditionsObj.Y = Math.Round(tent.Get(Of Double)("Y", UnitTypeId.Inches), 6)
                    ConditionsObj.Z = Math.Round(tent.Get(Of Double)("Z", UnitTypeId.Inches), 6)
                End If

                ConditionsObj.Rotate = tent.Get(Of Boolean)("Rotate")
                If ConditionsObj.Rotate Then
                    Dim p1Id As Autodesk.Revit.DB.ElementId = tent.Get(Of Autodesk.Revit.DB.ElementId)("RotatePlane1")
                    Dim p2Id As Autodesk.Revit.DB.ElementId = tent.Get(Of Autodesk.Revit.DB.ElementId)("RotatePlane2")
                    ' Both plane ids must be valid for a rotation; otherwise Rotate is cleared and
                    ' the angle is not read.
                    If p1Id <> ElementId.InvalidElementId AndAlso p2Id <> ElementId.InvalidElementId Then
                        ConditionsObj.RotatePlane1 = doc.GetElement(p1Id)
                        ConditionsObj.RotatePlane2 = doc.GetElement(p2Id)
                        ConditionsObj.RotatePlanesSet = True
                        ' The angle is read in degrees, the unit SaveTransformOption writes it in.
                        ConditionsObj.RotateAngle = tent.Get(Of Double)("RotateAngle", UnitTypeId.Degrees)
                    Else
                        ConditionsObj.Rotate = False
                    End If
                End If

                ConditionsObj.Mirror = tent.Get(Of Boolean)("Mirror")
                If ConditionsObj.Mirror Then
                    Dim pId As Autodesk.Revit.DB.ElementId = tent.Get(Of Autodesk.Revit.DB.ElementId)("MirrorPlane")
                    If pId <> ElementId.InvalidElementId Then
                        ConditionsObj.MirrorPlane = doc.GetElement(pId)
                        ConditionsObj.MirrorPlaneSet = True
                    Else
                        ConditionsObj.Mirror = False
                    End If
                End If

                ConditionsObj.Copy = tent.Get(Of Boolean)("Copy")

                opt.Conditions.Add(ConditionsObj)
            Next
        End If

        Return opt
    End Function

    ''' <summary>
    ''' Returns one PropertyOpt for each non-type element carrying the property option entity (in v
    ''' when given). ExcludeGroups keeps elements outside groups, GroupsOnly those in a group.
    ''' </summary>
    Public Function GetPropertyOptions(doc As Document, mode As PropertyOptionCollectMode, Optional v As View = Nothing) As List(Of PropertyOpt)
        Dim schema As Schema = MySchemas.PropertyOptionSchema()
        Dim col As FilteredElementCollector
        If v Is Nothing Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If

        col.WhereElementIsNotElementType()
        ' The comparison of two Booleans carries both grouping modes: for GroupsOnly it is True =
        ' (element is grouped), and for any mode other than All and GroupsOnly it is False =
        ' (element is grouped), so only ungrouped elements pass.
        Dim elems As IEnumerable(Of Element) = col.Where(Function(elem) elem.GetEntity(schema).IsValid AndAlso
            (mode = PropertyOptionCollectMode.All OrElse (mode = PropertyOptionCollectMode.GroupsOnly) = (elem.GroupId <> ElementId.InvalidElementId)))
        ' Elements are read without loading data, so InitialParameter and the element-id display
        ' text are not filled for these options.
        Return elems.Select(Function(elem) GetPropertyOption(doc, elem)).ToList
    End Function

    ''' <summary>
    ''' Reads the property conditions stored on elem. Stored invalid ids become Nothing so callers
    ''' can test for absence. With GetLoadingData the current parameter and a display text for the
    ''' stored element id are also fetched; otherwise InitialOptValue falls back to the stored
    ''' string.
    ''' </summary>
    Public Function GetPropertyOption(doc As Document, elem As Element,
                                      Optional GetLoadingData As Boolean = False) As PropertyOpt
        Dim schema As Schema = MySchemas.PropertyOptionSchema()

        Dim opt As New PropertyOpt(elem)

        If elem.GetEntity(schema).IsValid Then
            Dim ent As Entity = elem.GetEntity(schema)

            opt.Conditions = New ObservableCollection(Of PropertyOptCond)
            For Each pent As Entity In ent.Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New PropertyOptCond(opt, "")

                ConditionsObj.Rule = pent.Get(Of String)("Rule")
                ConditionsObj.ParameterId = pent.Get(Of Autodesk.Revit.DB.ElementId)("ParameterId")
                If ConditionsObj.ParameterId = ElementId.InvalidElementId Then
                    ConditionsObj.ParameterId = Nothing
                Else
                    If GetLoadingData Then
                        ' The stored parameter id is cast to BuiltInParameter to fetch the
                        ' parameter from elem, whereas the save side looks it up with
                        ' ProjectTools.GetParameterById.
                        ConditionsObj.InitialParameter = elem.Parameter(CType(ConditionsObj.ParameterId.IntegerValue, BuiltInParameter))
                    End If
                End If
                ConditionsObj.ElementId = pent.Get(Of Autodesk.Revit.DB.ElementId)("AsElementId")
                If ConditionsObj.ElementId = ElementId.InvalidElementId Then
                    ConditionsObj.ElementId = Nothing
                Else
                    If GetLoadingData Then
                        Dim tmpElem As Element = doc.GetElement(ConditionsObj.ElementId)
                        Dim tmpElemType As ElementType = TryCast(tmpElem, ElementType)
                        If tmpElemType IsNot Nothing Then
                            ' Element types show as "Family: Type", for example family "Door" with
                            ' type "36x80" gives "Door: 36x80"; other elements show their Name,
                            ' and an id with no element leaves the text empty.
                            ConditionsObj.InitialOptValue = tmpElemType.FamilyName & ": " & tmpElemType.Name
                        ElseIf tmpElem IsNot Nothing Then
                            ConditionsObj.InitialOptValue = tmpElem.Name
                        End If
                    End If
                End If
                ConditionsObj.OptValue = pent.Get(Of String)("AsString")
                ' The stored string is only a fallback: when the element-id text above was found
                ' it is kept, otherwise InitialOptValue takes AsString.
                If String.IsNullOrEmpty(ConditionsObj.InitialOptValue) Then
                    ConditionsObj.InitialOptValue = ConditionsObj.OptValue
                End If


                opt.Conditions.Add(ConditionsObj)
            Next
        End If

        Return opt
    End Function

    ''' <summary>
    ''' Returns a TextOpt for each text note, in v when given, that has the text option entity and
    ''' at least one stored condition.
    ''' </summary>
    Public Function GetTextOptions(doc As Document, Optional v As View = Nothing) As List(Of TextOpt)
        Dim schema As Schema = MySchemas.TextOptionSchema()

        Dim textopts As New List(Of TextOpt)

        Dim col As FilteredElementCollector
        If v Is Nothing Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If

        col.OfCategory(BuiltInCategory.OST_TextNotes)
        Dim elems As IEnumerable(Of Element) = col.Where(Function(elem) elem.GetEntity(schema).IsValid)
        For Each elem In elems
            Dim opt As TextOpt = GetTextOption(doc, elem)
            If opt.Conditions.Count > 0 Then
                textopts.Add(opt)
            End If
        Next

        Return textopts
    End Function

    ''' <summary>
    ''' Reads rule, prefix, text, suffix and the ReplaceText flag of every stored condition into a
    ''' TextOpt, keeping the stored order.
    ''' </summary>
    Public Function GetTextOption(doc As Document, elem As Element) As TextOpt
        Dim schema As Schema = MySchemas.TextOptionSchema()

        Dim opt As New TextOpt(elem)

        If elem.GetEntity(schema).IsValid Then
            Dim ent As Entity = elem.GetEntity(schema)

            opt.Conditions = New ObservableCollection(Of TextOptCond)
            For Each pent As Entity In ent.Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New TextOptCond(opt, "")

                ConditionsObj.Rule = pent.Get(Of String)("Rule")
                ConditionsObj.Prefix = pent.Get(Of String)("Prefix")
                ConditionsObj.Text = pent.Get(Of String)("Text")
                ConditionsObj.Suffix = pent.Get(Of String)("Suffix")
                ConditionsObj.ReplaceText = pent.Get(Of Boolean)("ReplaceText")

                opt.Conditions.Add(ConditionsObj)
            Next
        End If

        Return opt
    End Function

    ''' <summary>
    ''' Walks the document's global parameters in their ordered sequence and returns options only
    ''' for those with at least one stored condition, so the result keeps that order.
    ''' </summary>
    Public Function GetGlobalParameterOptions(doc As Document) As List(Of GlobalParameterOpt)
        Dim schema As Schema = MySchemas.GlobalParameterOptionSchema()

        Dim globalparameteropts As New List(Of GlobalParameterOpt)

        For Each pId As ElementId In GlobalParametersManager.GetGlobalParametersOrdered(doc)
            Dim opt As GlobalParameterOpt = GetGlobalParameterOption(doc, doc.GetElement(pId))
            If opt.Conditions.Count > 0 Then
                globalparameteropts.Add(opt)
            End If
        Next

        Return globalparameteropts
    End Function

    ''' <summary>
    ''' Unlike the other readers, no new Conditions collection is assigned here; stored conditions
    ''' are appended to the one the GlobalParameterOpt already holds, and each value stays a string
    ''' read from ValueAsString.
    ''' </summary>
    Public Function GetGlobalParameterOption(doc As Document, elem As Element) As GlobalParameterOpt
        Dim schema As Schema = MySchemas.GlobalParameterOptionSchema()

        Dim opt As New GlobalParameterOpt(elem)

        If elem.GetEntity(schema).IsValid Then
            Dim ent As Entity = elem.GetEntity(schema)


            For Each pent As Entity In ent.Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New GlobalParameterOptCond(opt, "")

                ConditionsObj.Rule = pent.Get(Of String)("Rule")
                ConditionsObj.OptValue = pent.Get(Of String)("ValueAsString")

                opt.Conditions.Add(ConditionsObj)
            Next
        End If


        Return opt
    End Function

    ''' <summary>
    ''' Batch property options are stored as an "Options" list of entities on the project
    ''' information element; the result keeps that list's order.
    ''' </summary>
    Public Function GetBatchPropertyOptions(doc As Document) As List(Of BatchPropertyOpt)
        Dim bpos As New List(Of BatchPropertyOpt)
        Dim schema As Schema = MySchemas.BatchPropertyOptionsSchema()
        Dim projInfoCol As FilteredElementCollector = New FilteredElementCollector(doc)
        projInfoCol.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim ProjInfoElem As Element = projInfoCol.ElementAtOrDefault(0)

        Dim projInfoEntity As Entity = ProjInfoElem.GetEntity(schema)
        ' Without the batch entity nothing more is read and the empty list is returned.
        If projInfoEntity.IsValid = False Then Return bpos

        For Each oEntBatchPropOpt As Entity In projInfoEntity.Get(Of IList(Of Entity))("Options")
            Dim bpo As BatchPropertyOpt = GetBatchPropertyOption(doc, oEntBatchPropOpt)
            bpos.Add(bpo)
        Next

        Return bpos
    End Function

    ''' <summary>
    ''' Linear search of the stored batch options for the one whose GUID equals _guid; returns
    ''' Nothing when there is no entity or no match, and the first match if a GUID appears twice.
    ''' </summary>
    Public Function GetBatchPropertyOption(doc As Document, _guid As System.Guid) As BatchPropertyOpt

        Dim schema As Schema = MySchemas.BatchPropertyOptionsSchema()
        Dim projInfoCol As FilteredElementCollector = New FilteredElementCollector(doc)
        projInfoCol.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim ProjInfoElem As Element = projInfoCol.ElementAtOrDefault(0)

        Dim projInfoEntity As Entity = ProjInfoElem.GetEntity(schema)
        If projInfoEntity.IsValid = False Then Return Nothing

        For Each oEntBatchPropOpt As Entity In projInfoEntity.Get(Of IList(Of Entity))("Options")
            If oEntBatchPropOpt.Get(Of System.Guid)("GUID") = _guid Then
                Return GetBatchPropertyOption(doc, oEntBatchPropOpt)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns one stored batch option entity into a BatchPropertyOpt: its identity fields, a
    ''' PropertyOpt built from the nested property option entity, and its filters. The caller
    ''' supplies the entity, so this overload does no lookup on the project information element.
    ''' </summary>
    Public Function GetBatchPropertyOption(doc As Document, entBatchPropertyOpt As Entity) As BatchPropertyOpt

        Dim bpo As New BatchPropertyOpt

        bpo.Id = entBatchPropertyOpt.Get(Of System.Guid)("GUID")
        bpo.Name = entBatchPropertyOpt.Get(Of String)("Name")
        bpo.CategoryId = entBatchPropertyOpt.Get(Of Autodesk.Revit.DB.ElementId)("Category")
        bpo.IsDisabled = entBatchPropertyOpt.Get(Of Boolean)("IsDisabled")


        ' The PropertyOpt starts without an element; the first non-type element of the stored
        ' category is attached below, and with none in the document Elem stays Nothing.
        Dim oOptElem As New PropertyOpt(Nothing)

        Dim optElem As Element = Nothing
        Dim optColl As FilteredElementCollector = New FilteredElementCollector(doc)
        Dim optElements = optColl.OfCategoryId(bpo.CategoryId).WhereElementIsNotElementType.ToElements
        If optElements.Count > 0 Then
            oOptElem.Elem = optElements(0)

        End If



        ' When the nested PropertyOption entity is invalid, the PropertyOpt keeps whatever
        ' Conditions it was constructed with.
        Dim oEntProperty As Entity = entBatchPropertyOpt.Get(Of Entity)("PropertyOption")
        If oEntProperty.IsValid = True Then
            Dim entProp As Entity = oEntProperty


            oOptElem.Conditions = New ObservableCollection(Of PropertyOptCond)
            ' Conditions are read as in GetPropertyOption without loading data: invalid ids become
            ' Nothing and an empty InitialOptValue takes the stored string.
            For Each pent As Entity In entProp.Get(Of IList(Of Entity))("Conditions")
                Dim ConditionsObj As New PropertyOptCond(oOptElem, "")

                ConditionsObj.Rule = pent.Get(Of String)("Rule")
                ConditionsObj.ParameterId = pent.Get(Of Autodesk.Revit.DB.ElementId)("ParameterId")
                If ConditionsObj.ParameterId = ElementId.InvalidElementId Then
                    ConditionsObj.ParameterId = Nothing
                End If
                ConditionsObj.ElementId = pent.Get(Of Autodesk.Revit.DB.ElementId)("AsElementId")
                If ConditionsObj.ElementId = ElementId.InvalidElementId Then
                    ConditionsObj.ElementId = Nothing
                End If
                ConditionsObj.OptValue = pent.Get(Of String)("AsString")
                If String.IsNullOrEmpty(ConditionsObj.InitialOptValue) Then
                    ConditionsObj.InitialOptValue = ConditionsObj.OptValue
                End If


                oOptElem.Conditions.Add(ConditionsObj)
            Next
        End If
        bpo.PropertyOpt = oOptElem

        Dim opts As New List(Of BatchPropertyOptFilter)
        Dim filtrs As IList(Of Entity) = entBatchPropertyOpt.Get(Of IList(Of Entity))("Filters")
        ' A stored option without Filters still ends with an empty filter collection, never
        ' Nothing.
        If filtrs IsNot Nothing Then
            For Each entFilter As Entity In filtrs
                Dim filtr As New BatchPropertyOptFilter(bpo)
                ' IsLoading is True for the whole time this filter's conditions are built and is
                ' cleared only after the filter has been added to the list.
                filtr.IsLoading = True

                filtr.Conditions = New ObservableCollection(Of BatchPropertyOptFilterCond)

                For Each condEnt As Entity In entFilter.Get(Of IList(Of Entity))("Conditions")
                    Dim cond As New BatchPropertyOptFilterCond(filtr)
                    cond.ParameterId = condEnt.Get(Of Autodesk.Revit.DB.ElementId)("ParameterId")
                    cond.IsEqual = condEnt.Get(Of Boolean)("IsEqual")
                    ' Invalid ids become Nothing, the same convention the property conditions use.
                    If cond.ParameterId = ElementId.InvalidElementId Then
                        cond.ParameterId = Nothing
                    End If
                    cond.ElementId = condEnt.Get(Of Autodesk.Revit.DB.ElementId)("AsElementId")
                    If cond.ElementId = ElementId.InvalidElementId Then
                        cond.ElementId = Nothing
                    End If
                    cond.OptValue = condEnt.Get(Of String)("AsString")
                    If String.IsNullOrEmpty(cond.InitialOptValue) Then
                        cond.InitialOptValue = cond.OptValue
                    End If

                    filtr.Conditions.Add(cond)
                Next

                opts.Add(filtr)
                filtr.IsLoading = False
            Next
        End If
        ' The collection is created only after every filter is complete, from the finished list.
        bpo.Filters = New ObservableCollection(Of BatchPropertyOptFilter)(opts)

        Return bpo
    End Function

#End Region

#Region "Option Save"

    ''' <summary>
    ''' Replaces elem's object option with one holding opt.Rule trimmed; an empty or Nothing rule
    ''' leaves the element with no entity, which is how a rule is cleared. Any exception becomes
    ''' ErrorMsg, and the uncommitted transaction is rolled back when the Using block disposes it.
    ''' </summary>
    Public Sub SaveObjectOption(doc As Document, opt As ObjectOpt, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Object Option")
                trans.Start()

                Dim schema As Schema = MySchemas.ObjectOptionSchema()

                'First delete whatever entity exists
                If opt.Elem.GetEntity(schema).IsValid Then
                    opt.Elem.DeleteEntity(schema)
                End If

                'Now recreate if rule is not empty
                If Not String.IsNullOrEmpty(opt.Rule) Then
                    Dim ent As New Entity(schema)

                    ent.Set(Of String)("Rule", opt.Rule.Trim)

                    opt.Elem.SetEntity(ent)

                End If

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Saves opt's property conditions on opt.Elem. Only the first condition's rule is checked:
    ''' with no conditions or an empty first rule the entity stays deleted; later conditions are
    ''' saved without that check.
    ''' </summary>
    Public Sub SavePropertyOption(doc As Document, opt As PropertyOpt, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Property Option")
                trans.Start()

                Dim schema As Schema = MySchemas.PropertyOptionSchema()
                Dim condschema As Schema = MySchemas.PropertyOptionConditionSchema()

                'First delete whatever entity exists
                If opt.Elem.GetEntity(schema).IsValid Then
                    opt.Elem.DeleteEntity(schema)
                End If
                ' Example: conditions with rules "" and "B" leave the element with no entity at
                ' all, even though the second rule is set.
                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then

                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        Dim cond As New Entity(condschema)
                        cond.Set(Of String)("Rule", con.Rule.Trim)

                        cond.Set(Of ElementId)("ParameterId", con.ParameterId)
                        ' ParameterId is turned back into a BuiltInParameter, or else found among the
                        ' element's parameters. The parameter's storage type decides whether the
                        ' value goes to AsElementId or AsString. Only one of the two fields is
                        ' written.
                        Dim tp As Parameter = ProjectTools.GetParameterById(opt.Elem, con.ParameterId.IntegerValue)
                        If tp.StorageType = StorageType.ElementId Then
                            cond.Set(Of ElementId)("AsElementId", con.ElementId)
                        Else
                            cond.Set(Of String)("AsString", con.OptValue)
                        End If
                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(schema)
                    ' The condition entities are stored as a list field of one parent entity, the
                    ' layout GetPropertyOption reads back.
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    opt.Elem.SetEntity(ent)

                End If

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the property save, every condition is written with no rule check and the entity is
    ''' stored even when Conditions is empty; GetTextOptions then leaves such a note out because its
    ''' list has no conditions.
    ''' </summary>
    Public Sub SaveTextOption(doc As Document, opt As TextOpt, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Text Option")
                trans.Start()

                Dim schema As Schema = MySchemas.TextOptionSchema()
                Dim condschema As Schema = MySchemas.TextOptionConditionSchema()

                'First delete whatever entity exists
                If opt.Elem.GetEntity(schema).IsValid Then
                    opt.Elem.DeleteEntity(schema)
                End If

                Dim conds As New List(Of Entity)
                For Each con In opt.Conditions
                    Dim cond As New Entity(condschema)
                    cond.Set(Of String)("Rule", con.Rule.Trim)

                    cond.Set(Of String)("Prefix", con.Prefix)
                    cond.Set(Of String)("Text", con.Text)
                    cond.Set(Of String)("Suffix", con.Suffix)
                    cond.Set(Of Boolean)("ReplaceText", con.ReplaceText)

                    conds.Add(New Entity(cond))
                Next

                'This entity holds all of the condition entities
                Dim ent As New Entity(schema)
                ent.Set(Of IList(Of Entity))("Conditions", conds)

                opt.Elem.SetEntity(ent)

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes each transform condition. Offsets are rounded on the model as well as in storage,
    ''' turning Rotate off clears its planes, flag and angle on the model, and Mirror without a
    ''' valid plane clears the mirror plane. Plane elements are stored by id only while still valid.
    ''' </summary>
    Public Sub SaveTransformOption(doc As Document, opt As TransformOpt, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Transform Option")
                trans.Start()

                Dim schema As Schema = MySchemas.TransformOptionSchema()
                Dim condschema As Schema = MySchemas.TransformOptionConditionSchema()

                'First delete whatever entity exists
                If opt.Elem.GetEntity(schema).IsValid Then
                    opt.Elem.DeleteEntity(schema)
                End If

                Dim conds As New List(Of Entity)
                For Each con In opt.Conditions
                    Dim cond As New Entity(condschema)
                    cond.Set(Of String)("Rule", con.Rule.Trim)

                    cond.Set(Of Boolean)("Translate", con.Translate)
                    If con.Translate Then
                        ' Example: an X of 1.23456789 becomes 1.234568 both on con and in storage,
                        ' written in inches.
                        con.X = Math.Round(con.X, 6)
                        con.Y = Math.Round(con.Y, 6)
                        con.Z = Math.Round(con.Z, 6)
                        cond.Set(Of Double)("X", con.X, UnitTypeId.Inches)
                        cond.Set(Of Double)("Y", con.Y, UnitTypeId.Inches)
                        cond.Set(Of Double)("Z", con.Z, UnitTypeId.Inches)
                    End If

                    cond.Set(Of Boolean)("Rotate", con.Rotate)
                    If con.Rotate Then
                        ' When Rotate is on but a plane is missing or deleted, its id is not
                        ' written; GetTransformOption only restores Rotate when both stored ids
                        ' are valid.
                        If con.RotatePlane1 IsNot Nothing AndAlso con.RotatePlane1.IsValidObject Then _
                        cond.Set(Of ElementId)("RotatePlane1", con.RotatePlane1.Id)
                        If con.RotatePlane2 IsNot Nothing AndAlso con.RotatePlane2.IsValidObject Then _
                        cond.Set(Of ElementId)("RotatePlane2", con.RotatePlane2.Id)
                        cond.Set(Of Double)("RotateAngle", con.RotateAngle, UnitTypeId.Degrees)
                    Else
                        con.RotatePlane1 = Nothing
                        con.RotatePlane2 = Nothing
                        con.RotatePlanesSet = False
                        con.RotateAngle = 0
                    End If

                    ' The Mirror flag is written as given even when no plane is stored; on
                    ' reading, GetTransformOption keeps Mirror only with a valid MirrorPlane id.
                    cond.Set(Of Boolean)("Mirror", con.Mirror)
                    If con.Mirror AndAlso con.MirrorPlane IsNot Nothing AndAlso con.MirrorPlane.IsValidObject Then
                        cond.Set(Of ElementId)("MirrorPlane", con.MirrorPlane.Id)
                    Else
                        con.MirrorPlane = Nothing
                        con.MirrorPlaneSet = False
                    End If

                    cond.Set(Of Boolean)("Copy", con.Copy)
                    conds.Add(New Entity(cond))
                Next

                Dim ent As New Entity(schema)
                ent.Set(Of IList(Of Entity))("Conditions", conds)

                opt.Elem.SetEntity(ent)

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Saves the scope box's conditions and renames the scope box after them. Only the first rule
    ''' is checked; with no conditions or an empty first rule the entity is removed and the name is
    ''' left as it was. Each plane is stored only if its element is still valid.
    ''' </summary>
    Public Sub SaveScopeBoxOption(doc As Document, opt As ScopeBoxOpt, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Scope Box Option")
                trans.Start()

                'First delete whatever entity exists
                If opt.ScopeBox.GetEntity(MySchemas.ScopeBoxOptionSchema()).IsValid Then
                    opt.ScopeBox.DeleteEntity(MySchemas.ScopeBoxOptionSchema())
                End If

                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then
                    Dim opnname As String = ""
                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        ' The name joins the trimmed rules with " OR ": rules "A" and "B  " give
                        ' "A OR B".
                        If String.IsNullOrEmpty(opnname) Then
                            opnname = con.Rule.Trim
                        Else
                            opnname = opnname & " OR " & con.Rule.Trim
                        End If

                        Dim cond As New Entity(MySchemas.ScopeBoxOptionConditionSchema())
                        cond.Set(Of String)("Rule", con.Rule.Trim)
                        If con.FromPlane1 IsNot Nothing AndAlso con.FromPlane1.IsValidObject Then _
                            cond.Set(Of ElementId)("FromPlane1", con.FromPlane1.Id)
                        If con.FromPlane2 IsNot Nothing AndAlso con.FromPlane2.IsValidObject Then _
                            cond.Set(Of ElementId)("FromPlane2", con.FromPlane2.Id)
                        If con.ToPlane1 IsNot Nothing AndAlso con.ToPlane1.IsValidObject Then _
                            cond.Set(Of ElementId)("ToPlane1", con.ToPlane1.Id)
                        If con.ToPlane2 IsNot Nothing AndAlso con.ToPlane2.IsValidObject Then _
                            cond.Set(Of ElementId)("ToPlane2", con.ToPlane2.Id)

                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(MySchemas.ScopeBoxOptionSchema())
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    opt.ScopeBox.SetEntity(ent)


                    '''''''''''''''''''
                    'set a unique name on the scope box
                    ''''''''''''''''''
                    Dim scopeBoxCol As FilteredElementCollector = New FilteredElementCollector(doc)
                    ' OfCategory narrows scopeBoxCol itself, so the query below runs over scope
                    ' boxes only; scopeBoxElements holds the same set as a list.
                    Dim scopeBoxElements = scopeBoxCol.OfCategory(BuiltInCategory.OST_VolumeOfInterest).ToElements()
                    Dim i As Integer = 0
                    ' Tries the plain name, then " (1)", " (2)" and so on until no other scope box
                    ' has it. The scope box itself is excluded by id, so saving again keeps its
                    ' current name. Example: if another scope box is already "A OR B", this one
                    ' becomes "A OR B (1)". The loop ends because there are finitely many scope
                    ' boxes and each pass tries a new suffix.
                    While True
                        Dim opname As String = opnname
                        If i > 0 Then opname = opnname & " (" & i & ")"
                        Dim tmpElemColl = From tmpScopeBox In scopeBoxCol
                                          Where tmpScopeBox.Id.IntegerValue <> opt.ScopeBox.Id.IntegerValue AndAlso
                                              tmpScopeBox.Name = opname
                        If tmpElemColl.Count < 1 Then
                            'opname is a unique name so set the parameter to opname and break out of the while loop
                            opt.ScopeBox.Parameter(BuiltInParameter.VOLUME_OF_INTEREST_NAME).Set(opname)
                            Exit While
                        End If
                        i = i + 1
                    End While
                    '''''''''''''''''''''
                End If

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Saves exterior opening auto-dimension conditions: view id, the four side flags, the DimLeft,
    ''' DimRight and DimCenter flags and the trimmed rule. Any nonzero number of conditions is
    ''' written with no rule check; zero conditions leave the entity deleted.
    ''' </summary>
    Public Sub SaveExtOpeningAutoDim(doc As Document, opt As ExtOpeningAutoDim, ByRef ErrorMsg As String)
        Try
            Using trans As New Transaction(doc, "Save Exterior Opening Auto Dim")
                trans.Start()

                Dim schema As Schema = MySchemas.ExtOpeningAutoDimSchema()
                Dim condschema As Schema = MySchemas.ExtOpeningAutoDimConditionSchema()

                'First delete whatever entity exists
                If opt.Elem.GetEntity(schema).IsValid Then
                    opt.Elem.DeleteEntity(schema)
                End If

                If opt.Conditions.Count > 0 Then
                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        Dim cond As New Entity(condschema)
                        cond.Set(Of ElementId)("View", con.ViewId)
                        cond.Set(Of Boolean)("IsFront", con.IsFront)
                        cond.Set(Of Boolean)("IsBack", con.IsBack)
                        cond.Set(Of Boolean)("IsLeft", con.IsLeft)
                        cond.Set(Of Boolean)("IsRight", con.IsRight)
                        cond.Set(Of Boolean)("DimLeft", con.DimLeft)
                        cond.Set(Of Boolean)("DimRight", con.DimRight)
                        cond.Set(Of Boolean)("DimCenter", con.DimCenter)
                        cond.Set(Of String)("Rule", con.Rule.Trim)

                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(schema)
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    opt.Elem.SetEntity(ent)
                End If

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole workset option list on the project information element each time. Models
    ''' with an empty rule are dropped, and if none have a rule, no entity remains. Errors are
    ''' reported through ErrorMsg.
    ''' </summary>
    Public Sub SaveWorksetOptions(doc As Document, WorksetModels As List(Of WorksetModel), ByRef ErrorMsg As String)
        Try

            Dim schema As Schema = MySchemas.WorksetOptionsSchema()
            Dim oschema2 As Schema = MySchemas.WorksetOptionSchema

            Using trans As New Transaction(doc, "Save Workset Options")
                trans.Start()


                Dim projInfoCol As FilteredElementCollector = New FilteredElementCollector(doc)
                projInfoCol.OfCategory(BuiltInCategory.OST_ProjectInformation)
                Dim ProjInfoElem As ProjectInfo = CType(projInfoCol.ElementAtOrDefault(0), ProjectInfo)

                If ProjInfoElem.GetEntity(schema).IsValid = True Then
                    ProjInfoElem.DeleteEntity(schema)
                End If


                ' The query is deferred, so Count and the For Each below each run the filter over
                ' WorksetModels.
                Dim oWorksetModelsWithRules = From wsm As WorksetModel In WorksetModels Where Not String.IsNullOrEmpty(wsm.Rule)
                If oWorksetModelsWithRules.Count > 0 Then
                    Dim OptionEntities As IList(Of Entity) = New List(Of Entity)
                    For Each oWorksetModel As WorksetModel In oWorksetModelsWithRules
                        Dim oentOpt As New Entity(oschema2)
                        ' The workset is stored by its integer id, and the rule is stored as
                        ' given, without the Trim the other savers apply.
                        oentOpt.Set(Of Integer)("WorksetId", oWorksetModel.Workset.Id.IntegerValue)
                        oentOpt.Set(Of String)("Rule", oWorksetModel.Rule)
                        OptionEntities.Add(New Entity(oentOpt))

                    Next
                    'This entity holds all of the options
                    Dim ent As New Entity(schema)
                    ent.Set(Of IList(Of Entity))("Options", OptionEntities)

                    ProjInfoElem.SetEntity(ent)
                End If

                trans.Commit()
            End Using

        Catch ex As Exception
            ErrorMsg = "**ERROR**: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Applies one object rule to every element in opt.Elems within a single transaction, such as
    ''' the groups built by GetDistinctObjectOptions. There is no Try here, so an exception reaches
    ''' the caller and the uncommitted transaction is rolled back on disposal, leaving every element
    ''' unchanged.
    ''' </summary>
    Public Sub SaveObjectOptions(doc As Document, opt As ObjectOpt)
        Using trans As New Transaction(doc, "Save Object Option")
            trans.Start()

            Dim schema As Schema = MySchemas.ObjectOptionSchema()

            'First delete whatever entity exists
            For Each elem In opt.Elems
                If elem.GetEntity(schema).IsValid Then
                    elem.DeleteEntity(schema)
                End If

                'Now recreate if rule is not empty
                If Not String.IsNullOrEmpty(opt.Rule) Then
                    Dim ent As New Entity(schema)

                    ent.Set(Of String)("Rule", opt.Rule.Trim)
                    elem.SetEntity(ent)
                End If
            Next

            trans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the same property conditions to every element in opt.Elems in one transaction,
    ''' deleting each element's entity first. The value field follows the selected property:
    ''' ElementId storage stores AsElementId, enumerated values store the chosen enum value as text,
    ''' Yes/No stores "1" or "0", and anything else stores OptValue.
    ''' </summary>
    Public Sub SavePropertyOptions(doc As Document, opt As PropertyOpt)
        Using trans As New Transaction(doc, "Save Property Option")
            trans.Start()

            Dim schema As Schema = MySchemas.PropertyOptionSchema()
            Dim condschema As Schema = MySchemas.PropertyOptionConditionSchema()

            'First delete whatever entity exists
            For Each elem In opt.Elems
                If elem.GetEntity(schema).IsValid Then
                    elem.DeleteEntity(schema)
                End If


                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then

                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        Dim cond As New Entity(condschema)
                        cond.Set(Of String)("Rule", con.Rule.Trim)

                        cond.Set(Of ElementId)("ParameterId", con.ParameterId)
                        If con.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                            cond.Set(Of ElementId)("AsElementId", con.ElementId)
                        ElseIf con.SelProperty.EnumValues.Count > 0 Then
                            cond.Set(Of String)("AsString", con.SelEnumValue.Value.ToString)
                        ElseIf con.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                            ' Convert.ToInt32 turns True into 1 and False into 0, so a checked
                            ' Yes/No is stored as "1".
                            cond.Set(Of String)("AsString", Convert.ToInt32(con.YesNoValue).ToString)
                        Else
                            cond.Set(Of String)("AsString", con.OptValue)

                        End If
                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(schema)
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    elem.SetEntity(ent)
                End If

            Next


            trans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Text counterpart for every element in opt.Elems; unlike SaveTextOption, nothing is written
    ''' when there are no conditions or the first rule is empty.
    ''' </summary>
    Public Sub SaveTextOptions(doc As Document, opt As TextOpt)
        Using trans As New Transaction(doc, "Save Text Option")
            trans.Start()

            Dim schema As Schema = MySchemas.TextOptionSchema()
            Dim condschema As Schema = MySchemas.TextOptionConditionSchema()

            'First delete whatever entity exists
            For Each elem In opt.Elems
                If elem.GetEntity(schema).IsValid Then
                    elem.DeleteEntity(schema)
                End If

                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then

                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        Dim cond As New Entity(condschema)
                        cond.Set(Of String)("Rule", con.Rule.Trim)

                        cond.Set(Of String)("Prefix", con.Prefix)
                        cond.Set(Of String)("Text", con.Text)
                        cond.Set(Of String)("Suffix", con.Suffix)
                        cond.Set(Of Boolean)("ReplaceText", con.ReplaceText)

                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(schema)
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    elem.SetEntity(ent)
                End If
            Next

            trans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Transform counterpart for every element in opt.Elems; the rounding and clearing of model
    ''' values on con repeat for each element but change nothing after the first, since rounding an
    ''' already rounded value gives the same value.
    ''' </summary>
    Public Sub SaveTransformOptions(doc As Document, opt As TransformOpt)
        Using trans As New Transaction(doc, "Save Transform Option")
            trans.Start()

            Dim schema As Schema = MySchemas.TransformOptionSchema()
            Dim condschema As Schema = MySchemas.TransformOptionConditionSchema()

            'First delete whatever entity exists
            For Each elem In opt.Elems
                If elem.GetEntity(schema).IsValid Then
                    elem.DeleteEntity(schema)
                End If

                If opt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(opt.Conditions(0).Rule) Then

                    Dim conds As New List(Of Entity)
                    For Each con In opt.Conditions
                        Dim cond As New Entity(condschema)
                        cond.Set(Of String)("Rule", con.Rule.Trim)

                        cond.Set(Of Boolean)("Translate", con.Translate)
                        If con.Translate Then
                            con.X = Math.Round(con.X, 6)
                            con.Y = Math.Round(con.Y, 6)
                            con.Z = Math.Round(con.Z, 6)
                            cond.Set(Of Double)("X", con.X, UnitTypeId.Inches)
                            cond.Set(Of Double)("Y", con.Y, UnitTypeId.Inches)
                            cond.Set(Of Double)("Z", con.Z, UnitTypeId.Inches)
                        End If

                        cond.Set(Of Boolean)("Rotate", con.Rotate)
                        If con.Rotate Then
                            If con.RotatePlane1 IsNot Nothing AndAlso con.RotatePlane1.IsValidObject Then _
                                cond.Set(Of ElementId)("RotatePlane1", con.RotatePlane1.Id)
                            If con.RotatePlane2 IsNot Nothing AndAlso con.RotatePlane2.IsValidObject Then _
                                cond.Set(Of ElementId)("RotatePlane2", con.RotatePlane2.Id)
                            cond.Set(Of Double)("RotateAngle", con.RotateAngle, UnitTypeId.Degrees)
                        Else
                            con.RotatePlane1 = Nothing
                            con.RotatePlane2 = Nothing
                            con.RotatePlanesSet = False
                            con.RotateAngle = 0
                        End If

                        cond.Set(Of Boolean)("Mirror", con.Mirror)
                        If con.Mirror AndAlso con.MirrorPlane IsNot Nothing AndAlso con.MirrorPlane.IsValidObject Then
                            cond.Set(Of ElementId)("MirrorPlane", con.MirrorPlane.Id)
                        Else
                            con.MirrorPlane = Nothing
                            con.MirrorPlaneSet = False
                        End If

                        cond.Set(Of Boolean)("Copy", con.Copy)
                        conds.Add(New Entity(cond))
                    Next

                    'This entity holds all of the condition entities
                    Dim ent As New Entity(schema)
                    ent.Set(Of IList(Of Entity))("Conditions", conds)

                    elem.SetEntity(ent)
                End If
            Next

            trans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Stores every condition's rule and value string on the global parameter with no rule check;
    ''' an entity is written even with no conditions, which GetGlobalParameterOptions then skips.
    ''' </summary>
    Public Sub SaveGlobalParameterOption(doc As Document, opt As GlobalParameterOpt)
        Using trans As New Transaction(doc, "Save Global Parameter Option")
            trans.Start()

            Dim schema As Schema = MySchemas.GlobalParameterOptionSchema()
            Dim condschema As Schema = MySchemas.GlobalParameterOptionConditionSchema()

            'First delete whatever entity exists
            If opt.Elem.GetEntity(schema).IsValid Then
                opt.Elem.DeleteEntity(schema)
            End If


            Dim conds As New List(Of Entity)
            For Each con In opt.Conditions
                Dim cond As New Entity(condschema)
                cond.Set(Of String)("Rule", con.Rule.Trim)
                cond.Set(Of String)("ValueAsString", con.OptValue)

                conds.Add(New Entity(cond))
            Next

            'This entity holds all of the condition entities
            Dim ent As New Entity(schema)
            ent.Set(Of IList(Of Entity))("Conditions", conds)

            opt.Elem.SetEntity(ent)

            trans.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Appends bpo as a new entry to the batch option list on the project information element,
    ''' creating the list entity if absent. It opens no transaction, so it must run while the caller
    ''' has one open. No check is made for an entry with the same GUID, so adding a bpo twice stores
    ''' two entries.
    ''' </summary>
    Public Sub AddBatchPropertyOption(doc As Document, bpo As BatchPropertyOpt)

        Dim projInfoCol As FilteredElementCollector = New FilteredElementCollector(doc)
        projInfoCol.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim ProjInfoElem As Element = projInfoCol.ElementAtOrDefault(0)

        Dim schema As Schema = MySchemas.BatchPropertyOptionsSchema()
        Dim schema2 As Schema = MySchemas.BatchPropertyOptionSchema()
        Dim schema3 As Schema = MySchemas.PropertyOptionSchema()
        Dim schema3a As Schema = MySchemas.PropertyOptionConditionSchema()

        Dim schema4 As Schema = MySchemas.BatchPropertyOptionFilterSchema()
        Dim schema5 As Schema = MySchemas.BatchPropertyOptionFilterConditionSchema()

        Dim entProjInfo As Entity
        Dim entOptsList As IList(Of Entity)
        ' An existing list is extended in place; otherwise a fresh entity and empty list are
        ' started.
        entProjInfo = ProjInfoElem.GetEntity(schema)
        If entProjInfo.IsValid = True Then
            entOptsList = entProjInfo.Get(Of IList(Of Entity))("Options")
        Else
            entProjInfo = New Entity(schema)
            entOptsList = New List(Of Entity)
        End If

        Dim entOpt As New Entity(schema2)

        Dim entOptionsCommon As New Entity(schema3)
        Dim condLst As IList(Of Entity) = New List(Of Entity)
        For Each ocond In bpo.PropertyOpt.Conditions
            Dim cond As New Entity(schema3a)
            cond.Set(Of String)("Rule", ocond.Rule.Trim)

            cond.Set(Of ElementId)("ParameterId", ocond.ParameterId)
            ' Same value-field choice as SavePropertyOptions: element id, enum value text, "1" or
            ' "0" for Yes/No, or OptValue.
            If ocond.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                cond.Set(Of ElementId)("AsElementId", ocond.ElementId)
            ElseIf ocond.SelProperty.EnumValues.Count > 0 Then
                cond.Set(Of String)("AsString", ocond.SelEnumValue.Value.ToString)
            ElseIf ocond.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                cond.Set(Of String)("AsString", Convert.ToInt32(ocond.YesNoValue).ToString)
            Else
                cond.Set(Of String)("AsString", ocond.OptValue)

            End If
            condLst.Add(New Entity(cond))
        Next
        entOptionsCommon.Set(Of IList(Of Entity))("Conditions", condLst)
        entOpt.Set(Of System.Guid)("GUID", bpo.Id)
        entOpt.Set(Of String)("Name", bpo.Name)
        ' The category comes from bpo.PropertyOpt.Elem, so that element has to be set;
        ' GetBatchPropertyOption later uses this category to pick a sample element.
        entOpt.Set(Of ElementId)("Category", bpo.PropertyOpt.Elem.Category.Id)
        entOpt.Set(Of Boolean)("IsDisabled", bpo.IsDisabled)
        entOpt.Set(Of Entity)("PropertyOption", entOptionsCommon)

        Dim filtrsList As IList(Of Entity) = New List(Of Entity)
        For Each fnten As BatchPropertyOptFilter In bpo.Filters
            ' Filters without conditions are not stored, so they are gone after a save and reload.
            If fnten.Conditions.Count < 1 Then Continue For

            Dim entFilter As New Entity(schema4)

            Dim efconds As IList(Of Entity) = New List(Of Entity)
            For Each ffcond In fnten.Conditions
                Dim efcond As New Entity(schema5)
                ' Filter conditions keep the IsEqual flag along with the parameter and value.
                efcond.Set(Of ElementId)("ParameterId", ffcond.ParameterId)
                efcond.Set(Of Boolean)("IsEqual", ffcond.IsEqual)
                If ffcond.SelProperty.Parameter.StorageType = StorageType.ElementId Then
                    efcond.Set(Of ElementId)("AsElementId", ffcond.ElementId)
                ElseIf ffcond.SelProperty.EnumValues.Count > 0 Then
                    efcond.Set(Of String)("AsString", ffcond.SelEnumValue.Value.ToString)
                ElseIf ffcond.SelProperty.Parameter.Definition.GetDataType = SpecTypeId.Boolean.YesNo Then
                    efcond.Set(Of String)("AsString", Convert.ToInt32(ffcond.YesNoValue).ToString)
                Else
                    efcond.Set(Of String)("AsString", ffcond.OptValue)

                End If
                efconds.Add(efcond)
            Next

            entFilter.Set(Of IList(Of Entity))("Conditions", efconds)

            filtrsList.Add(entFilter)
        Next

        entOpt.Set(Of IList(Of Entity))("Filters", filtrsList)


        entOptsList.Add(entOpt)
        entProjInfo.Set(Of IList(Of Entity))("Options", entOptsList)


        ' The whole list entity is written back, replacing the previous entity on the element with
        ' the extended list.
        ProjInfoElem.SetEntity(entProjInfo)

    End Sub

    ''' <summary>
    ''' Removes the first stored batch option whose GUID matches bpo.Id, deleting the whole entity
    ''' when it was the last one. With PurgeExceptions the GUID is also removed from the exclude and
    ''' include lists on every non-type element. Like AddBatchPropertyOption, it needs an open
    ''' transaction from the caller.
    ''' </summary>
    Public Sub DeleteBatchPropertyOption(doc As Document, bpo As BatchPropertyOpt, Optional PurgeExceptions As Boolean = False)
        Dim projInfoCol As FilteredElementCollector = New FilteredElementCollector(doc)
        projInfoCol.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim ProjInfoElem As Element = projInfoCol.ElementAtOrDefault(0)

        Dim schema As Schema = MySchemas.BatchPropertyOptionsSchema()
        Dim entProjInfo As Entity
        Dim entOptsList As IList(Of Entity)

        entProjInfo = ProjInfoElem.GetEntity(schema)
        If entProjInfo.IsValid = True Then
            entOptsList = entProjInfo.Get(Of IList(Of Entity))("Options")
            If entOptsList IsNot Nothing Then
                Dim el As Entity = Nothing
                For Each entOpt As Entity In entOptsList

                    ' Each stored entry is fully rebuilt through GetBatchPropertyOption just to
                    ' read its GUID, which includes a collector run over its category.
                    If GetBatchPropertyOption(doc, entOpt).Id = bpo.Id Then
                        el = entOpt
                        Exit For
                    End If
                Next
                If el IsNot Nothing Then
                    ' After removal the list is written back, or the entity deleted when empty, so
                    ' no empty Options list is left on the element.
                    entOptsList.Remove(el)

                    If entOptsList.Count > 0 Then
                        entProjInfo.Set(Of IList(Of Entity))("Options", entOptsList)
                        ProjInfoElem.SetEntity(entProjInfo)
                    Else
                        ProjInfoElem.DeleteEntity(schema)
                    End If
                End If


            End If

        End If

        If PurgeExceptions Then
            Dim excSchema As Schema = MySchemas.ExcludeBatchOptionsSchema()
            Dim incSchema As Schema = MySchemas.IncludeBatchOptionsSchema()

            'Catch exclusions
            Dim allExclusionsCol As New FilteredElementCollector(doc)
            allExclusionsCol.WhereElementIsNotElementType()

            ' Every non-type element in the document is visited, so this pass covers the whole
            ' model.
            For Each elem As Element In allExclusionsCol.ToElements
                RemoveException(elem, bpo.Id, excSchema)
                RemoveException(elem, bpo.Id, incSchema)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Removes guid from the GUIDS list of elem's entity for schem; when the list is left empty the
    ''' entity is deleted, otherwise the shortened list is written back. Elements without the
    ''' entity, or whose list lacks guid, are left as they are.
    ''' </summary>
    Public Sub RemoveException(elem As Element, guid As System.Guid, schem As Schema)
        Dim ent As Entity = elem.GetEntity(schem)
        If ent.IsValid Then
            Dim opts As IList(Of System.Guid) = ent.Get(Of IList(Of System.Guid))("GUIDS")
            Dim t As System.Guid
            ' Only the first occurrence is removed; further copies of the same guid stay in the
            ' list.
            For Each o In opts
                If o = guid Then
                    t = o
                    Exit For
                End If
            Next
            If t <> Nothing Then
                opts.Remove(t)
                If opts.Count < 1 Then
                    elem.DeleteEntity(schem)
                Else
                    ent.Set(Of IList(Of System.Guid))("GUIDS", opts)
                    elem.SetEntity(ent)
                End If

            End If
        End If
    End Sub

#End Region

#Region "Distinct Options"
    ''' <summary>
    ''' Groups elements by object option: each element's option is compared through FindDuplicate
    ''' with the entries found so far; on a match the element joins that entry's Elems, otherwise
    ''' the new option becomes an entry holding the element. Each element ends up in exactly one
    ''' entry, and entries keep the order of first appearance.
    ''' </summary>
    Public Function GetDistinctObjectOptions(_elems As List(Of Element)) As List(Of ObjectOpt)

        Dim distinctObjectOpts As New List(Of ObjectOpt)

        For Each elem In _elems
            Dim oneObjectOpt As ObjectOpt = GetObjectOption(elem)

            Dim objOpt As ObjectOpt = oneObjectOpt.FindDuplicate(distinctObjectOpts, Nothing, Nothing)
            If objOpt Is Nothing Then
                oneObjectOpt.Elems.Add(elem)
                distinctObjectOpts.Add(oneObjectOpt)
            Else
                objOpt.Elems.Add(elem)
            End If

        Next

        Return distinctObjectOpts
    End Function

    ''' <summary>
    ''' Same grouping for property options, read with GetLoadingData so each entry carries the
    ''' initial parameter and display values of the element that created it.
    ''' </summary>
    Public Function GetDistinctPropertyOptions(doc As Document, _elems As List(Of Element)) As List(Of PropertyOpt)

        Dim distinctPropertyOpts As New List(Of PropertyOpt)

        For Each elem In _elems
            Dim onePropertyOpt As PropertyOpt = GetPropertyOption(doc, elem, True)

            Dim propOpt As PropertyOpt = onePropertyOpt.FindDuplicate(distinctPropertyOpts, Nothing, Nothing)
            If propOpt Is Nothing Then
                onePropertyOpt.Elems.Add(elem)
                distinctPropertyOpts.Add(onePropertyOpt)
            Else
                propOpt.Elems.Add(elem)
            End If

        Next

        Return distinctPropertyOpts
    End Function

    ''' <summary>
    ''' Same grouping for transform options, read through GetTransformOption.
    ''' </summary>
    Public Function GetDistinctTransformOptions(doc As Document, _elems As List(Of Element)) As List(Of TransformOpt)

        Dim distinctTransformOpts As New List(Of TransformOpt)

        For Each elem In _elems
            Dim oneTransformOpt As TransformOpt = GetTransformOption(doc, elem)

            Dim txformOpt As TransformOpt = oneTransformOpt.FindDuplicate(distinctTransformOpts, Nothing, Nothing)
            If txformOpt Is Nothing Then
                oneTransformOpt.Elems.Add(elem)
                distinctTransformOpts.Add(oneTransformOpt)
            Else
                txformOpt.Elems.Add(elem)
            End If

        Next

        Return distinctTransformOpts
    End Function

    ''' <summary>
    ''' Same grouping for exterior opening auto-dimension data, read through
    ''' AutoDimTools.GetExtOpeningAutoDim.
    ''' </summary>
    Public Function GetDistinctExtOpeningAutoDims(doc As Document, _elems As List(Of Element)) As List(Of ExtOpeningAutoDim)

        Dim distinctExtOpeningAutoDims As New List(Of ExtOpeningAutoDim)

        For Each elem In _elems
            Dim oneExtOpeningAutoDim As ExtOpeningAutoDim = AutoDimTools.GetExtOpeningAutoDim(doc, elem)

            Dim txformOpt As ExtOpeningAutoDim = oneExtOpeningAutoDim.FindDuplicate(distinctExtOpeningAutoDims, Nothing, Nothing)
            If txformOpt Is Nothing Then
                oneExtOpeningAutoDim.Elems.Add(elem)
                distinctExtOpeningAutoDims.Add(oneExtOpeningAutoDim)
            Else
                txformOpt.Elems.Add(elem)
            End If

        Next

        Return distinctExtOpeningAutoDims
    End Function

    ''' <summary>
    ''' Same grouping for text options; an entry's Elems is what SaveTextOptions walks to write one
    ''' edit to each grouped element.
    ''' </summary>
    Public Function GetDistinctTextOptions(doc As Document, _elems As List(Of Element)) As List(Of TextOpt)

        Dim distinctTextOpts As New List(Of TextOpt)

        For Each elem In _elems
            Dim oneTextOpt As TextOpt = GetTextOption(doc, elem)

            Dim txtOpt As TextOpt = oneTextOpt.FindDuplicate(distinctTextOpts, Nothing, Nothing)
            If txtOpt Is Nothing Then
                oneTextOpt.Elems.Add(elem)
                distinctTextOpts.Add(oneTextOpt)
            Else
                txtOpt.Elems.Add(elem)
            End If
        Next
        Return distinctTextOpts
    End Function

#End Region


End Module
