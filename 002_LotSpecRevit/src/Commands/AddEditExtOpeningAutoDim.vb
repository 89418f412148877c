' Adds or edits exterior opening auto-dimension settings for doors and windows. Preselected
' elements are narrowed to the door and window categories; if none remain, the user is prompted to
' pick with SelDoorWindowFilter. GetDistinctExtOpeningAutoDims groups the selection into distinct
' settings. One setting goes straight to the edit dialog, while several go to a selection dialog
' along with the element count.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditExtOpeningAutoDim
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute


        Dim uidoc As Document = commandData.Application.ActiveUIDocument.Document
        Dim customUIDoc As New UIDocument(uidoc)

        ' Option ??? Option 2 - Pre-select Graphic Elements in Model View
        ' Notes ?  Uses any selected GraphicElements, ignoring other elements
        '      ?  If GraphicElement Is selected, queries for sel objects prior to starting command
        '      ?  GraphicElements can be created [Room] or placed [DetailItem, ModelText]
        Dim selData As List(Of Element) = GetSelectionFromActiveView(customUIDoc)

        ' Looping over a ToList snapshot lets elements be removed from selData without breaking
        ' the enumeration. For example, a preselected wall and door leave only the door, so the
        ' picker below is skipped.
        For Each e As Element In selData.ToList
            ' Elements with no category are dropped before the Id comparison is reached.
            If e.Category Is Nothing OrElse (Not e.Category.Id.IntegerValue = New ElementId(BuiltInCategory.OST_Doors).IntegerValue AndAlso
                    Not e.Category.Id.IntegerValue = New ElementId(BuiltInCategory.OST_Windows).IntegerValue) Then
                selData.Remove(e)
            End If
        Next
        If selData.Count < 1 Then
            selData = SelectElems(customUIDoc, New SelDoorWindowFilter, "Select Object(s) to Add/Edit Exterior Opening Auto Dimension", False)
        End If

        ' SelectElems can yield Nothing or an empty list, and both are treated as a cancel.
        If selData Is Nothing OrElse selData.Count < 1 Then
            Return Result.Cancelled
        End If

        Dim pOpts As List(Of ExtOpeningAutoDim) = GetDistinctExtOpeningAutoDims(uidoc, selData)

        If pOpts.Count = 1 Then
            Dim SelIds As New List(Of ElementId)
            For Each e As Element In selData
                SelIds.Add(e.Id)
            Next
            ' With a single shared setting, the selection is replaced by the whole set, so the
            ' view highlights every element the edit applies to.
            customUIDoc.Selection.SetElementIds(SelIds)
            customUIDoc.RefreshActiveView()
            ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(commandData.Application, pOpts.Item(0))
        Else
            ExtApp.thisApp.ShowSelExtOpeningAutoDimDialog(commandData.Application, pOpts, selData.Count)
        End If


        Return Result.Succeeded


    End Function

End Class  ' class AddEditExtOpeningAutoDim
End Namespace 'LotSpec.Revit.Commands
