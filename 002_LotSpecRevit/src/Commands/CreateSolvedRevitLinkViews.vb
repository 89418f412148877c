' Creates one copy of each view the user checks in a dialog for each solved option set, and sets
' each copy so it shows only the linked model for that option set and file. Control passes from an
' availability check to a modal dialog. After OK, the command collects the lowest level, the first
' area scheme, all views and all link types, then walks option sets, solved files, view groups and
' checked views inside a single transaction. Each new copy is renamed, set up, tagged with its
' source in extensible storage, has non-matching links hidden, and gets parameter values from
' mappings stored on Project Information. A task dialog then reports created against checked
' counts.
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports Autodesk.Revit.UI.Macros
Imports System.Windows.Interop
Imports System.Data.SqlClient
Imports ComponentUnmixer
Imports LotSpec.Revit.Views

Namespace Commands

    ''' <summary>
    ''' Manual transaction mode lets Execute open its own single transaction around all view
    ''' creation and setup.
    ''' </summary>
    <Regeneration(RegenerationOption.Manual), Transaction(TransactionMode.Manual)>
    Public Class CreateSolvedRevitLinkViews
        Implements IExternalCommand

        ''' <summary>
        ''' Returns Succeeded on every path, including when LotSpec is unavailable or the dialog is
        ''' cancelled; the model changes only after the dialog returns True.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            '--------------------------------------------------------------
            Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim uiApp As UIApplication = uidoc.Application
            Dim doc As Document = uidoc.Document

            ' The result is indexed: element 0 is compared to False as the availability flag and
            ' element 1 is shown as the message text.
            Dim lotSpecAvailable = SettingTools.IsLotSpecAvailable(doc)
            If lotSpecAvailable(0) = False Then
                System.Windows.MessageBox.Show(lotSpecAvailable(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Result.Succeeded
            End If

            '-----------------------------------------------------------
            '-----------------------------------------------------------
            Dim folderProj As DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)

            '-----------------------------------------------------------
            Dim formCreateSolvedView As New Global.LotSpec.Revit.Views.CreateSolvedRevitLinkViews(doc)
            ' Setting the owner to Revit's main window handle parents the WPF dialog to Revit
            ' while it is shown modally.
            Dim interopHelper As New WindowInteropHelper(formCreateSolvedView) With {
            .Owner = uiApp.MainWindowHandle
                            }
            ' ShowDialog returns a nullable Boolean; only True continues, so both False and
            ' Nothing skip all work.
            Dim res = formCreateSolvedView.ShowDialog()
            If res = True Then
                ' sv_chkCount counts every checked view and sv_createdCount only views actually
                ' created, so the gap covers views that already had a copy and sections or
                ' elevations with no match in the dialog.
                Dim sv_chkCount As Integer = 0
                Dim sv_createdCount As Integer = 0
                Dim schemaMasterSetVtoVs_Utils = MySchemas.MasterSetViewSchema
                Dim schemaMasterSetMeta_Utils = MySchemas.MasterSetDataSchema
                Dim schemaMasterSetVT_Utils = MySchemas.MasterSetViewMappingSchema
                Dim schemaMasterSetVM_Utils = MySchemas.MasterSetViewMapSchema

                Dim fecProjInfo = New FilteredElementCollector(doc)
                fecProjInfo.OfCategory(BuiltInCategory.OST_ProjectInformation)
                ' The first Project Information element carries the mapping entity read for every
                ' new view.
                Dim elemProjInfo = fecProjInfo(0)

                '----
                Dim fecLevels = New FilteredElementCollector(doc)
                fecLevels.OfClass(GetType(Level))
                Dim level_Tmp As Level = Nothing
                ' Finds the lowest level and places every new plan on it. The search starts at
                ' 999, so only levels below that elevation are candidates; for example, levels at
                ' 0 and 10 pick the level at 0.
                Dim elevCalc_tmp As Double = 999
                For Each vm_tmp As Level In fecLevels
                    If vm_tmp.Elevation < elevCalc_tmp Then
                        elevCalc_tmp = vm_tmp.Elevation
                        level_Tmp = vm_tmp
                    End If
                Next

                '----
                Dim areaScheme_Tmp As AreaScheme
                Dim fecAreaScheme = New FilteredElementCollector(doc)
                fecAreaScheme.OfClass(GetType(AreaScheme))
                ' The first area scheme found is used for every area plan this run creates.
                areaScheme_Tmp = fecAreaScheme(0)

                '----
                Dim fecViewPlans = New FilteredElementCollector(doc)
                ' OfClass(View) gathers views of every type, so a single collector serves the
                ' existing-copy check for plans, schedules, sections and elevations.
                fecViewPlans.OfClass(GetType(View))

                '----
                Dim fecLinks = New FilteredElementCollector(doc)
                ' Link types are tested per new view to decide which links it hides and which it
                ' keeps.
                fecLinks.OfClass(GetType(RevitLinkType))

                '----
                Using tMeth As New Transaction(doc, "Create Solved Revit Link Views")
                    ' Everything happens in one transaction, so an unhandled exception in any view
                    ' leaves Commit unreached and the Using block's disposal rolls back all views
                    ' created in this run.
                    tMeth.Start()
                    For Each solVs In formCreateSolvedView.SolvedOptionSetsFiltered
                        For Each solRevitFile In solVs.SolvedRevitFiles
                            For Each solRevitViewGro In solRevitFile.ViewGroups
                                For Each solRevitViewvm In solRevitViewGro.Views
                                    If solRevitViewvm.IsChecked = True Then
                                        sv_chkCount += 1
                                        Dim solVPlan_Tmp As View = Nothing

                                        ' Existing copies are found by type and name, e.g. "Level
                                        ' 1" with code "A2" gives "Level 1-A2". The collector
                                        ' holds all views, so plans, schedules, sections and
                                        ' elevations are all matched.
                                        Dim viewsFiltered As List(Of View) = fecViewPlans.Select(Function(vpTmp As Element) CType(vpTmp, View)).Where(Function(vpTmp As View) vpTmp.ViewType = solRevitViewvm.View.ViewType AndAlso vpTmp.Name = solRevitViewvm.View.Name & "-" & solVs.OptionSet.Code).ToList

                                        ' A copy is created only when no view of the same type
                                        ' already has the target name; checked views with an
                                        ' existing copy still add to sv_chkCount.
                                        If viewsFiltered.Count < 1 Then
                                            ' Floor, area, ceiling and structural plans are made
                                            ' new on the lowest level from the default type rather
                                            ' than copied, so their name, scale and mapped
                                            ' parameters come from the source view afterwards.
                                            If solRevitViewvm.View.ViewType = ViewType.FloorPlan Then
                                                solVPlan_Tmp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), level_Tmp.Id)
                                            ElseIf solRevitViewvm.View.ViewType = ViewType.AreaPlan Then
                                                solVPlan_Tmp = ViewPlan.CreateAreaPlan(doc, areaScheme_Tmp.Id, level_Tmp.Id)
                                            ElseIf solRevitViewvm.View.ViewType = ViewType.CeilingPlan Then
                                                solVPlan_Tmp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeCeilingPlan), level_Tmp.Id)
                                            ElseIf solRevitViewvm.View.ViewType = ViewType.EngineeringPlan Then
                                                solVPlan_Tmp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeStructuralPlan), level_Tmp.Id)
                                            ElseIf solRevitViewvm.View.ViewType = ViewType.Schedule Then
                                                Dim elems As New List(Of ElementId)
                                                elems.Add(solRevitViewvm.View.Id)
                                                ' The schedule is copied from the source view's own
                                                ' document into this document with the identity
                                                ' transform, and the first returned id is taken as
                                                ' the new schedule.
                                                Dim newElems As ICollection(Of ElementId) = ElementTransformUtils.CopyElements(solRevitViewvm.View.Document, elems, doc, Autodesk.Revit.DB.Transform.Identity, Nothing)
                                                solVPlan_Tmp = doc.GetElement(newElems(0))

                                                Dim viewSchedTmp As ViewSchedule = solVPlan_Tmp
                                                ' Turning on IncludeLinkedFiles lets the copied
                                                ' schedule list elements from linked models.
                                                viewSchedTmp.Definition.IncludeLinkedFiles = True

                                            ElseIf solRevitViewvm.View.ViewType = ViewType.Section OrElse solRevitViewvm.View.ViewType = ViewType.Elevation Then

                                                ' Sections and elevations are not built new: the
                                                ' code looks for a checked view in the dialog's
                                                ' ViewGroups whose group name and view name match
                                                ' this one, both compared case-insensitively, and
                                                ' duplicates that view instead.
                                                Dim viewMatch As ViewModel = Nothing

                                                For Each VGroTmp In formCreateSolvedView.ViewGroups
                                                    If VGroTmp.Name.ToLower = solRevitViewGro.Name.ToLower Then
                                                        For Each solRevitViewvmMatch In VGroTmp.Views
                                                            If solRevitViewvmMatch.View.Name.ToLower = solRevitViewvm.View.Name.ToLower AndAlso solRevitViewvmMatch.IsChecked = True Then
                                                                viewMatch = solRevitViewvmMatch
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If
                                                Next

                                                ' With no match, Continue For moves to the next
                                                ' checked view, which is counted as checked but not
                                                ' created.
                                                If viewMatch Is Nothing Then Continue For
                                                solVPlan_Tmp = doc.GetElement(viewMatch.View.Duplicate(ViewDuplicateOption.Duplicate))

                                            End If

                                            ' If Revit rejects the name, the error is swallowed
                                            ' and the copy keeps the name Revit gave it.
                                            Try
                                                solVPlan_Tmp.Name = solRevitViewvm.View.Name & "-" & solVs.OptionSet.Code
                                            Catch ex As Exception
                                            End Try

                                            '---
                                            If solRevitViewvm.View.ViewType <> ViewType.Schedule AndAlso solRevitViewvm.View.ViewType <> ViewType.Section AndAlso solRevitViewvm.View.ViewType <> ViewType.Elevation Then
                                                ' The stored view template is applied only to the
                                                ' plan types; schedules, sections and elevations
                                                ' keep their own settings, and a Nothing id leaves
                                                ' the template unset.
                                                Dim vt_id As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetViewTemplateSchema)
                                                If vt_id IsNot Nothing Then
                                                    solVPlan_Tmp.ViewTemplateId = vt_id
                                                End If
                                            End If

                                            '---
                                            If solVPlan_Tmp.ViewType = ViewType.AreaPlan OrElse solVPlan_Tmp.ViewType = ViewType.CeilingPlan OrElse solVPlan_Tmp.ViewType = ViewType.EngineeringPlan OrElse solVPlan_Tmp.ViewType = ViewType.FloorPlan Then
                                                ' Plan copies get the project's stored scope box
                                                ' through the crop volume parameter when one is set,
                                                ' and take the source view's scale, with a rejected
                                                ' scale ignored.
                                                Dim scopeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionSetScopeBoxSchema)
                                                If scopeId IsNot Nothing Then
                                                    solVPlan_Tmp.get_Parameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP).Set(scopeId)
                                                End If
                                                Try
                                                    solVPlan_Tmp.Scale = solRevitViewvm.View.Scale
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            '---
                                            Dim sv_Id As New Entity(schemaMasterSetVtoVs_Utils)
                                            ' The source view's integer id and, below, the option
                                            ' set code and source view name are stored on the new
                                            ' view, tying each copy back to its source and option
                                            ' set.
                                            sv_Id.Set("SourceViewId", solRevitViewvm.View.Id.IntegerValue)
                                            solVPlan_Tmp.SetEntity(sv_Id)

                                            Dim sv_Meta As New Entity(schemaMasterSetMeta_Utils)
                                            sv_Meta.Set("OptionSetCode", solVs.OptionSet.Code)
                                            sv_Meta.Set("SourceViewName", solRevitViewvm.View.Name)
                                            solVPlan_Tmp.SetEntity(sv_Meta)

                                            '---
                                            Dim elementIdHideList As New List(Of ElementId)
                                            Dim elementIdUnHideList As New List(Of ElementId)

                                            ' Each link type is read for its OptionSetCode; a link
                                            ' stays visible only when that code matches the
                                            ' current option set case-insensitively and its
                                            ' absolute path equals the solved file's full path,
                                            ' also case-insensitively. For example, two links both
                                            ' tagged A2 but pointing at different files leave only
                                            ' the one whose path matches visible.
                                            For Each rvTmp As RevitLinkType In fecLinks

                                                Dim ol_Tmp As New OptSet
                                                Dim ol_Ent As Entity = rvTmp.GetEntity(MySchemas.MasterSetDataSchema)
                                                ' Link types with no valid entity keep the default
                                                ' OptSet, whose code is used in the comparison
                                                ' below.
                                                If ol_Ent.IsValid Then
                                                    ol_Tmp = New OptSet(ol_Ent.Get(Of String)("OptionSetCode"), "")
                                                End If

                                                If ol_Tmp.Code.ToLower = solVs.OptionSet.Code.ToLower Then
                                                    If rvTmp.IsExternalFileReference Then
                                                        Dim extFile As ExternalFileReference = rvTmp.GetExternalFileReference
                                                        If ModelPathUtils.ConvertModelPathToUserVisiblePath(extFile.GetAbsolutePath).ToLower = solRevitFile.FileInfo.FullName.ToLower Then
                                                            elementIdUnHideList.Add(rvTmp.Id)
                                                            Continue For
                                                        End If
                                                    End If
                                                End If

                                                ' Reached by every link that fails either the code
                                                ' or the path test.
                                                elementIdHideList.Add(rvTmp.Id)

                                            Next

                                            If elementIdHideList.Count > 0 Then
                                                solVPlan_Tmp.HideElements(elementIdHideList)
                                            End If

                                            ' Only sections and elevations, which were duplicated
                                            ' from existing views, get the matching link
                                            ' explicitly unhidden; the plans and schedules are not
                                            ' unhidden.
                                            If elementIdUnHideList.Count > 0 AndAlso (solVPlan_Tmp.ViewType = ViewType.Section OrElse solVPlan_Tmp.ViewType = ViewType.Elevation) Then
                                                solVPlan_Tmp.UnhideElements(elementIdUnHideList)
                                            End If

                                            '----------------
                                            '----------------
                                            Dim viewMeta As Entity = elemProjInfo.GetEntity(schemaMasterSetVT_Utils)
                                            ' Each ViewMaps entry names a source value and a
                                            ' target built-in parameter id; entries are applied in
                                            ' stored order, so a later entry writing the same
                                            ' target wins.
                                            If viewMeta.IsValid Then
                                                Dim lotVMaps As IList(Of Entity) = viewMeta.Get(Of IList(Of Entity))("ViewMaps")

                                                For Each pair In lotVMaps
                                                    ' SourceValueType picks where the value comes from:
                                                    ' 1 reads a built-in parameter of the source view, 2
                                                    ' an option set field, 3 the literal SourceValue
                                                    ' text and 4 the source view type name; any other
                                                    ' type skips the entry.
                                                    Dim SourceValueType_Tmp = pair.Get(Of Integer)("SourceValueType")
                                                    Dim SourceViewType_Tmp = pair.Get(Of Integer)("SourceViewType")

                                                    Dim SourceValue_Tmp = pair.Get(Of String)("SourceValue")
                                                    Dim TargetParamId_Tmp = pair.Get(Of Integer)("TargetParameterId")

                                                    Dim valueFuture_Tmp As String = ""
                                                    If SourceValueType_Tmp = 1 Then
                                                        ' SourceViewType 1 skips sheet sources and 2 skips
                                                        ' non-sheet sources, so an entry can be limited to
                                                        ' one kind of view.
                                                        If SourceViewType_Tmp = 1 AndAlso solRevitViewvm.View.ViewType = ViewType.DrawingSheet Then
                                                            Continue For
                                                        ElseIf SourceViewType_Tmp = 2 AndAlso solRevitViewvm.View.ViewType <> ViewType.DrawingSheet Then
                                                            Continue For
                                                        End If

                                                        ' SourceValue holds the built-in parameter number as
                                                        ' text; a non-numeric value makes CInt throw, which
                                                        ' is not caught here and rolls back the whole
                                                        ' transaction.
                                                        Dim sourceParam_Tmp As Parameter = solRevitViewvm.View.get_Parameter(CType(CInt(SourceValue_Tmp), BuiltInParameter))
                                                        If sourceParam_Tmp IsNot Nothing Then
                                                            If sourceParam_Tmp.StorageType = StorageType.Double Then
                                                                ' Double values are written as raw internal numbers;
                                                                ' parameters stored as element ids leave the value
                                                                ' empty, which still writes an empty string to a
                                                                ' string target.
                                                                valueFuture_Tmp = sourceParam_Tmp.AsDouble.ToString
                                                            ElseIf sourceParam_Tmp.StorageType = StorageType.Integer Then
                                                                valueFuture_Tmp = sourceParam_Tmp.AsInteger.ToString
                                                            ElseIf sourceParam_Tmp.StorageType = StorageType.String Then
                                                                valueFuture_Tmp = sourceParam_Tmp.AsString
                                                            End If
                                                        Else
                                                            Continue For
                                                        End If

                                                    ElseIf SourceValueType_Tmp = 2 Then
                                                        ' For example, SourceValueType 2 with SourceValue
                                                        ' "2" yields the option set name; "3" with an empty
                                                        ' description skips the entry.
                                                        If CInt(SourceValue_Tmp) = 1 Then
                                                            valueFuture_Tmp = solVs.OptionSet.Code
                                                        ElseIf CInt(SourceValue_Tmp) = 2 Then
                                                            valueFuture_Tmp = solVs.OptionSet.Name
                                                        ElseIf CInt(SourceValue_Tmp) = 3 AndAlso Not String.IsNullOrEmpty(solVs.OptionSet.Description) Then
                                                            valueFuture_Tmp = solVs.OptionSet.Description
                                                        Else
                                                            Continue For
                                                        End If
                                                    ElseIf SourceValueType_Tmp = 3 Then
                                                        valueFuture_Tmp = SourceValue_Tmp
                                                    ElseIf SourceValueType_Tmp = 4 Then
                                                        valueFuture_Tmp = solRevitViewvm.View.ViewType.ToString
                                                    Else
                                                        Continue For
                                                    End If

                                                    ' TargetParameterId is cast to a built-in parameter;
                                                    ' a missing or read-only target on the new view
                                                    ' skips the entry.
                                                    Dim destinateParam As Parameter = solVPlan_Tmp.get_Parameter(CType(TargetParamId_Tmp, BuiltInParameter))
                                                    If destinateParam IsNot Nothing AndAlso Not destinateParam.IsReadOnly Then
                                                        ' Numeric targets need a parsable value; an empty or
                                                        ' non-numeric string leaves them unchanged.
                                                        If destinateParam.StorageType = StorageType.Double Then
                                                            Dim dblValue As Double
                                                            If Double.TryParse(valueFuture_Tmp, dblValue) Then destinateParam.Set(dblValue)
                                                        ElseIf destinateParam.StorageType = StorageType.Integer Then
                                                            Dim intValue As Integer
                                                            If Integer.TryParse(valueFuture_Tmp, intValue) Then destinateParam.Set(intValue)
                                                        ElseIf destinateParam.StorageType = StorageType.String Then
                                                            destinateParam.Set(valueFuture_Tmp)
                                                        End If
                                                    End If

                                                Next
                                            End If

                                            '----------------
                                            '----------------
                                            sv_createdCount += 1
                                        End If
                                    End If

                                Next
                            Next
                        Next
                    Next
                    ' Committed once, after every checked view across all option sets has been
                    ' handled.
                    tMeth.Commit()
                End Using

                Dim tskd As New TaskDialog("Create Solved Revit Link Views")
                ' For example, five checked views where two already had copies read "3 of 5
                ' selected Views Created".
                tskd.MainInstruction = sv_createdCount & " of " & sv_chkCount & " selected Views Created"
                tskd.MainContent = "Note: Newly created View Display Settings (i.e., By Linked View) must be adjusted manually."
                tskd.MainIcon = TaskDialogIcon.TaskDialogIconInformation
                tskd.CommonButtons = TaskDialogCommonButtons.Ok
                ' Only an OK button is offered, so the returned result is not used.
                Dim rs As TaskDialogResult = tskd.Show()
            End If

            Return Result.Succeeded

        End Function

    End Class

End Namespace
