' Handles requests raised from the scope box option dialog and runs them inside Revit's API
' context. The dialog first sets the public fields (request, sbo, sboc, v) and then raises the
' external event. Execute branches on request: picking a reference-plane pair for the 'From' or
' 'To' point of a condition, saving, closing, refreshing labels, or switching to another scope
' box. Each branch that changes the model redraws the option's labels through RefreshLabels. Every
' request finishes by clearing the dialog's WaitingForRevit flag.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models

Public Class EditScopeBoxOptHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' The operation the dialog asks for; it must be set before the event is raised, because
    ''' Execute reads it to choose a branch.
    ''' </summary>
    Public request As EditScopeBoxOptRequest
    ''' <summary>
    ''' The scope box option being edited. Save, the label methods and close all use it, and
    ''' PickAnotherScopeBox replaces it.
    ''' </summary>
    Public sbo As ScopeBoxOpt
    ''' <summary>
    ''' The condition whose 'From' or 'To' reference planes are chosen by the two plane-selection
    ''' requests.
    ''' </summary>
    Public sboc As ScopeBoxOptCond
    ''' <summary>
    ''' The view whose option labels DeleteLabels removes. RefreshLabels works on the document's
    ''' active view instead.
    ''' </summary>
    Public v As View

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uiDoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uiDoc.Document

        If request = EditScopeBoxOptRequest.SelFromPlanes _
        Or request = EditScopeBoxOptRequest.SelToPlanes Then
            ' The dialog is hidden so the user can pick in the Revit view. OutSel shows it again
            ' on every exit path of this block, including errors.
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = Visibility.Collapsed
            Dim selFilter = New SelReferencePlaneFilter
            Dim pinfo As ProjectInfo = doc.ProjectInformation
            ' Reads the project-wide entity that stores the subcategory id for reference planes.
            ' When the schema holds no data on ProjectInformation, IsValid is false and the
            ' subcategory steps below are skipped.
            Dim ent As Entity = pinfo.GetEntity(MySchemas.ReferencePlaneSubCategorySchema)
            Try
                ' Any exception from either pick, such as the one raised when the user cancels,
                ' jumps to OutSel and changes nothing.
                Dim ref1 As Reference = uiDoc.Selection.PickObject(ObjectType.Element, selFilter, "Select First Reference Plane")
                Dim el1 = doc.GetElement(ref1)
                Try
                    Dim ref2 As Reference = uiDoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Second Reference Plane")
                    Dim el2 = doc.GetElement(ref2)
                    ' Picking the same plane twice gives no intersection, so it gets the same
                    ' message as non-crossing planes.
                    If ref1.ElementId <> ref2.ElementId Then
                        Dim pRef1 = CType(el1, ReferencePlane)
                        Dim pRef2 = CType(el2, ReferencePlane)
                        ' The intersection of the two planes' lines becomes the condition's point.
                        ' A Nothing result is reported as planes that do not intersect.
                        Dim xyz = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(pRef1), ProjectTools.GetLineFromRefPlane(pRef2))
                        If xyz IsNot Nothing Then
                            If request = EditScopeBoxOptRequest.SelFromPlanes Then
                                If sboc.ToPlanesSet Then
                                    ' When the 'To' pair is already set, the new 'From' point must
                                    ' differ from it. The points are compared by their formatted
                                    ' text, so two points that print the same count as equal.
                                    If xyz.ToString = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2)).ToString() Then
                                        TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.")
                                        GoTo OutSel
                                    End If
                                End If
                                ' The planes, the set flag and the point are stored together, so
                                ' FromPlanesSet implies that all three are filled.
                                sboc.FromPlane1 = pRef1
                                sboc.FromPlane2 = pRef2
                                sboc.FromPlanesSet = True
                                sboc.xyzFrom = xyz

                                Dim param As Parameter = sboc.FromPlane1.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                ' A negative id, such as the invalid id, means the plane has no
                                ' subcategory yet. The id stored in the entity's "Value" field is
                                ' then assigned to it.
                                If param.AsElementId.IntegerValue < 0 Then
                                    If ent.IsValid Then
                                        Using t = New Transaction(doc, "Set reference plan sub category")
                                            t.Start()
                                            ' If setting the parameter fails, only this
                                            ' transaction is rolled back. The planes and point
                                            ' already stored on sboc remain.
                                            Try
                                                Dim catId As ElementId = ent.Get(Of ElementId)("Value")
                                                param.Set(catId)
                                                t.Commit()
                                            Catch ex As Exception
                                                t.RollBack()
                                            End Try
                                        End Using
                                    End If
                                End If

                                ' The second plane gets its own transaction, so a failure on one
                                ' plane does not undo the subcategory set on the other.
                                Dim param2 As Parameter = sboc.FromPlane2.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                If param2.AsElementId.IntegerValue < 0 Then
                                    If ent.IsValid Then
                                        Using t2 = New Transaction(doc, "Set reference plan sub category")
                                            t2.Start()
                                            Try
                                                Dim catId As ElementId = ent.Get(Of ElementId)("Value")
                                                param2.Set(catId)
                                                t2.Commit()
                                            Catch ex As Exception
                                                t2.RollBack()
                                            End Try
                                        End Using
                                    End If
                                End If

                                ' Labels are redrawn so the view shows the newly chosen point.
                                RefreshLabels(doc)
                            ElseIf request = EditScopeBoxOptRequest.SelToPlanes Then
                                If sboc.FromPlanesSet Then
                                    ' Mirrors the 'From' check above: a 'To' point may not match
                                    ' an existing 'From' point.
                                    If xyz.ToString = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2)).ToString() Then
                                        TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.")
                                        GoTo OutSel
                                    End If
                                End If
                                ' Same storage rule as the 'From' branch: the planes, the flag and
                                ' xyzTo are always written together.
                                sboc.ToPlane1 = pRef1
                                sboc.ToPlane2 = pRef2
                                sboc.ToPlanesSet = True
                                sboc.xyzTo = xyz

                                Dim param As Parameter = sboc.ToPlane1.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                If param.AsElementId.IntegerValue < 0 Then
                                    If ent.IsValid Then
                                        Using t = New Transaction(doc, "Set reference plan sub category")
                                            t.Start()
                                            Try
                                                Dim catId As ElementId = ent.Get(Of ElementId)("Value")
                                                param.Set(catId)
                                                t.Commit()
                                            Catch ex As Exception
                                                t.RollBack()
                                            End Try
                                        End Using
                                    End If
                                End If

                                Dim param2 As Parameter = sboc.ToPlane2.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                If param2.AsElementId.IntegerValue < 0 Then
                                    If ent.IsValid Then
                                        Using t2 = New Transaction(doc, "Set reference plan sub category")
                                            t2.Start()
                                            Try
                                                Dim catId As ElementId = ent.Get(Of ElementId)("Value")
                                                param2.Set(catId)
                                                t2.Commit()
                                            Catch ex As Exception
                                                t2.RollBack()
                                            End Try
                                        End Using
                                    End If
                                End If

                                ' Labels are redrawn so the view shows the new 'To' point.
                                RefreshLabels(doc)
                            End If
                        Else
                            TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                        End If
                    Else
                        TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                    End If
                Catch ex As Exception
                    GoTo OutSel
                End Try
            Catch ex As Exception
                GoTo OutSel
            End Try
