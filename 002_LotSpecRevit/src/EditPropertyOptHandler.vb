' Runs inside Revit's API context when the property-option dialog's external event fires, and does
' the work named by the request field, which must be set before the event is raised. Save, close,
' refresh-labels and pick-another requests all read or replace the dialog's EditOpt and
' OriginalOpt through ExtApp.thisApp.EditPropertyOpt. Label refreshes clear the active view's
' property-option labels and redraw them for the single option being edited. Every call ends by
' clearing WaitingForRevit on the dialog, if it still exists, so the dialog knows Revit has
' finished.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports System.Windows

Public Class EditPropertyOptHandler
  Implements IExternalEventHandler

  ''' <summary>
  ''' Chooses the branch Execute takes; it is read on every call and never reset here, so the same
  ''' action repeats if the event is raised again without setting it.
  ''' </summary>
  Public request As EditPropertyOptRequest

  Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
    Dim uidoc As UIDocument = app.ActiveUIDocument
    Dim doc As Document = uidoc.Document
    If request = EditPropertyOptRequest.RefreshLabels Then
      'a highlight change event probably occured
      Dim EditOpt As PropertyOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt
      RefreshLabels(doc, EditOpt)

    ElseIf request = EditPropertyOptRequest.Save Then
      SaveOption(uidoc)
    ElseIf request = EditPropertyOptRequest.Close Then
      ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
      ExtApp.thisApp.EditPropertyOpt.Close()
    ElseIf request = EditPropertyOptRequest.SaveAndClose Then
      ' Saving comes before closing so the save still reads the dialog's EditOpt.
      SaveOption(uidoc)
      ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
      ExtApp.thisApp.EditPropertyOpt.Close()
    ElseIf request = EditPropertyOptRequest.PickAnotherPropertyOpt Then
      Dim tmpview = ExtApp.thisApp.EditPropertyOpt
      ' The handler and external event are taken from the current option because EditOpt is
      ' replaced below by a newly loaded option; they are attached to it again at the end so the
      ' dialog keeps raising this same event.
      Dim eh As EditPropertyOptHandler = tmpview.EditOpt.m_Handler
      Dim ee As ExternalEvent = tmpview.EditOpt.m_ExEvent
      Dim doit As Boolean = True
      ' Unsaved changes: a valid option may be saved (No skips the save but still picks), while an
      ' invalid option can only be discarded, and answering No to discarding cancels the pick.
      If tmpview.IsDirty Then
        If tmpview.IsValid Then
          If MessageBox.Show("Save changes to Property Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            SaveOption(uidoc)
          End If
        Else
          If MessageBox.Show("Discard changes to Property Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
            doit = False
          End If
        End If
      End If
      If doit Then
        ' The dialog is hidden so the user can pick in the model.
        tmpview.Visibility = Visibility.Hidden
        Try
          Dim sf1 As ISelectionFilter = New SelObjectOptionFilter()
          Dim rf As Reference = uidoc.Selection.PickObject(ObjectType.Element, sf1, "Select Object to Add/Edit Property Option")
          Dim tmpElem As Element = doc.GetElement(rf)
          '*** the following select is needed to set focus on Revit model

          Dim selElemIds As List(Of ElementId) = New List(Of ElementId)
          selElemIds.Add(tmpElem.Id)
          uidoc.Selection.SetElementIds(selElemIds)
          uidoc.RefreshActiveView()
          tmpview.ActiveView = doc.ActiveView 'active view must be set prior to getting default and copying from it
          tmpview.EditOpt = OptionTools.GetPropertyOption(doc, tmpElem, False)
          tmpview.EditOpt.Elems.Add(tmpElem)
          tmpview.EditOpt.PrepareForEdit(doc)
          ' OriginalOpt is loaded by a second lookup and prepared the same way, giving an unedited
          ' counterpart to EditOpt.
          tmpview.OriginalOpt = OptionTools.GetPropertyOption(doc, tmpview.EditOpt.Elem, False)
          tmpview.OriginalOpt.Elems.Add(tmpElem)
          tmpview.OriginalOpt.PrepareForEdit(doc)
          tmpview.SelElemCount = tmpview.EditOpt.Elems.Count
          ' Editing starts on the option's first condition.
          tmpview.EditOpt.SelCond = tmpview.EditOpt.Conditions(0)
          tmpview.EditOpt.m_Handler = eh
          tmpview.EditOpt.m_ExEvent = ee

        Catch ex As Exception
        End Try
        ' The dialog reappears whether or not the pick succeeded, and labels are redrawn for
        ' whatever EditOpt now holds.
        tmpview.Visibility = Visibility.Visible
        RefreshLabels(doc, tmpview.EditOpt)
      End If
    End If
    If ExtApp.thisApp.EditPropertyOpt IsNot Nothing Then
      ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = False
    End If

  End Sub

  Private Sub SaveOption(uidoc As UIDocument)
    Dim doc As Document = uidoc.Document
    Dim EditOpt As PropertyOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt
    ' The transaction group merges the save and the label refresh into one undoable step.
    Using tg As TransactionGroup = New TransactionGroup(doc, "Save Property Option")
      tg.Start()
      OptionTools.SavePropertyOptions(doc, EditOpt)     ' new or changed
      ' OriginalOpt is re-read after saving so the saved state becomes the new unedited baseline.
      ExtApp.thisApp.EditPropertyOpt.OriginalOpt = OptionTools.GetPropertyOption(doc, EditOpt.Elem, False)
      'prepare to reselect the elems, unless there is a different elem
      If TypeOf EditOpt.Elem IsNot View AndAlso TypeOf EditOpt.Elem Is ProjectInfo = False Then
        Dim SelIds As List(Of ElementId) = New List(Of ElementId)
        For Each tmp As Element In EditOpt.Elems
          ' Elements deleted since they were collected fail IsValidObject and are left out of the
          ' selection.
          If tmp.IsValidObject Then
            SelIds.Add(tmp.Id)
          End If
        Next
        uidoc.Selection.SetElementIds(SelIds)       ' done inside transaction so label deletion and adding labels is only one group
        RefreshLabels(doc, EditOpt)
      End If
      tg.Assimilate()
    End Using
  End Sub

  Private Sub RefreshLabels(doc As Document, EditOpt As PropertyOpt)
    ' Nothing is drawn when the edited element is the active view itself or ProjectInfo; for
    ' example, editing the options of the open view skips labels.
    If EditOpt.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue AndAlso TypeOf EditOpt.Elem Is ProjectInfo = False Then
      Dim tmpOpts As New List(Of PropertyOpt)
      tmpOpts.Add(EditOpt)

      Using trans As New Transaction(doc, "Refresh Property Option Labels")
        trans.Start()
        ' All property-option labels in the active view are deleted first, so labels left from a
        ' previously edited option disappear and only this option's labels are added back.
        OptionLabelTools.DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, doc.ActiveView)
        OptionLabelTools.AddPropertyOptionLabels(doc, tmpOpts)
        trans.Commit()
      End Using
    End If
  End Sub

  Public Function GetName() As String Implements IExternalEventHandler.GetName

    Return Nothing

  End Function

End Class
