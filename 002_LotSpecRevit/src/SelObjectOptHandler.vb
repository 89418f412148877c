Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports CGVisions.Revit.XRAY.WPF


Public Class SelObjectOptHandler
  Implements IExternalEventHandler

  Public request As SelObjectOptRequest
  Private schem As Object
  Public Sub New()
    ' The object option schema is fetched once and reused for every GetEntity and DeleteEntity
    ' call.
    schem = MySchemas.ObjectOptionSchema()
  End Sub

  Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
    Dim uidoc As UIDocument = app.ActiveUIDocument
    Dim doc As Document = uidoc.Document
    Select Case request
      Case SelObjectOptRequest.SelChanged
        'A selection changed event probably occured
        Using tg As TransactionGroup = New TransactionGroup(doc, "Select Object Option")
          tg.Start()
          'even though the select was done from the control inside the view, 
          'that controls code will raise the mainview events and pass this here
          ' Labels are redrawn only while some option still has elements; otherwise the dialog has
          ' already been closed.
          If RefreshSelection(uidoc) Then
            RefreshLabels(doc, ExtApp.thisApp.SelObjectOpt.SelOpt)
          End If
          tg.Assimilate()
        End Using
      Case SelObjectOptRequest.RemoveOpt
        'remove the current SelOpt, then reselect it
        Dim removedOpt As ObjectOpt = ExtApp.thisApp.SelObjectOpt.SelOpt
        Using tg As TransactionGroup = New TransactionGroup(doc, "Remove Object Option")
          tg.Start()
          Using trans As New Transaction(uidoc.Document, "Remove Object Option")
            trans.Start()
            For Each tmpElem As Element In removedOpt.Elems
              ' Only elements that actually carry the entity are changed.
              If tmpElem.GetEntity(schem).IsValid Then
                tmpElem.DeleteEntity(schem)
              End If
            Next
            trans.Commit()
          End Using

          'next find another opt with same options (no name)
          Dim tmpNewOpt As ObjectOpt = Nothing
          ' Elements of the removed option move to the first other option with an empty Rule, or to a
          ' new option if there is none.
          Dim tmpNameOpts = ExtApp.thisApp.SelObjectOpt.Opts.Where(
                          Function(TmpOpt) TmpOpt IsNot removedOpt AndAlso String.IsNullOrEmpty(TmpOpt.Rule)).ToList
          If tmpNameOpts.Count > 0 Then
            tmpNewOpt = tmpNameOpts(0)
            For Each tmpElem In removedOpt.Elems
              tmpNewOpt.Elems.Add(tmpElem)
            Next
          Else
            tmpNewOpt = New ObjectOpt
            tmpNewOpt.Elems = New ObservableCollection(Of Element)(removedOpt.Elems.ToList)
            ExtApp.thisApp.SelObjectOpt.Opts.Add(tmpNewOpt)

          End If
          ' SelOpt is switched before the old option leaves Opts, so it never points at a removed
          ' option.
          ExtApp.thisApp.SelObjectOpt.SelOpt = tmpNewOpt
          ExtApp.thisApp.SelObjectOpt.Opts.Remove(removedOpt)

          '*** the following select is needed to set focus on Revit model (could also be done in view)
          Dim SelIds As List(Of ElementId) = New List(Of ElementId)
          For Each tmp As Element In tmpNewOpt.Elems
            If tmp.IsValidObject Then
              SelIds.Add(tmp.Id)
            End If
          Next
          uidoc.Selection.SetElementIds(SelIds)
          RefreshLabels(doc, tmpNewOpt)
          tg.Assimilate()
        End Using
      ' The edit dialog is opened with the current option before this picker is closed.
      Case SelObjectOptRequest.ShowEditDialog
        Dim tmpOpt As ObjectOpt = ExtApp.thisApp.SelObjectOpt.SelOpt
        ExtApp.thisApp.ShowEditObjectOptDialog(app, tmpOpt)
        ExtApp.thisApp.SelObjectOpt.WaitingForRevit = False
        ExtApp.thisApp.SelObjectOpt.Close()
    End Select


    If ExtApp.thisApp.SelObjectOpt IsNot Nothing Then
      ExtApp.thisApp.SelObjectOpt.WaitingForRevit = False
    End If


  End Sub

  Private Sub RefreshLabels(doc As Document, SelOpt As ObjectOpt)
    Dim tmpOpts As New List(Of ObjectOpt)
    tmpOpts.Add(SelOpt)

    Using trans As New Transaction(doc, "Refresh Option Labels")
      trans.Start()
      OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema, doc.ActiveView)
      OptionLabelTools.AddObjectOptionLabels(doc, tmpOpts)
      trans.Commit()
    End Using
  End Sub

  Private Function RefreshSelection(uidoc As UIDocument) As Boolean
    Dim tmpview As SelObjectOpt = ExtApp.thisApp.SelObjectOpt

    Dim tmpOpts As ObservableCollection(Of ObjectOpt) = tmpview.Opts
    Dim tmpCurrentSelOpt As ObjectOpt = tmpview.SelOpt
    Dim tmpSelRemoveOpts As New List(Of ObjectOptBase)

    For Each tmpOpt As ObjectOptBase In tmpOpts
      Dim DelList As List(Of Element) = New List(Of Element)
      For Each tmp As Element In tmpOpt.Elems
        ' Elements that were deleted or have no Location are dropped from their option.
        If tmp.IsValidObject = False OrElse tmp.Location Is Nothing Then
          DelList.Add(tmp) ' not sure if deleted elements can be in the same pass
        End If
      Next
      ' Removals run after the loop because a collection cannot change while it is being
      ' enumerated.
      For Each tmp As Element In DelList
        tmpOpt.Elems.Remove(tmp)
      Next
      ' An option left with no elements is removed from Opts after the loop.
      If tmpOpt.Elems.Count < 1 Then
        tmpSelRemoveOpts.Add(tmpOpt)
      End If

    Next


    For Each tmpOpt As ObjectOptBase In tmpSelRemoveOpts
      tmpOpts.Remove(tmpOpt)
    Next

    If tmpOpts.Count > 0 Then
      Dim tmpCount As Integer = 0
      For Each tmpOpt As ObjectOptBase In tmpOpts
        tmpCount += tmpOpt.Elems.Count
      Next
      ' SelElemCount totals all remaining options: options with 3 and 2 elements, with one of them
      ' deleted, give 4.
      tmpview.SelElemCount = tmpCount
    Else
      ' With no options left, the dialog closes and False tells the caller to skip labels.
      tmpview.Close()
      Return False
    End If

    ' If the current option was emptied, the first remaining option becomes current.
    If tmpCurrentSelOpt.Elems.Count < 1 Then
      tmpCurrentSelOpt = tmpOpts(0)
      tmpview.SelOpt = tmpCurrentSelOpt
    End If

    Dim SelIds As List(Of ElementId) = New List(Of ElementId)
    For Each tmp As Element In tmpCurrentSelOpt.Elems
      SelIds.Add(tmp.Id)
    Next
    uidoc.Selection.SetElementIds(SelIds)
    uidoc.RefreshActiveView()
    Return True

  End Function

  Public Function GetName() As String Implements IExternalEventHandler.GetName

    Return Nothing

  End Function

End Class