OutSel:
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = Visibility.Visible

        ElseIf request = EditScopeBoxOptRequest.Save Then
            ' The group gathers the transactions committed by the save and by RefreshLabels.
            ' Assimilate merges them into one undo step; RollBack undoes everything the save had
            ' already committed.
            Using t = New TransactionGroup(doc, "Save Scope Box Option")
                t.Start()
                Dim errMsg As String = ""
                OptionTools.SaveScopeBoxOption(doc, sbo, errMsg)
                If errMsg <> "" Then
                    TaskDialog.Show("Save Scope Box Option", errMsg)
                    t.RollBack()
                Else
                    Dim selIds As New List(Of ElementId)
                    selIds.Add(sbo.ScopeBox.Id)
                    ' The saved scope box is left selected in Revit after a successful save.
                    uiDoc.Selection.SetElementIds(selIds)
                    RefreshLabels(doc)
                    t.Assimilate()
                End If
            End Using

        ElseIf request = EditScopeBoxOptRequest.RefreshLabels Then
            RefreshLabels(doc)

        ElseIf request = EditScopeBoxOptRequest.Close Then
            CloseScopeBoxDialog(doc)

        ElseIf request = EditScopeBoxOptRequest.SaveAndClose Then
            ' This path uses no transaction group. On an error the dialog stays open with
            ' RedXClose set instead of closing.
            Dim errMsg As String = ""
            OptionTools.SaveScopeBoxOption(doc, sbo, errMsg)
            If errMsg <> "" Then
                TaskDialog.Show("Save Scope Box Option", errMsg)
                ExtApp.thisApp.EditScopeBoxOpt.RedXClose = True
            Else
                CloseScopeBoxDialog(doc)
            End If

        ElseIf request = EditScopeBoxOptRequest.PickAnotherScopeBox Then
            Dim view = ExtApp.thisApp.EditScopeBoxOpt
            ' The handler and external event are taken from the current option so they can be
            ' reattached to whichever option object replaces it below.
            Dim handler = view.ScopeBoxOpt.m_Handler
            Dim exEvent = view.ScopeBoxOpt.m_ExEvent
            Dim proceed As Boolean = True
            ' Unsaved changes are handled first. A valid option may be saved; answering No
            ' proceeds and drops the changes. An invalid option can only be discarded, or the
            ' switch is cancelled. A failed save also cancels the switch.
            If view.IsDirty Then
                If view.IsValid Then
                    Dim ans = MessageBox.Show("Save changes to Scope Box Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If ans = MessageBoxResult.Yes Then
                        Dim errMsg As String = ""
                        OptionTools.SaveScopeBoxOption(doc, sbo, errMsg)
                        If errMsg <> "" Then TaskDialog.Show("Save Scope Box Option", errMsg) : proceed = False
                    End If
                Else
                    Dim ans = MessageBox.Show("Discard changes to Scope Box Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question)
                    If ans = MessageBoxResult.No Then
                        proceed = False
                    End If
                End If
            End If
            If proceed Then
                view.Visibility = Visibility.Collapsed

                ' A cancelled or failed pick skips the rest of this block. The dialog then
                ' reappears with its previous option.
                Try
                    Dim selScopeBoxFilter = New SelScopeBoxFilter
                    Dim ref = uiDoc.Selection.PickObject(ObjectType.Element, selScopeBoxFilter, "Select Scope Box")
                    Dim element = doc.GetElement(ref)

                    Dim selIds As New List(Of ElementId)
                    selIds.Add(element.Id)
                    uiDoc.Selection.SetElementIds(selIds)
                    view.ActiveView = doc.ActiveView
                    ' A new empty option is set up for a scope box that has none stored. When a
                    ' stored option exists, it replaces this empty one.
                    view.ScopeBoxOpt = New ScopeBoxOpt
                    view.ScopeBoxOpt.ScopeBox = element
                    view.OriginalScopeBoxOpt = New ScopeBoxOpt
                    sbo = OptionTools.GetScopeBoxOptionForEdit(doc, element)
                    If sbo IsNot Nothing Then
                        view.ScopeBoxOpt = sbo
                        ' A second load of the same stored option is kept as OriginalScopeBoxOpt,
                        ' while ScopeBoxOpt receives the edits.
                        view.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, element)
                    Else
                        ' sbo and the dialog refer to the same object, so later requests from the
                        ' dialog act on what it shows.
                        sbo = view.ScopeBoxOpt
                    End If
                    ' Without this step the new option object would carry no handler or event, and
                    ' the dialog could not raise further requests.
                    view.ScopeBoxOpt.m_Handler = handler
                    view.ScopeBoxOpt.m_ExEvent = exEvent
                    If view.ScopeBoxOpt.Conditions.Count > 0 Then
                        ' The first condition, when there is one, becomes the dialog's selected
                        ' condition.
                        view.SelCond = view.ScopeBoxOpt.Conditions(0)
                    End If
                Catch ex As Exception
                End Try

                view.Visibility = Visibility.Visible
                RefreshLabels(doc)

            End If

        End If

        ' Runs after every branch, so the dialog learns that Revit has finished with its request.
        If ExtApp.thisApp.EditScopeBoxOpt IsNot Nothing Then
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = False
        End If
    End Sub

    Private Sub CloseScopeBoxDialog(doc As Document)

        ' The option is reloaded from the document, so labels reflect what is stored and unsaved
        ' edits are dropped. If nothing is stored, the labels are removed instead.
        sbo = OptionTools.GetScopeBoxOptionForEdit(doc, sbo.ScopeBox)
        If sbo Is Nothing Then
            DeleteLabels(doc)
        Else
            RefreshLabels(doc)
        End If
        ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = False
        ExtApp.thisApp.EditScopeBoxOpt.Close()
    End Sub

    Private Sub DeleteLabels(doc As Document)
        Using t = New Transaction(doc, "Delete Scope Box Option Labels")
            t.Start()
            ' Labels are deleted from the view held in v.
            OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema(), v)
            t.Commit()
        End Using
    End Sub

    Private Sub RefreshLabels(doc As Document)
        Using t = New Transaction(doc, "Refresh Scope Box Option Labels")
            ' Any exception leaves the started transaction uncommitted. Revit rolls it back when
            ' the Using block disposes it, so old labels are not lost without new ones.
            Try
                t.Start()
                Dim l As New List(Of ScopeBoxOpt)
                l.Add(sbo)
                ' Existing option labels in the active view are cleared before sbo's labels are
                ' added, so repeated refreshes do not stack copies.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema(), doc.ActiveView)
                OptionLabelTools.AddScopeBoxOptionLabels(doc, l)
                t.Commit()
            Catch ex As Exception
            End Try
        End Using
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
