' Runs on Revit's API thread as an external event handler for a modeless transform-option editing
' window, and carries out the one action named by the request field. The window reaches it through
' the shared ExtApp.thisApp.EditTransformOpt object: it sets request (and cond when picking
' planes) and then raises the event. Plane picks write their results into cond, while the save,
' label refresh and option-switch paths read and replace the window's EditOpt and OriginalOpt. The
' window is hidden during each interactive pick and shown again afterwards, and the window's
' WaitingForRevit flag is cleared at the end of every run.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models

Public Class EditTransOptHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Read once per Execute to choose a branch; a value that matches no branch does nothing beyond
    ''' clearing WaitingForRevit.
    ''' </summary>
    Public request As EditTransOptRequest
    ''' <summary>
    ''' Receives the picked rotation or mirror planes and their "Set" flags; it is left untouched
    ''' when a pick is cancelled or rejected.
    ''' </summary>
    Public cond As TransformOptCond

    Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        If request = EditTransOptRequest.SelRotatePlanes Then
            ' Hiding the window lets the user click in the model view; it is made visible again
            ' after both Try blocks, whether or not the picks succeeded.
            ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Collapsed
            Dim SelFltr As ISelectionFilter = New SelReferencePlaneFilter
            ' Cancelling either pick throws out of PickObject; the empty Catch blocks end the
            ' action quietly with cond unchanged.
            Try
                Dim Ref As Reference = uidoc.Selection.PickObject(ObjectType.Element, SelFltr, "Select First Reference Plane")
                Dim RefPlane1 As Element = doc.GetElement(Ref)
                Try
                    Dim Ref2 As Reference = uidoc.Selection.PickObject(ObjectType.Element, SelFltr, "Select Second Reference Plane")
                    Dim RefPlane2 As Element = doc.GetElement(Ref2)
                    ' Picking the same plane twice is rejected with the same message as two planes
                    ' that do not meet.
                    If Ref.ElementId <> Ref2.ElementId Then
                        Dim LineFromFirstRefPlane As Line = ProjectTools.GetLineFromRefPlane(RefPlane1)
                        Dim LineFromSecondRefPlane As Line = ProjectTools.GetLineFromRefPlane(RefPlane2)
                        ' The planes are stored only when GetIntersect returns a point; a Nothing
                        ' result is reported to the user as non-intersecting planes.
                        Dim Intercept As XYZ = ProjectTools.GetIntersect(LineFromFirstRefPlane, LineFromSecondRefPlane)
                        If Not Intercept Is Nothing Then
                            cond.RotatePlane1 = RefPlane1
                            cond.RotatePlane2 = RefPlane2
                            cond.RotatePlanesSet = True
                        Else
                            TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                        End If
                    Else
                        TaskDialog.Show("Improper Selection", "Reference Planes must intersect.")
                    End If
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try
            ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Visible
        ElseIf request = EditTransOptRequest.SelMirrorPlane Then
            ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Collapsed
            Dim SelFltr As ISelectionFilter = New SelReferencePlaneFilter
            Try
                Dim Ref As Reference = uidoc.Selection.PickObject(ObjectType.Element, SelFltr, "Select Reference Plane")
                Dim RefPlane As Element = doc.GetElement(Ref)
                ' A single pick is enough here, and no geometry check is made on the chosen plane.
                cond.MirrorPlane = RefPlane
                cond.MirrorPlaneSet = True
            Catch ex As Exception

            End Try

            ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Visible
        ElseIf request = EditTransOptRequest.RefreshLabels Then
            Dim EditOpt As TransformOpt = ExtApp.thisApp.EditTransformOpt.EditOpt
            RefreshLabels(doc, EditOpt)

        ElseIf request = EditTransOptRequest.Save Then
            SaveOption(uidoc)
        ElseIf request = EditTransOptRequest.Close Then
            ' The flag is cleared before Close, so the window is not left marked as busy while it
            ' closes.
            ExtApp.thisApp.EditTransformOpt.WaitingForRevit = False
            ExtApp.thisApp.EditTransformOpt.Close()
        ElseIf request = EditTransOptRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditTransformOpt.WaitingForRevit = False
            ExtApp.thisApp.EditTransformOpt.Close()
        ElseIf request = EditTransOptRequest.PickAnotherTransformOpt Then
            With ExtApp.thisApp.EditTransformOpt
                Dim ProceedWithPick As Boolean = True
                ' A clean option goes straight to the pick. A dirty, valid one offers to save, and
                ' either answer continues. A dirty, invalid one asks to discard, and answering No
                ' cancels the pick.
                If .IsDirty Then
                    If .IsValid Then
                        If MessageBox.Show("Save changes to Transform Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            SaveOption(uidoc)
                        End If
                    Else
                        If MessageBox.Show("Discard changes to Transform Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                            ProceedWithPick = False
                        End If
                    End If
                End If
                If ProceedWithPick Then
                    .Visibility = Visibility.Collapsed
                    ' EditOpt is about to be replaced by a freshly loaded object, so the handler
                    ' and event are captured first and re-attached afterwards, letting the window
                    ' keep raising this same event.
                    Dim m_Handler As EditTransOptHandler = .EditOpt.m_Handler
                    Dim m_ExEvent As ExternalEvent = .EditOpt.m_ExEvent
                    Try
                        Dim objFltr As ISelectionFilter = New SelObjectOptionFilter
                        Dim NewOptionRef As Reference = uidoc.Selection.PickObject(ObjectType.Element, objFltr, "Select Object to Add/Edit Transform Option")
                        Dim NewOptionelem As Element = doc.GetElement(NewOptionRef)
                        Dim newElemIds As New List(Of ElementId)
                        newElemIds.Add(NewOptionelem.Id)
                        uidoc.Selection.SetElementIds(newElemIds)

                        uidoc.RefreshActiveView()
                        .ActiveView = doc.ActiveView
                        ' GetTransformOption is called a second time for OriginalOpt so that the
                        ' two objects are separate, and edits to EditOpt do not touch the
                        ' reference copy.
                        .EditOpt = OptionTools.GetTransformOption(doc, NewOptionelem)
                        .EditOpt.Elems.Add(NewOptionelem)
                        .OriginalOpt = OptionTools.GetTransformOption(doc, .EditOpt.Elem)
                        .OriginalOpt.Elems.Add(NewOptionelem)
                        .SelElemCount = .EditOpt.Elems.Count
                        ' The first condition becomes the selected one; any exception from the
                        ' pick or the loading is shown in a message box, and the window is still
                        ' re-shown.
                        .SelCond = .EditOpt.Conditions(0)
                        .EditOpt.m_Handler = m_Handler
                        .EditOpt.m_ExEvent = m_ExEvent
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                    .Visibility = Visibility.Visible
                    ' Runs even after a failed or cancelled pick, and then redraws labels for
                    ' whichever option EditOpt still holds.
                    RefreshLabels(doc, .EditOpt)
                End If
            End With
        End If

        ' Checked for Nothing because this step follows every branch, including the ones that
        ' close the window.
        If Not ExtApp.thisApp.EditTransformOpt Is Nothing Then
            ExtApp.thisApp.EditTransformOpt.WaitingForRevit = False
        End If
    End Sub

    ''' <summary>
    ''' The group wraps the transactions run by SaveTransformOptions and RefreshLabels, and
    ''' Assimilate merges them into one undo entry named "Save Transform Option".
    ''' </summary>
    Private Sub SaveOption(ByVal uidoc As UIDocument)
        Dim doc As Document = uidoc.Document
        Dim EditOpt As TransformOpt = ExtApp.thisApp.EditTransformOpt.EditOpt
        Using SaveTransOpt As New TransactionGroup(doc, "Save Transform Option")
            SaveTransOpt.Start()
            OptionTools.SaveTransformOptions(doc, EditOpt)
            ' OriginalOpt is reloaded from the newly saved data, so afterwards it matches what is
            ' stored in the document.
            ExtApp.thisApp.EditTransformOpt.OriginalOpt = OptionTools.GetTransformOption(doc, EditOpt.Elem)

            Dim NewElemIds As New List(Of ElementId)
            For Each elem As Element In EditOpt.Elems
                ' Elements that the save deleted or invalidated are skipped, so SetElementIds
                ' receives only live ids.
                If elem.IsValidObject Then
                    NewElemIds.Add(elem.Id)
                End If
            Next
            uidoc.Selection.SetElementIds(NewElemIds)
            RefreshLabels(doc, EditOpt)
            SaveTransOpt.Assimilate()
        End Using
    End Sub

    ''' <summary>
    ''' Clears the transform-option labels in the active view for this schema, then adds labels only
    ''' for the one edited option, which is wrapped in a single-item list because
    ''' AddTransformOptionLabels takes a list.
    ''' </summary>
    Private Sub RefreshLabels(ByVal doc As Document, ByVal EditOpt As TransformOpt)
        Dim EditOpts As New List(Of TransformOpt)
        EditOpts.Add(EditOpt)
        Using RefreshLabelsTrans As New Transaction(doc, "Refresh Transform Option Labels")
            RefreshLabelsTrans.Start()
            OptionLabelTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema(), doc.ActiveView)
            OptionLabelTools.AddTransformOptionLabels(doc, EditOpts)
            RefreshLabelsTrans.Commit()
        End Using
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
