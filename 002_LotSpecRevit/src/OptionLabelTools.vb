Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common.Models
Imports LotSpec.Common.LotSpecXml

Public Module OptionLabelTools


    ''' <summary>
    ''' Removes every kind of label this module creates, one schema at a time. Passing a view limits
    ''' the removal to that view. A transaction must be open.
    ''' </summary>
    Public Sub DeleteAllOptionLabels(ByVal doc As Document, Optional v As View = Nothing)

        DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.IntAutoDimWallOverrideLabelSchema, v)
        DeleteOptionLabels(doc, MySchemas.IntAutoDimLineLabelsSchema, v)

    End Sub

    Public Sub DeleteOptionLabels(ByVal doc As Document, ByVal schem As Schema, Optional v As View = Nothing)

        Dim col As FilteredElementCollector
        ' With no view, every labelled element in the document is found. With a view, only the
        ' elements visible in that view are found.
        If IsNothing(v) Then
            col = New FilteredElementCollector(doc)
        Else
            col = New FilteredElementCollector(doc, v.Id)
        End If
        col.WhereElementIsNotElementType()
        Dim elems As IEnumerable(Of Autodesk.Revit.DB.Element)
        ' Labels made in this module carry an empty Entity of their schema, and that entity alone
        ' is what marks them. Any other non-type element holding an entity of the same schema
        ' matches as well.
        elems = col.Where(Function(elem) elem.GetEntity(schem).IsValid)

        ' The ids are copied out first so that the lazy query has finished enumerating before
        ' Delete changes the document.
        Dim ids As ICollection(Of ElementId) = New List(Of ElementId)
        For Each elem In elems
            ids.Add(elem.Id)
        Next

        ' doc.Delete changes the model, so the caller must have a transaction open. When no
        ' element matches, the call is skipped.
        If ids.Count > 0 Then
            doc.Delete(ids)
        End If

    End Sub

    ''' <summary>
    ''' Tells whether two elements are close enough to share one label. Each element is reduced to
    ''' one point. In plan views that point is the box centre, or the max corner for large boxes,
    ''' with Z set to 0; in other views it is always the 3D centre. The size test still uses the
    ''' full 3D diagonal. Example: in plan, a box from (0,0,0) to (1,1,10) has a diagonal of about
    ''' 10.1. With CenterLabelMaxObjectExtents at 5 its point is (1,1,0), even though it is only 1
    ''' by 1 in plan.
    ''' </summary>
    Public Function GroupInPlaceOptionLabels(ByVal doc As Document, ByVal ps As ProjectSettings, ByVal e1 As Element, ByVal e2 As Element) As Boolean

        ' determine if the midpoint and/or corners are within the group extents.


        Dim bb1 As BoundingBoxXYZ = e1.BoundingBox(doc.ActiveView)
        Dim bb2 As BoundingBoxXYZ = e2.BoundingBox(doc.ActiveView)

        Dim pc1 As XYZ
        Dim pc2 As XYZ
        If TypeOf (doc.ActiveView) Is ViewPlan Then
            ' we are looking at a plan view, so compare X and Y
            If bb1.Min.DistanceTo(bb1.Max) < ps.CenterLabelMaxObjectExtents Then
                pc1 = New XYZ((bb1.Min.X + bb1.Max.X) / 2, (bb1.Min.Y + bb1.Max.Y) / 2, 0)
            Else
                pc1 = New XYZ(bb1.Max.X, bb1.Max.Y, 0)
            End If
            If bb2.Min.DistanceTo(bb2.Max) < ps.CenterLabelMaxObjectExtents Then
                pc2 = New XYZ((bb2.Min.X + bb2.Max.X) / 2, (bb2.Min.Y + bb2.Max.Y) / 2, 0)
            Else
                pc2 = New XYZ(bb2.Max.X, bb2.Max.Y, 0)
            End If
        Else
            ' we are looking at an elevation(s) or section(s), so compare X, Y, and Z
            pc1 = New XYZ((bb1.Min.X + bb1.Max.X) / 2, (bb1.Min.Y + bb1.Max.Y) / 2, (bb1.Min.Z + bb1.Max.Z) / 2)
            pc2 = New XYZ((bb2.Min.X + bb2.Max.X) / 2, (bb2.Min.Y + bb2.Max.Y) / 2, (bb2.Min.Z + bb2.Max.Z) / 2)
        End If

        ' The test is strict, so elements exactly GroupLabelsMaxObjectDistance apart are not
        ' grouped.
        If pc1.DistanceTo(pc2) < ps.GroupLabelsMaxObjectDistance Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the labels of every kind in the active view. Each Add routine deletes only its own
    ''' schema's labels in that view before creating new ones. The scope box routine runs only in
    ''' plan views, so existing scope box labels in other views are left in place. This writes to
    ''' the document, so a transaction must be open.
    ''' </summary>
    Public Sub AddAllOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        AddAllObjectOptionLabels(doc, ErrorsOnly)
        AddAllPropertyOptionLabels(doc, ErrorsOnly)
        AddAllTextOptionLabels(doc, ErrorsOnly)
        AddAllTransformOptionLabels(doc, ErrorsOnly)

        AddAllExtOpeningAutoDimLabels(doc, ErrorsOnly)
        AddAllIntAutoDimWallOverrideLabels(doc, ErrorsOnly)
        AddAllIntAutoDimLineLabels(doc, ErrorsOnly)

        ' scope boxes only apply to plans
        If TypeOf (doc.ActiveView) Is ViewPlan Then
            AddAllScopeBoxOptionLabels(doc, ErrorsOnly)
        End If

    End Sub

    ''' <summary>
    ''' Collects the object options in the active view and merges equivalent ones, so that each
    ''' group gets one label with a leader to every element. The existing labels are deleted only
    ''' after collection, so if collection fails the old labels stay. With ErrorsOnly, only options
    ''' whose rule fails ValidRule are kept.
    ''' </summary>
    Public Sub AddAllObjectOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim ObjectOpts As New List(Of Models.ObjectOpt)
        For Each oo In OptionTools.GetObjectOptions(doc, doc.ActiveView)
            Dim e1 As Element = oo.Elem
            Dim o1 As Models.ObjectOpt = OptionTools.GetObjectOption(e1)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                ' see if the o1 rule contains an invalid giud, family name, parameter name or value
                Dim r As New OptRule(xml, o1.Rule)
                ' ValidRule returns Nothing for a valid rule. Any RulePart it returns marks the
                ' rule as invalid.
                Dim err As RulePart = r.ValidRule(xml)
                If IsNothing(err) Then
                    ' this o1 rule has no errors, so don't add it
                    Continue For
                End If
            End If

            ' this o1 rule has errors, so add it
            Dim o2 As Models.ObjectOpt = o1.FindDuplicate(ObjectOpts, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                ObjectOpts.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, doc.ActiveView)

        ' create the option labels
        AddObjectOptionLabels(doc, ObjectOpts)

    End Sub

    ''' <summary>
    ''' An option counts as an error when any condition's rule is invalid or its ParameterId is
    ''' Nothing. It also counts when the parameter is not found on the element, or when an
    ''' element-id parameter has no target id. The first failing condition ends the check.
    ''' </summary>
    Public Sub AddAllPropertyOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim PropertyOpts As New List(Of Models.PropertyOpt)
        For Each po In OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, doc.ActiveView)
            Dim e1 As Element = po.Elem
            Dim o1 As Models.PropertyOpt = OptionTools.GetPropertyOption(doc, e1, False)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                ' see if the o1 rule contains an invalid giud, family name, parameter name or value
                Dim HasErrors As Boolean = False
                ' An option with no conditions has no errors, so it is skipped when ErrorsOnly is
                ' set.
                For Each pc In o1.Conditions
                    Dim r As New OptRule(xml, pc.Rule)
                    Dim err As RulePart = r.ValidRule(xml)
                    If Not IsNothing(err) OrElse IsNothing(pc.ParameterId) Then
                        ' mark this option as having errors
                        HasErrors = True
                        Exit For

                    Else
                        ' we have a valid rule and parameter id
                        ' so we need to chaek the oeparameter itself as well
                        Dim p As Parameter = ProjectTools.GetParameterById(o1.Elem, pc.ParameterId.IntegerValue)
                        If IsNothing(p) Then
                            HasErrors = True
                            Exit For
                        End If

                        If p.StorageType = StorageType.ElementId Then
                            ' this option parameter is an element ID, so we need to check the option value
                            ' if the option value is missing, then this option refers to a family and/or type that doesn't exist
                            If IsNothing(pc.ElementId) OrElse pc.ElementId = ElementId.InvalidElementId Then
                                ' the family type is missing, so mark this option as having errors
                                HasErrors = True
                                Exit For
                            End If
                        End If
                    End If

                Next

                If Not HasErrors Then
                    ' this option rule has no errors, so don't add it
                    Continue For
                End If
            End If

            ' this option rule has errors, so add it
            Dim o2 As Models.PropertyOpt = o1.FindDuplicate(PropertyOpts, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                PropertyOpts.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, doc.ActiveView)

        ' create the option labels
        AddPropertyOptionLabels(doc, PropertyOpts)

    End Sub

    Public Sub AddAllTextOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim TextOpts As New List(Of Models.TextOpt)
        For Each po In OptionTools.GetTextOptions(doc, doc.ActiveView)
            Dim e1 As Element = po.Elem
            Dim o1 As Models.TextOpt = OptionTools.GetTextOption(doc, e1)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                ' see if the o1 rule contains an invalid giud, family name, parameter name or value
                Dim HasErrors As Boolean = False
                ' Only rule validity is checked here; the prefix, text and suffix values are not
                ' checked.
                For Each pc In o1.Conditions
                    Dim r As New OptRule(xml, pc.Rule)
                    Dim err As RulePart = r.ValidRule(xml)
                    If Not IsNothing(err) Then
                        ' mark this option as having errors
                        HasErrors = True
                        Exit For

                    End If

                Next

                If Not HasErrors Then
                    ' this option rule has no errors, so don't add it
                    Continue For
                End If
            End If

            ' this option rule has errors, so add it
            Dim o2 As Models.TextOpt = o1.FindDuplicate(TextOpts, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                TextOpts.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, doc.ActiveView)

        ' create the option labels
        AddTextOptionLabels(doc, TextOpts)

    End Sub

    Public Sub AddAllTransformOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim TransformOpts As New List(Of Models.TransformOpt)
        For Each po In OptionTools.GetTransformOptions(doc, doc.ActiveView)
            Dim e1 As Element = po.Elem
            Dim o1 As Models.TransformOpt = OptionTools.GetTransformOption(doc, e1)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                ' see if the o1 rule contains an invalid giud, family name, parameter name or value
                Dim HasErrors As Boolean = False
                For Each pc In o1.Conditions
                    Dim r As New OptRule(xml, pc.Rule)
                    Dim err As RulePart = r.ValidRule(xml)
                    If Not IsNothing(err) Then
                        ' mark this option as having errors
                        HasErrors = True
                        Exit For

                    End If

                Next

                If Not HasErrors Then
                    ' this option rule has no errors, so don't add it
                    Continue For
                End If
            End If

            ' this option rule has errors, so add it
            Dim o2 As Models.TransformOpt = o1.FindDuplicate(TransformOpts, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                TransformOpts.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)

        ' create the option labels
        AddTransformOptionLabels(doc, TransformOpts)

    End Sub

    ''' <summary>
    ''' Scope box options are not merged, so each scope box gets its own labels.
    ''' </summary>
    Public Sub AddAllScopeBoxOptionLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim AllScopeBoxOpts As List(Of Models.ScopeBoxOpt) = OptionTools.GetScopeBoxOptions(doc, doc.ActiveView, Nothing, False, False)

        Dim ScopeBoxOpts As New List(Of Models.ScopeBoxOpt)
        If ErrorsOnly Then
            For Each sbo In AllScopeBoxOpts
                ' this add loop is being called only to add option labels which contain errors
                ' see if the sbo rules contain an invalid giud, family name, parameter name or value
                Dim HasErrors As Boolean = False
                For Each pc In sbo.Conditions
                    Dim r As New OptRule(xml, pc.Rule)
                    Dim err As RulePart = r.ValidRule(xml)
                    If Not IsNothing(err) Then
                        ' mark this option as having errors
                        HasErrors = True
                        Exit For

                    End If

                Next

                If HasErrors Then
                    ' this option rule has errors, so add it
                    ScopeBoxOpts.Add(sbo)
                End If
            Next
        Else
            ' This shares the same list instance that GetScopeBoxOptions returned.
            ScopeBoxOpts = AllScopeBoxOpts
        End If

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, doc.ActiveView)

        ' create the option labels
        AddScopeBoxOptionLabels(doc, ScopeBoxOpts)

    End Sub

    Public Sub AddAllExtOpeningAutoDimLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim ExtOpeningAutoDims As New List(Of Models.ExtOpeningAutoDim)
        For Each po In AutoDimTools.GetExtOpeningAutoDims(doc, doc.ActiveView)
            Dim e1 As Element = po.Elem
            Dim o1 As Models.ExtOpeningAutoDim = AutoDimTools.GetExtOpeningAutoDim(doc, e1)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                ' see if the o1 rule contains an invalid giud, family name, parameter name or value
                Dim HasErrors As Boolean = False
                For Each pc In o1.Conditions
                    Dim r As New OptRule(xml, pc.Rule)
                    Dim err As RulePart = r.ValidRule(xml)
                    If Not IsNothing(err) Then
                        ' mark this option as having errors
                        HasErrors = True
                        Exit For

                    End If

                Next

                If Not HasErrors Then
                    ' this option rule has no errors, so don't add it
                    Continue For
                End If
            End If

            ' this option rule has errors, so add it
            Dim o2 As Models.ExtOpeningAutoDim = o1.FindDuplicate(ExtOpeningAutoDims, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                ExtOpeningAutoDims.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, doc.ActiveView)

        ' create the option labels
        AddExtOpeningAutoDimLabels(doc, ExtOpeningAutoDims)

    End Sub

    Public Sub AddAllIntAutoDimWallOverrideLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = LotSpec.Common.LotSpecXml.GetProjectSettings(xml)

        Dim Opts As New List(Of Models.IntAutoDimWallOverride)
        For Each po In AutoDimTools.GetIntAutoDimWallOverrides(doc, doc.ActiveView)
            Dim e1 As Element = po.Elem
            Dim o1 As Models.IntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(e1)
            If ErrorsOnly Then
                ' this add loop is being called only to add option labels which contain errors
                Dim HasErrors As Boolean = False
                ' we dont get errors in rules here because these are schedule filters unlike the other option labels
                ' so we cant use the a rule to check for errors

                If Not HasErrors Then
                    ' this option rule has no errors, so don't add it
                    Continue For
                End If
            End If
            ' this option rule has errors, so add it
            Dim o2 As Models.IntAutoDimWallOverride = o1.FindDuplicate(Opts, doc, ps)
            If IsNothing(o2) Then
                ' o1 is not a duplicate, so add it
                o1.Elems.Add(e1)
                Opts.Add(o1)
            Else
                ' o1 is a duplicate, so add e1 to it
                o2.Elems.Add(e1)

            End If
        Next

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.IntAutoDimWallOverrideLabelSchema, doc.ActiveView)

        ' create the option labels
        AddIntAutoDimWallOverrideLabels(doc, Opts)

    End Sub

    ''' <summary>
    ''' ErrorsOnly does not filter this kind. Every interior auto-dimension line returned for the
    ''' active view is labelled.
    ''' </summary>
    Public Sub AddAllIntAutoDimLineLabels(ByVal doc As Document, Optional ErrorsOnly As Boolean = False)

        ' delete all of the existing object option labels before adding new ones
        DeleteOptionLabels(doc, MySchemas.IntAutoDimLineLabelsSchema, doc.ActiveView)

        ' create the option labels
        AddIntAutoDimLineLabels(doc, AutoDimTools.GetIntAutoDimLines(doc, doc.ActiveView))

    End Sub

    ''' <summary>
    ''' Each option gets one note reading "Keep If &lt;rule&gt;". Options with an empty Rule get no
    ''' label.
    ''' </summary>
    Public Sub AddObjectOptionLabels(ByVal doc As Document, ByVal ObjectOpts As List(Of Models.ObjectOpt))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.ObjectOptionLabelSchema

        ' these vars are used to convert an angle into a vector
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        ' Only a Nothing setting falls back to the document's default text note type.
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        For Each oo As Models.ObjectOpt In ObjectOpts
            If String.IsNullOrEmpty(oo.Rule) Then
                ' this is a required field
                Continue For
            End If

            Dim txt As String = "Keep If " & oo.Rule
            AddInPlaceOptionLabels(doc, ps, oo, txt, OptLabelTextTypeId, schem)

        Next

    End Sub

    Public Sub AddTransformOptionLabels(ByVal doc As Document, ByVal TransformOpts As List(Of Models.TransformOpt))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.TransformOptionLabelSchema

        ' these vars are used to convert an angle into a vector for placement
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        ' Each condition adds a block starting "If <rule> Then", followed by one line for each
        ' action that applies. Translate appears when any of X, Y or Z is non-zero. Rotate appears
        ' only when Rotate is set and the angle is non-zero. A condition with no actions still
        ' shows its If line.
        For Each oo As Models.TransformOpt In TransformOpts
            Dim txt As String = ""
            For Each opc In oo.Conditions
                ' check for valid rule, original values and alternate/computed values
                Dim HasT As Boolean = False
                Dim HasR As Boolean = False
                If String.IsNullOrEmpty(opc.Rule) Then
                    ' this is a required field
                    Continue For
                End If
                If Not String.IsNullOrEmpty(txt) Then
                    ' this is not the first condition, so start a new line
                    txt = txt & vbCrLf
                End If
                txt = txt & "If " & opc.Rule & " Then"
                If opc.X <> 0 OrElse opc.Y <> 0 OrElse opc.Z <> 0 Then
                    txt = txt & vbCrLf & Chr(149) & " Translate " & opc.X & ", " & opc.Y & ", " & opc.Z
                    HasT = True
                End If
                If opc.Rotate AndAlso opc.RotateAngle <> 0 Then
                    txt = txt & vbCrLf & Chr(149) & " Rotate " & opc.RotateAngle & Chr(176)
                    HasR = True
                End If
                If opc.Mirror Then

                    txt = txt & vbCrLf & Chr(149) & " Mirror"
                End If
                If opc.Copy Then

                    txt = txt & vbCrLf & Chr(149) & " Copy"
                End If

            Next
            If String.IsNullOrEmpty(txt) Then
                ' there are no values
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, oo, txt, OptLabelTextTypeId, schem)

        Next

    End Sub

    Public Sub AddPropertyOptionLabels(ByVal doc As Document, ByVal PropertyOpts As List(Of Models.PropertyOpt))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.PropertyOptionLabelSchema

        ' these vars are used to convert an angle into a vector for placement
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        For Each oo As Models.PropertyOpt In PropertyOpts
            Dim txt As String = ""
            For Each opc In oo.Conditions
                If String.IsNullOrEmpty(opc.Rule) Then
                    ' this is a required field
                    Continue For
                End If
                If Not String.IsNullOrEmpty(txt) Then
                    ' this is not the first condition, so start a new line
                    txt = txt & vbCrLf
                End If
                txt = txt & "If " & opc.Rule & " Then"
                If Not IsNothing(opc.ParameterId) AndAlso opc.ParameterId <> ElementId.InvalidElementId Then
                    Dim p As Parameter = ProjectTools.GetParameterById(oo.Elem, opc.ParameterId.IntegerValue)
                    If Not IsNothing(p) Then
                        txt = txt & vbCrLf & p.Definition.Name & " = "
                        If p.StorageType = StorageType.ElementId Then
                            ' this option value is an element id, so we need to find the element and get its name
                            If Not IsNothing(opc.ElementId) AndAlso opc.ElementId <> ElementId.InvalidElementId Then
                                Dim e = doc.GetElement(opc.ElementId)
                                Dim et = TryCast(e, ElementType)
                                If Not IsNothing(et) Then
                                    txt = txt & et.FamilyName & ": " & et.Name
                                ElseIf Not IsNothing(e) Then
                                    txt = txt & e.Name
                                Else
                                    txt = txt & "**MISSING TARGET FAMILY OR TYPE**"
                                End If
                            Else
                                ' the element id is missing, so this opion refers to a family and or type that doesn't exist.
                                txt = txt & " **MISSING TARGET FAMILY OR TYPE**"
                            End If

                        Else
                            ' this is a normal Paremeter, so the target value is stored in the rule as text that can be used directly
                            txt = txt & opc.OptValue
                        End If
                    Else
                        txt = txt & " **MISSING TARGET PROPERTY**"
                    End If
                Else
                    txt = txt & " **MISSING TARGET PROPERTY**"
                End If

            Next

            If String.IsNullOrEmpty(txt) Then
                ' there are no values
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, oo, txt, OptLabelTextTypeId, schem)

        Next

    End Sub

    Public Sub AddTextOptionLabels(ByVal doc As Document, ByVal TextOpts As List(Of Models.TextOpt))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.TextOptionLabelSchema

        ' these vars are used to convert an angle into a vector for placement
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        For Each oo As Models.TextOpt In TextOpts
            Dim txt As String = ""
            For Each opc In oo.Conditions
                If String.IsNullOrEmpty(opc.Rule) Then
                    ' this is a required field
                    Continue For
                End If
                ' Conditions are separated by a line reading OR, unlike the other label kinds,
                ' which only start a new line.
                If Not String.IsNullOrEmpty(txt) Then
                    ' this is not the first condition, so add an Or
                    txt = txt & vbCrLf & "OR" & vbCrLf
                End If
                txt = txt & "If " & opc.Rule & " Then"
                If Not String.IsNullOrEmpty(opc.Prefix) Then
                    txt = txt & vbCrLf & Chr(149) & " Prefix = " & opc.Prefix
                End If
                If opc.ReplaceText Then
                    ' The replacement text is shown whenever ReplaceText is set, even when Text is
                    ' empty.
                    txt = txt & vbCrLf & Chr(149) & " Text = " & opc.Text
                End If

                If Not String.IsNullOrEmpty(opc.Suffix) Then
                    txt = txt & vbCrLf & Chr(149) & " Suffix = " & opc.Suffix
                End If
            Next

            If String.IsNullOrEmpty(txt) Then
                ' there are no values
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, oo, txt, OptLabelTextTypeId, schem)

        Next

    End Sub

    ''' <summary>
    ''' Creates one text note for the option and one straight leader for each element in opt.Elems.
    ''' Every element needs a bounding box in the active view. This writes to the document, so a
    ''' transaction must be open.
    ''' </summary>
    Public Sub AddInPlaceOptionLabels(ByVal doc As Document, ByVal ps As ProjectSettings, ByVal opt As Models.ObjectOptBase, ByVal txt As String, ByVal OptLabelTextTypeId As ElementId, ByVal schem As Schema)


        ' Get the overall bounding box and center point in the ActiveView of this OptionsBase
        If opt.Elems.Count < 1 Then
            ' this should have been aded earlier, but adding just in case
            opt.Elems.Add(opt.Elem)
        End If
        ' The union box starts from the first element's box and grows to cover every element.
        ' Visiting the first element again in the loop does not change it.
        Dim bb As BoundingBoxXYZ = opt.Elems.Item(0).BoundingBox(doc.ActiveView)
        Dim Xmin As Double = bb.Min.X
        Dim Ymin As Double = bb.Min.Y
        Dim Zmin As Double = bb.Min.Z
        Dim Xmax As Double = bb.Max.X
        Dim Ymax As Double = bb.Max.Y
        Dim Zmax As Double = bb.Max.Z
        For Each elem In opt.Elems
            Dim bb2 As BoundingBoxXYZ = elem.BoundingBox(doc.ActiveView)
            If bb2.Min.X < Xmin Then Xmin = bb2.Min.X
            If bb2.Min.Y < Ymin Then Ymin = bb2.Min.Y
            If bb2.Min.Z < Zmin Then Zmin = bb2.Min.Z
            If bb2.Max.X > Xmax Then Xmax = bb2.Max.X
            If bb2.Max.Y > Ymax Then Ymax = bb2.Max.Y
            If bb2.Max.Z > Zmax Then Zmax = bb2.Max.Z
        Next
        bb.Min = New XYZ(Xmin, Ymin, Zmin)
        bb.Max = New XYZ(Xmax, Ymax, Zmax)

        ' we need to add a TextNote, so get the center point in order to place the leader end for this note
        ' also place the textnote outside the objects a little offset from the outer corner
        Dim pc1 As XYZ
        ' Example with CenterLabelMaxObjectExtents at 5: one element with a box from (0,0,0) to
        ' (2,1,4) has a diagonal of about 4.58. The note then goes at its centre shifted by 3 in X
        ' and Y, which is (4, 3.5, 2). A larger box, or more than one element, puts the note at
        ' (Xmax+3, Ymax+3) with Z at the box's mid height. The 3 is in Revit internal units
        ' (feet).
        If opt.Elems.Count = 1 AndAlso bb.Min.DistanceTo(bb.Max) < ps.CenterLabelMaxObjectExtents Then
            ' one object with small extents, so place the optionlabel at the center
            pc1 = New XYZ((bb.Min.X + bb.Max.X) / 2 + 3, (bb.Min.Y + bb.Max.Y) / 2 + 3, (bb.Min.Z + bb.Max.Z) / 2)
        Else
            ' this is a group and/or object with extents
            pc1 = New XYZ(bb.Max.X + 3, bb.Max.Y + 3, (bb.Min.Z + bb.Max.Z) / 2)
        End If

        Dim tnt As TextNote = TextNote.Create(doc, doc.ActiveView.Id, pc1, txt, OptLabelTextTypeId)
        tnt.SetEntity(New Entity(schem))
        For Each elem In opt.Elems
            ' add a leader to the textnote for each element.
            ' the location of the end of each leader will be at the center of the bounding box if the element
            ' is small or at the outer corner if the element has extents.
            Dim bb2 As BoundingBoxXYZ = elem.BoundingBox(doc.ActiveView)
            Dim pc2 As XYZ
            ' Each leader uses the element's own box, not the union. Within a group, a small
            ' element is pointed at its centre and a large one at its max X/Y corner at mid
            ' height.
            If bb2.Min.DistanceTo(bb2.Max) < ps.CenterLabelMaxObjectExtents Then
                ' the object is small, so point to its center
                pc2 = New XYZ((bb2.Min.X + bb2.Max.X) / 2, (bb2.Min.Y + bb2.Max.Y) / 2, (bb2.Min.Z + bb2.Max.Z) / 2)
            Else
                ' the object has extents, so point to its outer corner
                pc2 = New XYZ(bb2.Max.X, bb2.Max.Y, (bb2.Min.Z + bb2.Max.Z) / 2)
            End If
            Dim leader As Leader = tnt.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L)
            leader.End = pc2
        Next


    End Sub

    Public Sub AddScopeBoxOptionLabels(ByVal doc As Document, ByVal ScopeBoxOpts As List(Of Models.ScopeBoxOpt))

        Dim ScopeBoxOptionLabelSchema As Schema = MySchemas.ScopeBoxOptionLabelSchema
        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If
        Dim gs As GraphicsStyle = Nothing
        Dim OptionLabelLineStyleId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema)
        If Not IsNothing(OptionLabelLineStyleId) Then
            ' gs stays Nothing when there is no line style setting, and the arcs then keep their
            ' default line style.
            gs = DirectCast(doc.GetElement(OptionLabelLineStyleId), GraphicsStyle)

        End If

        Dim ActiveView As View = doc.ActiveView
        For Each sbo As Models.ScopeBoxOpt In ScopeBoxOpts
            ' get the bounding box of the scope box on this view
            Dim bb2 As BoundingBoxXYZ = sbo.ScopeBox.BoundingBox(ActiveView)
            Dim rl As String = ""
            For Each sboc In sbo.Conditions
                ' IsValidObject is False once a plane has been deleted from the model. A condition
                ' is drawn as an arc only when all four planes still exist; otherwise its rule
                ' goes into the note under the scope box.
                If Not IsNothing(sboc.FromPlane1) AndAlso sboc.FromPlane1.IsValidObject AndAlso
                   Not IsNothing(sboc.FromPlane2) AndAlso sboc.FromPlane2.IsValidObject AndAlso
                   Not IsNothing(sboc.ToPlane1) AndAlso sboc.ToPlane1.IsValidObject AndAlso
                   Not IsNothing(sboc.ToPlane2) AndAlso sboc.ToPlane2.IsValidObject Then

                    ' this ScopeBoxOptionCondition has planes, so check for MoveFrom and MoveTo
                    Dim FromPoint As XYZ = sboc.xyzFrom
                    Dim ToPoint As XYZ = sboc.xyzTo
                    If Not IsNothing(FromPoint) AndAlso
                       Not IsNothing(ToPoint) AndAlso
                       FromPoint.ToString <> ToPoint.ToString Then

                        Dim IsIncluded As Boolean = True
                        Dim IsTop As Boolean = False
                        Dim IsBottom As Boolean = False
                        Dim IsLeft As Boolean = False
                        Dim IsRight As Boolean = False

                        ' figure out if the scope box is closer to the top, bottom, left or right of ScopeBoxOptionCondition segment
                        If bb2.Max.Y - FromPoint.Y < FromPoint.Y - bb2.Min.Y Then
                            'Closer to Top
                            IsTop = True
                        Else
                            IsBottom = True
                        End If
                        If bb2.Max.X - FromPoint.X < FromPoint.X - bb2.Min.X Then
                            'Closer to Right
                            IsRight = True
                        Else
                            IsLeft = True
                        End If

                        Dim xDiff As Double = ToPoint.X - FromPoint.X
                        Dim yDiff As Double = ToPoint.Y - FromPoint.Y

                        Dim LineLength As Double = Math.Sqrt(xDiff * xDiff + yDiff * yDiff)
                        Dim AngleRadians As Double = Math.Atan2(ToPoint.Y - FromPoint.Y, ToPoint.X - FromPoint.X)
                        Dim AngleDegrees As Double = AngleRadians * 180 / Math.PI
                        ' Atan2 returns -180 to 180 degrees and Abs drops the sign. A segment
                        ' heading down-right at -30 degrees is therefore treated the same as one
                        ' heading up-right at 30 degrees.
                        AngleDegrees = Math.Round(Math.Abs(AngleDegrees))
                        ' Each direction band names the side of the scope box the bulge should
                        ' point away from. Setting IsIncluded to False negates both offsets below,
                        ' which flips the arc to the other side of the segment.
                        If AngleDegrees <= 45 Or (AngleDegrees >= 315 And AngleDegrees <= 360) Then
                            If IsBottom Then
                                IsIncluded = False
                            End If
                        ElseIf AngleDegrees > 45 And AngleDegrees < 135 Then
                            If IsRight Then
                                IsIncluded = False
                            End If
                        ElseIf AngleDegrees >= 135 And AngleDegrees <= 225 Then
                            If IsTop Then
                                IsIncluded = False
                            End If
                        ElseIf AngleDegrees > 225 And AngleDegrees < 315 Then
                            If IsLeft Then
                                IsIncluded = False
                            End If
                        End If

                        ' The bulge is taken at right angles to the segment, which is why 90
                        ' degrees is added before the sine and cosine. The 1.1 factor makes the Y
                        ' offset a little longer than a quarter of the segment and the X offset a
                        ' little shorter.
                        AngleDegrees = AngleDegrees + 90    'Angle for the ArcSegment
                        Dim QuarterLength As Double = LineLength / 4
                        Dim ArcDownOrRight As Double = QuarterLength * 1.1 * Math.Sin((AngleDegrees * Math.PI) / 180)
                        Dim ArcOverOrUp As Double = QuarterLength / 1.1 * Math.Cos((AngleDegrees * Math.PI) / 180)
                        Dim MidPointX As Double = (FromPoint.X + ToPoint.X) / 2
                        Dim MidPointY As Double = (FromPoint.Y + ToPoint.Y) / 2
                        If IsIncluded = False Then
                            ArcDownOrRight = -ArcDownOrRight
                            ArcOverOrUp = -ArcOverOrUp
                        End If
                        If Math.Round(ArcDownOrRight) = Math.Round(ArcOverOrUp) Then
                            ArcDownOrRight = 0  'to eliminate an unintentional bug
                        End If
                        Dim CenterVector As New XYZ(MidPointX + ArcOverOrUp, MidPointY + ArcDownOrRight, 0)
                        Dim CenterAngle As Double = Math.Atan2(FromPoint.Y - CenterVector.Y, FromPoint.X - CenterVector.X)

                        ' Arc.Create takes the two end points and a third point that lies on the
                        ' arc, so CenterVector is the apex of the bulge and not the arc's centre.
                        ' Example: From (0,0) and To (8,0) give LineLength 8, an angle of 0 that
                        ' becomes 90, and QuarterLength 2. The offsets are then 2.2 in Y and about
                        ' 0 in X, so the arc passes through (4, 2.2). When IsIncluded is False it
                        ' passes through (4, -2.2) instead.
                        Dim Arc1 As Arc = Arc.Create(FromPoint, ToPoint, CenterVector)
                        Dim DetailArc1 As DetailArc = DirectCast(doc.Create.NewDetailCurve(ActiveView, Arc1), DetailArc)
                        If Not IsNothing(gs) Then
                            DetailArc1.LineStyle = gs
                        End If
                        ' The empty entity marks the arc as a scope box label, so the next
                        ' DeleteOptionLabels call with ScopeBoxOptionLabelSchema removes it.
                        DetailArc1.SetEntity(New Entity(ScopeBoxOptionLabelSchema))
                        If Not String.IsNullOrEmpty(sboc.Rule) Then
                            Dim tno2 As New TextNoteOptions
                            tno2.HorizontalAlignment = HorizontalTextAlignment.Center
                            tno2.TypeId = OptLabelTextTypeId
                            ' The rotation is the segment's own angle from Atan2, so the rule text
                            ' runs from FromPoint towards ToPoint and is centred on the arc's
                            ' apex.
                            tno2.Rotation = AngleRadians
                            Dim tnt As TextNote = TextNote.Create(doc, doc.ActiveView.Id, CenterVector, sboc.Rule, tno2)
                            tnt.Parameter(CType(-1006309, BuiltInParameter)).Set(1024)
                            tnt.SetEntity(New Entity(ScopeBoxOptionLabelSchema))
                        End If

                    Else
                        ' 'FromPoint' and 'ToPoint' are really only intentionally different
                        ' if there is a 'MoveFrom' section and a 'MoveTo' section defined,
                        ' where moves are defined using multiple planes,
                        ' rather than a single line segment.  But if 'MoveFrom' and an
                        ' accidental 'MoveTo' section are the same, only use the 'FromPlanes',
                        ' not the 'ToPlanes' as handles, since both 'from' and 'to' points
                        ' are the same.
                        If Not String.IsNullOrEmpty(sboc.Rule) Then
                            If Not String.IsNullOrEmpty(rl) Then
                                rl = rl & vbCrLf
                            End If
                            rl = rl & sboc.Rule
                        End If

                    End If

                Else
                    ' this ScopeBoxOptionCondition does not have planes (maybe because the 
                    ' planes were modified and consequently deleted by the user),
                    ' so add its rule to the scope box label
                    If Not String.IsNullOrEmpty(rl) Then
                        rl = rl & vbCrLf
                    End If
                    rl = rl & sboc.Rule

                End If
            Next

            ' Create an actual TextNote on the View for this Scope Box
            If Not String.IsNullOrEmpty(rl) Then
                ' All collected rules go in one left-aligned note, one rule per line, placed 0.5
                ' internal units (feet) below the scope box's minimum corner.
                Dim pc3 As New XYZ(bb2.Min.X, bb2.Min.Y - 0.5, bb2.Min.Z)
                Dim tno3 As New TextNoteOptions
                tno3.HorizontalAlignment = HorizontalTextAlignment.Left
                tno3.TypeId = OptLabelTextTypeId
                Dim tnt As TextNote = TextNote.Create(doc, doc.ActiveView.Id, pc3, rl, tno3)
                tnt.Parameter(CType(-1006309, BuiltInParameter)).Set(512)
                tnt.SetEntity(New Entity(ScopeBoxOptionLabelSchema))
            End If

        Next    ' /For Each sbo As ScopeBoxOpt In ScopeBoxOpts
    End Sub

    Public Sub AddExtOpeningAutoDimLabels(ByVal doc As Autodesk.Revit.DB.Document, ByVal ExtOpeningAutoDims As List(Of Models.ExtOpeningAutoDim))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.ExtOpeningAutoDimLabelSchema

        ' these vars are used to convert an angle into a vector for placement
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        ' Example of one condition: DimLeft and DimCenter, with IsFront and IsRight, in a view
        ' named Plan 1 with rule R, gives "Dimension To LEFT/CENTER @FRONT/RIGHT In Plan 1 If R".
        ' A "/" is written only after an earlier flag, so a single flag stands alone.
        For Each oo As Models.ExtOpeningAutoDim In ExtOpeningAutoDims
            Dim txt As String = ""
            For Each opc In oo.Conditions
                ' A condition without a ViewId adds nothing, not even its rule.
                If IsNothing(opc.ViewId) Then
                    ' this is a required field
                    Continue For

                Else
                    Dim vw As View = DirectCast(doc.GetElement(opc.ViewId), View)
                    If Not String.IsNullOrEmpty(txt) Then
                        ' this is not the first condition, so start a new line
                        txt = txt & vbCrLf
                    End If
                    txt = txt & "Dimension To "
                    If opc.DimLeft Then
                        txt = txt & "LEFT"
                    End If
                    If opc.DimRight Then
                        If opc.DimLeft Then
                            txt = txt & "/"
                        End If
                        txt = txt & "RIGHT"
                    End If
                    If opc.DimCenter Then
                        If opc.DimLeft OrElse opc.DimRight Then
                            txt = txt & "/"
                        End If
                        txt = txt & "CENTER"
                    End If
                    txt = txt & " @"
                    If opc.IsFront Then
                        txt = txt & "FRONT"
                    End If
                    If opc.IsBack Then
                        If opc.IsFront Then
                            txt = txt & "/"
                        End If
                        txt = txt & "BACK"
                    End If
                    If opc.IsLeft Then
                        If opc.IsFront OrElse opc.IsBack Then
                            txt = txt & "/"
                        End If
                        txt = txt & "LEFT"
                    End If
                    If opc.IsRight Then
                        If opc.IsFront OrElse opc.IsBack OrElse opc.IsLeft Then
                            txt = txt & "/"
                        End If
                        txt = txt & "RIGHT"
                    End If
                    If IsNothing(vw) Then
                        ' the view no longer exists in the model
                        txt = txt & " In **MISSING VIEW**"
                    Else
                        txt = txt & " In " & vw.Name
                    End If

                End If
                If Not String.IsNullOrEmpty(opc.Rule) Then
                    If Not String.IsNullOrEmpty(txt) Then
                        txt = txt & " If " & opc.Rule
                    End If
                End If

            Next

            If String.IsNullOrEmpty(txt) Then
                ' there are no values
                Continue For
            End If

            AddInPlaceOptionLabels(doc, ps, oo, txt, OptLabelTextTypeId, schem)

        Next

    End Sub

    Public Sub AddIntAutoDimWallOverrideLabels(ByVal doc As Autodesk.Revit.DB.Document, ByVal Opts As List(Of Models.IntAutoDimWallOverride))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.IntAutoDimWallOverrideLabelSchema

        ' these vars are used to convert an angle into a vector for placement
        Dim ang As Double = 0
        Dim v1 As XYZ = New XYZ(Math.Cos(ang), Math.Sin(ang), 0)
        Dim UnitVector As XYZ = v1.Normalize

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        For Each oo As Models.IntAutoDimWallOverride In Opts
            If String.IsNullOrEmpty(oo.Description) Then
                ' this is a required field
                Continue For
            End If

            ' The Description is the whole label text, so an override without one gets no label.
            AddInPlaceOptionLabels(doc, ps, oo, oo.Description, OptLabelTextTypeId, schem)

        Next

    End Sub

    Public Sub AddIntAutoDimLineLabels(ByVal doc As Autodesk.Revit.DB.Document, ByVal IntAutoDimLines As List(Of Models.IntAutoDimLine))

        Dim xml As String = LotSpecDefaults.GetLotSpecXML(doc)
        Dim ps As ProjectSettings = GetProjectSettings(xml)
        Dim schem As Schema = MySchemas.IntAutoDimLineLabelsSchema

        Dim OptLabelTextTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
        If IsNothing(OptLabelTextTypeId) Then
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
        End If

        Dim gs As GraphicsStyle = Nothing
        Dim OptionLabelLineStyleId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema)
        If Not IsNothing(OptionLabelLineStyleId) Then
            gs = DirectCast(doc.GetElement(OptionLabelLineStyleId), GraphicsStyle)

        End If

        Dim ActiveView As View = doc.ActiveView
        For Each oo As Models.IntAutoDimLine In IntAutoDimLines
            Dim e1 As Element = doc.GetElement(oo.DimensionLineId)
            Dim b1 As BoundingBoxXYZ = e1.BoundingBox(doc.ActiveView)

            ' include the offset Id if it exists
            Dim e2 As Element = Nothing
            Dim b2 As BoundingBoxXYZ = Nothing
            ' Both Nothing and InvalidElementId mean there is no offset line.
            If Not IsNothing(oo.OffsetLineId) AndAlso oo.OffsetLineId <> ElementId.InvalidElementId Then
                ' offsetlineid should not be invalid if there is no offsetline, but is occasionally
                e2 = doc.GetElement(oo.OffsetLineId)
                b2 = e2.BoundingBox(doc.ActiveView)
            End If

            ' this AutoDim class previoulsy called IntAutoDimLine and was limited to one point representing 
            ' both the dimension line and the overall bounding box.
            ' but it apperas that this caused intermitten problems, so we are seperating these.
            Dim Xmin As Double = b1.Min.X
            Dim Ymin As Double = b1.Min.Y
            Dim Zmin As Double = b1.Min.Z
            Dim Xmax As Double = b1.Max.X
            Dim Ymax As Double = b1.Max.Y
            Dim Zmax As Double = b1.Max.Z
            If Not IsNothing(b2) Then
                If b2.Min.X < Xmin Then Xmin = b2.Min.X
                If b2.Min.Y < Ymin Then Ymin = b2.Min.Y
                If b2.Min.Z < Zmin Then Zmin = b2.Min.Z
                If b2.Max.X > Xmax Then Xmax = b2.Max.X
                If b2.Max.Y > Ymax Then Ymax = b2.Max.Y
                If b2.Max.Z > Zmax Then Zmax = b2.Max.Z

            End If
            Dim bb As New BoundingBoxXYZ
            bb.Min = New XYZ(Xmin, Ymin, Zmin)
            bb.Max = New XYZ(Xmax, Ymax, Zmax)

            ' we need to add a TextNote, so get the center point in order to place the leader end for this note
            ' also place the textnote outside the objects a little offset from the outer corner
            Dim txt As String = "Interior Auto Dimension"
            ' When there is an offset line, the exterior orientation is not shown.
            If Not IsNothing(oo.OffsetLineId) AndAlso oo.OffsetLineId <> ElementId.InvalidElementId Then
                txt = txt & vbCrLf & "w/Offset Line"
            ElseIf oo.ExteriorOrientation <> Orientation.None Then
                txt = txt & vbCrLf & "@Exterior " & oo.ExteriorOrientation.ToString
            End If
            Dim pc1 As XYZ
            ' Without an offset line the note sits at the dimension line's centre plus 3 in X and
            ' Y. With one, it sits at the union box's max corner plus 3.
            If IsNothing(b2) Then
                pc1 = New XYZ((bb.Min.X + bb.Max.X) / 2 + 3, (bb.Min.Y + bb.Max.Y) / 2 + 3, (bb.Min.Z + bb.Max.Z) / 2)
            Else
                pc1 = New XYZ(bb.Max.X + 3, bb.Max.Y + 3, (bb.Min.Z + bb.Max.Z) / 2)
            End If

            Dim tnt As TextNote = TextNote.Create(doc, doc.ActiveView.Id, pc1, txt, OptLabelTextTypeId)
            tnt.SetEntity(New Entity(schem))

            ' add a leader to point to the midpoint of the FIRST DimensionLineId
            ' we looked for this earlier so no need to check for its existance again
            Dim pc2 As New XYZ((b1.Min.X + b1.Max.X) / 2, (b1.Min.Y + b1.Max.Y) / 2, (b1.Min.Z + b1.Max.Z) / 2)
            Dim leader As Leader = tnt.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L)
            leader.End = pc2

            ' add a leader to point to the midpoint of the OFFSET LineId
            ' if there is one, it exists.
            ' if one does not exist it is because offsetlineid is invalid
            If Not IsNothing(b2) Then
                pc2 = New XYZ((b2.Min.X + b2.Max.X) / 2, (b2.Min.Y + b2.Max.Y) / 2, (b2.Min.Z + b2.Max.Z) / 2)
                leader = tnt.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L)
                leader.End = pc2
            End If

        Next
    End Sub

End Module
