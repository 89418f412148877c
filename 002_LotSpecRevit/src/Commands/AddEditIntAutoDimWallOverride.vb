' Adds or edits interior auto-dimension wall overrides on selected walls. It only does so once a
' lotspec XML path is set and the file exists; otherwise it shows an information message and still
' returns Succeeded. Walls come from the active view's selection, or from a picker with
' SelWallFilter when none are preselected. GetDistinctIntAutoDimWallOverrides groups them: a
' single override opens the edit dialog, and several open a selection dialog with the wall count.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditIntAutoDimWallOverride
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute

        Dim uidoc As Document = commandData.Application.ActiveUIDocument.Document
        Dim customUIDoc As New UIDocument(uidoc)

        Dim xmlDoc = LotSpecDefaults.GetLotSpecXML(uidoc)

        If Not String.IsNullOrEmpty(xmlDoc) AndAlso IO.File.Exists(xmlDoc) Then
            Dim selData As List(Of Element) = GetSelectionFromActiveView(customUIDoc, BuiltInCategory.OST_Walls)

            If selData.Count < 1 Then
                selData = SelectElems(customUIDoc, New SelWallFilter, "Select Wall(s) to Add/Edit Wall Override", False)
            End If

            ' Nothing and an empty list are checked separately, and both cancel the command
            ' without showing a dialog.
            If selData Is Nothing Then
                Return Result.Cancelled
            End If

            If selData.Count < 1 Then
                Return Result.Cancelled
            End If

            Dim pOpts As List(Of IntAutoDimWallOverride) = GetDistinctIntAutoDimWallOverrides(selData)

            If pOpts.Count = 1 Then
                ' The selection is replaced only when the override's element is not the active
                ' view itself. An override on the view leaves the current selection untouched.
                If Not pOpts.Item(0).Elem.Id.IntegerValue = uidoc.ActiveView.Id.IntegerValue Then
                    Dim SelIds As New List(Of ElementId)
                    For Each e As Element In selData
                        SelIds.Add(e.Id)
                    Next
                    customUIDoc.Selection.SetElementIds(SelIds)
                    customUIDoc.RefreshActiveView()
                End If
                ExtApp.thisApp.ShowEditIntAutoDimWallOverrideDialog(commandData.Application, pOpts.Item(0))
            Else
                ExtApp.thisApp.ShowSelIntAutoDimWallOverrideDialog(commandData.Application, pOpts, selData.Count)
            End If
        Else

            System.Windows.MessageBox.Show("Please use LotSpec Settings tool to establish lotspec.xml file prior to using this tool.",
                            "LotSpec", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)

        End If

        Return Result.Succeeded

    End Function

End Class  ' class AddEditIntAutoDimWallOverride
End Namespace 'LotSpec.Revit.Commands
