' Runs in Revit's API context when the text-option dialog's external event fires, performing the
' action in the request field against ExtApp.thisApp.EditTextOpt and its EditOpt and OriginalOpt.
' It follows the same save, close, refresh and pick-another flow as the property-option handler,
' with three differences: options are loaded without a PrepareForEdit step, every save reselects
' and relabels, and labels are always redrawn, with no view or ProjectInfo exception. A failed
' pick is reported in a message box. Every call ends by clearing WaitingForRevit on the dialog, if
' it still exists.
Imports System.Windows
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports CGVisions.Revit.XRAY.WPF


Public Class EditTextOptHandler
  Implements IExternalEventHandler

  ''' <summary>
  ''' Chooses the branch Execute takes; it is never reset here.
  ''' </summary>
  Public request As EditTextOptRequest

  Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
    Dim uidoc As UIDocument = app.ActiveUIDocument
    Dim doc As Document = uidoc.Document
    If request = EditTextOptRequest.RefreshLabels Then
      'a highlight change event probably occured
      Dim TmpOpt As TextOpt = ExtApp.thisApp.EditTextOpt.EditOpt
      RefreshLabels(doc, TmpOpt)
    ElseIf request = EditTextOptRequest.Save Then
      SaveOption(uidoc)
    ElseIf request = EditTextOptRequest.Close Then
      ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
      ExtApp.thisApp.EditTextOpt.Close()
    ElseIf request = EditTextOptRequest.SaveAndClose Then
      SaveOption(uidoc)
      ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
      ExtApp.thisApp.EditTextOpt.Close()
    ElseIf request = EditTextOptRequest.PickAnotherTextOpt Then
      Dim tmpview = ExtApp.thisApp.EditTextOpt
      Dim doit As Boolean = True
      ' A valid dirty option may be saved first, and declining still continues to the pick; an
      ' invalid one can only be discarded, and declining that cancels the pick.
      If tmpview.IsDirty Then
        If tmpview.IsValid Then
          If MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            SaveOption(uidoc)
          End If
        Else
          If MessageBox.Show("Discard changes to Text Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
            doit = False
          End If
        End If
      End If
      If doit Then
        tmpview.Visibility = Visibility.Hidden
        ' The handler and external event are kept before EditOpt is replaced, then reattached so
        ' the dialog keeps raising this event.
        Dim mh = tmpview.EditOpt.m_Handler
        Dim me1 = tmpview.EditOpt.m_ExEvent
        Try
          Dim sf1 As ISelectionFilter = New SelTextOptionFilter()
          Dim rf As Reference = uidoc.Selection.PickObject(ObjectType.Element, sf1, "Select Object to Add/Edit Text Option")
          Dim tmpElem As Element = doc.GetElement(rf)
          '*** the following select is needed to set focus on Revit model

          Dim selElemIds As List(Of ElementId) = New List(Of ElementId)
          selElemIds.Add(tmpElem.Id)
          uidoc.Selection.SetElementIds(selElemIds)
          uidoc.RefreshActiveView()
          tmpview.ActiveView = doc.ActiveView 'active view must be set prior to getting default and copying from it
          tmpview.EditOpt = OptionTools.GetTextOption(doc, tmpElem)
          tmpview.EditOpt.Elems.Add(tmpElem)
          ' OriginalOpt comes from a second lookup on the same element and serves as the unedited
          ' counterpart.
          tmpview.OriginalOpt = OptionTools.GetTextOption(doc, tmpview.EditOpt.Elem)
          tmpview.OriginalOpt.Elems.Add(tmpElem)
          tmpview.SelElemCount = tmpview.EditOpt.Elems.Count
          tmpview.EditOpt.SelCond = tmpview.EditOpt.Conditions(0)
          tmpview.EditOpt.m_Handler = mh
          tmpview.EditOpt.m_ExEvent = me1

        Catch ex As Exception
          ' Any failure, including a cancelled pick, is shown to the user, and the dialog is made
          ' visible again below.
          MsgBox(ex.Message)
        End Try
        tmpview.Visibility = Visibility.Visible
        RefreshLabels(doc, tmpview.EditOpt)
      End If
    End If
    If ExtApp.thisApp.EditTextOpt IsNot Nothing Then
      ExtApp.thisApp.EditTextOpt.WaitingForRevit = False
    End If

  End Sub

  Private Sub SaveOption(uidoc As UIDocument)
    Dim doc As Document = uidoc.Document
    Dim EditOpt As TextOpt = ExtApp.thisApp.EditTextOpt.EditOpt
    ' The save, reselection and label refresh are assimilated into one undoable step.
    Using tg As TransactionGroup = New TransactionGroup(doc, "Save Text Option")
      tg.Start()
      OptionTools.SaveTextOptions(doc, EditOpt)     ' new or changed
      ' After the save, the stored state becomes the new OriginalOpt baseline.
      ExtApp.thisApp.EditTextOpt.OriginalOpt = OptionTools.GetTextOption(doc, EditOpt.Elem)
      'prepare to reselect the elems, unless there is a different elem
      Dim SelIds As List(Of ElementId) = New List(Of ElementId)
      For Each tmp As Element In EditOpt.Elems
        ' Deleted elements are skipped, so only live ones are reselected.
        If tmp.IsValidObject Then
          SelIds.Add(tmp.Id)
        End If
      Next
      uidoc.Selection.SetElementIds(SelIds)       ' done inside transaction so label deletion and adding labels is only one group
      RefreshLabels(doc, EditOpt)
      tg.Assimilate()
    End Using
  End Sub

  Private Sub RefreshLabels(doc As Document, EditOpt As TextOpt)
    Dim tmpOpts As New List(Of TextOpt)
    tmpOpts.Add(EditOpt)

    Using trans As New Transaction(doc, "Refresh Text Option Labels")
      trans.Start()
      ' Removing every text-option label in the active view before adding this option's labels
      ' keeps only the edited option labelled.
      OptionLabelTools.DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, doc.ActiveView)
      OptionLabelTools.AddTextOptionLabels(doc, tmpOpts)
      trans.Commit()
    End Using
  End Sub

  Public Function GetName() As String Implements IExternalEventHandler.GetName

    Return Nothing

  End Function

End Class
