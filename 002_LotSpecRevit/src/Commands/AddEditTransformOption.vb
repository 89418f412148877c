' Adds or edits transform options on elements taken from the active view's selection or, if that
' is empty, picked with SelObjectOptionFilter. GetDistinctTransformOptions reduces the elements to
' distinct options. One option opens the edit dialog directly, while two or more open a selection
' dialog that also receives the element count.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditTransformOption
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute

        Dim uidoc As Document = commandData.Application.ActiveUIDocument.Document
        Dim customUIDoc As New UIDocument(uidoc)

        Dim selData As List(Of Element) = GetSelectionFromActiveView(customUIDoc)
        If selData.Count < 1 Then
            selData = SelectElems(customUIDoc, New SelObjectOptionFilter, "Select Object(s) to Add/Edit Transform Option", False)
        End If
        ' A cancelled picker may return Nothing, so the Nothing test must come before Count.
        If selData Is Nothing OrElse selData.Count < 1 Then
            Return Result.Cancelled
        End If

        Dim tOpts As List(Of TransformOpt) = GetDistinctTransformOptions(uidoc, selData)

        If tOpts.Count = 1 Then
            Dim SelIds As New List(Of ElementId)
            For Each e As Element In selData
                SelIds.Add(e.Id)
            Next
            ' Reselecting every element before the edit dialog keeps the view's highlight in line
            ' with the elements the single option covers.
            customUIDoc.Selection.SetElementIds(SelIds)
            customUIDoc.RefreshActiveView()
            ExtApp.thisApp.ShowEditTransOptDialog(commandData.Application, tOpts.Item(0))
        Else
            ExtApp.thisApp.ShowSelTransOptDialog(commandData.Application, tOpts, selData.Count)
        End If


        Return Result.Succeeded

    End Function

End Class  ' class AddEditTransformOption
End Namespace 'LotSpec.Revit.Commands
