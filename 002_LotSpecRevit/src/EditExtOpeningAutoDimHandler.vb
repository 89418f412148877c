' Carries out edits to exterior opening auto-dimension options inside Revit's API context for the
' EditExtOpeningAutoDim window, which is reached through ExtApp.thisApp. The window sets request
' before raising the external event, and Execute dispatches it to a label refresh, a save, a
' close, a save-and-close, or picking another element. SaveOption writes the edited option inside
' one transaction group and reloads OriginalOpt from the model. It then calls RefreshLabels, which
' replaces the active view's option labels in its own transaction. At the end of each pass Execute
' clears the window's WaitingForRevit flag.
Imports LotSpec.Revit
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common
Imports LotSpec.Common.Tools
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Namespace Global.LotSpec.Revit
    Public Class EditExtOpeningAutoDimHandler
        Implements IExternalEventHandler
        ''' <summary>
        ''' The window sets this before raising the event, and it selects which branch Execute
        ''' takes.
        ''' </summary>
        Public request As EditExtOpeningAutoDimRequest
        Public cond As ExtOpeningAutoDimCond

        Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim doc As Document = uidoc.Document

            If request = EditExtOpeningAutoDimRequest.RefreshLabels Then
                Dim EditOpt As ExtOpeningAutoDim = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt
                RefreshLabels(doc, EditOpt)

            ElseIf request = EditExtOpeningAutoDimRequest.Save Then
                SaveOption(uidoc)

            ElseIf request = EditExtOpeningAutoDimRequest.Close Then
                ' The flag is cleared before closing the window; the reset at the end of Execute
                ' runs only if the window reference is still set.
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = False
                ExtApp.thisApp.EditExtOpeningAutoDim.Close()

            ElseIf request = EditExtOpeningAutoDimRequest.SaveAndClose Then
                SaveOption(uidoc)
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = False
                ExtApp.thisApp.EditExtOpeningAutoDim.Close()

            ElseIf request = EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt Then
                Dim vExtOpeningAutoDimOpt As EditExtOpeningAutoDim =
                    ExtApp.thisApp.EditExtOpeningAutoDim
                ' The handler and event are taken from the current option because EditOpt is
                ' replaced with a newly loaded option below. They are put back onto that option so
                ' later requests still reach this handler.
                Dim h As EditExtOpeningAutoDimHandler = vExtOpeningAutoDimOpt.EditOpt.m_Handler
                Dim ev As ExternalEvent = vExtOpeningAutoDimOpt.EditOpt.m_ExEvent
                Dim okToContinue As Boolean = True

                ' If there are unsaved edits and they are valid, the user is offered a save, and
                ' either answer continues. If they are invalid, the user is asked to discard them,
                ' and answering No cancels the pick.
                If vExtOpeningAutoDimOpt.IsDirty Then
                    If vExtOpeningAutoDimOpt.IsValid Then
                        Dim result As MessageBoxResult =
                            MessageBox.Show(
                                "Save changes to Exterior Auto Dimension Option?",
                                "Save?",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question
                            )

                        If result = MessageBoxResult.Yes Then SaveOption(uidoc)
                    Else
                        Dim result As MessageBoxResult =
                            MessageBox.Show(
                                "Discard changes to Exterior Auto Dimension Option?",
                                "Discard?",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question
                            )

                        If result = MessageBoxResult.No Then
                            okToContinue = False
                        End If
                    End If
                End If

                If okToContinue Then
                    ' The window is hidden so the user can pick in the model, and it is shown
                    ' again whether or not the pick succeeds.
                    vExtOpeningAutoDimOpt.Visibility = Visibility.Collapsed

                    ' Any exception is ignored here, including the one PickObject raises when the
                    ' user cancels. On a cancel nothing has changed yet.
                    Try
                        Dim filter As ISelectionFilter = New SelDoorWindowFilter()
                        Dim r As Reference =
                            uidoc.Selection.PickObject(
                                ObjectType.Element,
                                filter,
                                "Select Object to Add/Edit Exterior Auto Dimension Option"
                            )

                        ' The picked element becomes the Revit selection, so the element being
                        ' edited is highlighted.
                        Dim e As Element = doc.GetElement(r)
                        Dim list As New List(Of ElementId)
                        list.Add(e.Id)
                        uidoc.Selection.SetElementIds(list)

                        uidoc.RefreshActiveView()
                        vExtOpeningAutoDimOpt.EditOpt = AutoDimTools.GetExtOpeningAutoDim(doc, e)
                        vExtOpeningAutoDimOpt.EditOpt.Elems.Add(e)
                        vExtOpeningAutoDimOpt.EditOpt.PrepareForEdit(doc)

                        ' OriginalOpt is loaded the same way from EditOpt.Elem and serves as the
                        ' saved state to compare edits against.
                        vExtOpeningAutoDimOpt.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, vExtOpeningAutoDimOpt.EditOpt.Elem)
                        vExtOpeningAutoDimOpt.OriginalOpt.Elems.Add(e)
                        vExtOpeningAutoDimOpt.OriginalOpt.PrepareForEdit(doc)

                        vExtOpeningAutoDimOpt.SelElemCount = vExtOpeningAutoDimOpt.EditOpt.Elems.Count
                        ' This assumes the loaded option has at least one condition; an empty
                        ' collection throws, and the exception is swallowed by the catch.
                        vExtOpeningAutoDimOpt.SelCond = vExtOpeningAutoDimOpt.EditOpt.Conditions(0)

                        vExtOpeningAutoDimOpt.EditOpt.m_Handler = h
                        vExtOpeningAutoDimOpt.EditOpt.m_ExEvent = ev
                    Catch ex As Exception

                    End Try

                    vExtOpeningAutoDimOpt.Visibility = Visibility.Visible
                    ' Labels are redrawn for whichever option is now in EditOpt, the new one or,
                    ' after a cancel, the previous one.
                    RefreshLabels(doc, vExtOpeningAutoDimOpt.EditOpt)
                End If
            End If

            If Not ExtApp.thisApp.EditExtOpeningAutoDim Is Nothing Then
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = False
            End If
        End Sub

        Private Sub SaveOption(uidoc As UIDocument)
            Dim doc As Document = uidoc.Document
            Dim EditOpt As ExtOpeningAutoDim = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt

            ' The group joins the save and the label-refresh transaction, and Assimilate merges
            ' them into a single undo step.
            Using trans As New TransactionGroup(doc, "Save Exterior Opening Auto Dim")
                trans.Start()
                AutoDimTools.SaveExtOpeningAutoDims(doc, EditOpt)

                For Each cond As ExtOpeningAutoDimCond In EditOpt.Conditions
                    cond.ViewId = cond.SelView.Id
                Next

                ' OriginalOpt is reloaded from the model so it matches what was just saved, which
                ' leaves the edit no longer differing from it.
                ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, EditOpt.Elem)
                ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc)

                Dim list As New List(Of ElementId)
                For Each e As Element In EditOpt.Elems
                    ' Only elements that are still valid are put back into the Revit selection.
                    If e.IsValidObject Then list.Add(e.Id)
                Next

                uidoc.Selection.SetElementIds(list)
                RefreshLabels(doc, EditOpt)
                trans.Assimilate()
            End Using
        End Sub

        ''' <summary>
        ''' Every label of this schema is deleted from the active view, then labels are added only
        ''' for EditOpt, so just the option being edited stays labelled. The work runs in its own
        ''' transaction because both callers change the model; under SaveOption it sits inside the
        ''' group.
        ''' </summary>
        Private Sub RefreshLabels(doc As Document, EditOpt As ExtOpeningAutoDim)
            Dim OptionList As New List(Of ExtOpeningAutoDim)
            OptionList.Add(EditOpt)

            Using trans As New Transaction(doc, "Refresh Exterior Opening Auto Dim Labels")
                trans.Start()
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema(), doc.ActiveView)
                OptionLabelTools.AddExtOpeningAutoDimLabels(doc, OptionList)
                trans.Commit()
            End Using
        End Sub

        Public Function GetName() As String Implements IExternalEventHandler.GetName
            Return Nothing
        End Function
    End Class
End Namespace
