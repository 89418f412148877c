Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditPropertyOption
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
        ' The prompt appears only when no element is pre-selected in the active view.
        If selData.Count < 1 Then
            selData = SelectElems(customUIDoc, New SelObjectOptionFilter, "Select Object(s) to Add/Edit Property Option", False)
        End If
        If selData Is Nothing OrElse selData.Count < 1 Then
            Return Result.Cancelled
        End If

        Dim pOpts As List(Of PropertyOpt) = GetDistinctPropertyOptions(uidoc, selData)

        ' A single distinct option always has its elements reselected before the edit dialog
        ' opens.
        If pOpts.Count = 1 Then
            Dim SelIds As New List(Of ElementId)
            For Each e As Element In selData
                SelIds.Add(e.Id)
            Next
            customUIDoc.Selection.SetElementIds(SelIds)
            customUIDoc.RefreshActiveView()
            ExtApp.thisApp.ShowEditPropertyOptDialog(commandData.Application, pOpts.Item(0))
        Else
            ' The chooser lists options by the first element's category name, then by element
            ' count, both ascending. For example, two Doors options holding 1 and 3 elements come
            ' before any Walls option.
            pOpts = (From opt In pOpts Order By opt.Elem.Category.Name, opt.Elems.Count).ToList
            ExtApp.thisApp.ShowSelPropertyOptDialog(commandData.Application, pOpts, selData.Count)
        End If


        Return Result.Succeeded


    End Function

End Class  ' class AddEditPropertyOption
End Namespace 'LotSpec.Revit.Commands
