Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Commands
' INPUTS:  SELECTION - one or more objects
' OUTPUTS:  Set of Object Options
'           Object Options added to Elements
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditObjectOption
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

        ' The pick prompt appears only when nothing usable is pre-selected in the active view.
        If selData.Count < 1 Then
            selData = SelectElems(customUIDoc, New SelObjectOptionFilter, "Select Object(s) to Add/Edit Object Option", False)
        End If

        ' A cancelled or empty pick ends the command without opening any dialog.
        If selData Is Nothing OrElse selData.Count < 1 Then
            Return Result.Cancelled
        End If

        Dim pOpts As List(Of ObjectOpt) = GetDistinctObjectOptions(selData)

        ' One distinct option opens the edit dialog. Several open a chooser, which also gets the
        ' total selected count.
        If pOpts.Count = 1 Then
            ' The selection is reapplied so the edited elements are highlighted. This is skipped
            ' when the option belongs to the active view itself.
            If Not pOpts.Item(0).Elem.Id.IntegerValue = uidoc.ActiveView.Id.IntegerValue Then
                Dim SelIds As New List(Of ElementId)
                For Each e As Element In selData
                    SelIds.Add(e.Id)
                Next
                customUIDoc.Selection.SetElementIds(SelIds)
                customUIDoc.RefreshActiveView()
            End If
            ExtApp.thisApp.ShowEditObjectOptDialog(commandData.Application, pOpts.Item(0))
        Else
            ExtApp.thisApp.ShowSelObjectOptDialog(commandData.Application, pOpts, selData.Count)
        End If

        Return Result.Succeeded


    End Function

End Class  ' class AddEditObjectOption
End Namespace 'LotSpec.Revit.Commands
