' Runs requests from the interior auto-dimension wall override window: refresh labels, save,
' close, and save-and-close. Saving runs inside a TransactionGroup that is assimilated, so its
' inner transactions become one undo step. After the override is written it is reloaded as the new
' original, and each of the original's views has its wall dimension mode updated. When the
' override's element is not the active view itself, the edited elements are selected and the
' labels are rebuilt. WaitingForRevit is cleared at the end of Execute whenever the window
' reference is set.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Class EditIntAutoDimWallOverrideHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Execute reads this when Revit runs the handler and uses it to choose a branch.
    ''' </summary>
    Public request As EditIntAutoDimWallOverrideRequest

    Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document
        Dim EditOpt As Models.IntAutoDimWallOverride

        If request = EditIntAutoDimWallOverrideRequest.RefreshLabels Then
            EditOpt = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride
            RefreshLabels(doc, EditOpt)

        ElseIf request = EditIntAutoDimWallOverrideRequest.Save Then
            SaveOption(uidoc)

        ElseIf request = EditIntAutoDimWallOverrideRequest.Close Then
            ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = False
            ExtApp.thisApp.EditIntAutoDimWallOverride.Close()

        ElseIf request = EditIntAutoDimWallOverrideRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = False
            ExtApp.thisApp.EditIntAutoDimWallOverride.Close()

        End If

        If Not ExtApp.thisApp.EditIntAutoDimWallOverride Is Nothing Then _
            ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = False

    End Sub

    ''' <summary>
    ''' Writes the override, reloads it as the window's original, and updates each of its views from
    ''' the window's project settings. When the element is not the active view, it also reselects
    ''' the edited elements and refreshes labels.
    ''' </summary>
    Private Sub SaveOption(ByVal uidoc As UIDocument)
        Dim doc As Document = uidoc.Document
        Dim EditOpt As Models.IntAutoDimWallOverride = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride

        Using t1 As New TransactionGroup(doc, "Save Interior Auto Dimension Wall Override")
            t1.Start()

            AutoDimTools.SaveIntAutoDimWallOverrides(doc, EditOpt)
            ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(EditOpt.Elem)
            ' The Description comes from the reloaded copy, so the edited copy shows the stored
            ' value.
            EditOpt.Description = ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Description

            ' remove dimension from views that are no longer included in the option
            For Each vm As Models.ViewModel In ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Views
                ' Each view receives the window's project wall mode, wall types, view groups and
                ' wall mode list.
                vm.UpdateWallInstanceDimMode(EditOpt.Elem, ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallMode,
                                         ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallTypes,
                                         ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimViewGroups,
                         ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallModes.ToList)
            Next

            ' Ids are compared by IntegerValue. When the override is on the active view itself,
            ' for example both ids being 1234, selection and labels are skipped.
            If EditOpt.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
                Dim ElemIds As New List(Of ElementId)
                For Each E As Element In EditOpt.Elems
                    If E.IsValidObject Then ElemIds.Add(E.Id)
                Next
                uidoc.Selection.SetElementIds(ElemIds)
                RefreshLabels(doc, EditOpt)
            End If

            ' Assimilate merges the group's transactions into one undo entry named after the
            ' group.
            t1.Assimilate()

        End Using ' t1 'transaction group  
    End Sub

    ''' <summary>
    ''' Clears every wall override label in the active view and adds labels for this one override.
    ''' Nothing happens when the override's element is the active view.
    ''' </summary>
    Private Sub RefreshLabels(ByVal doc As Document, ByVal EditOpt As Models.IntAutoDimWallOverride)

        If EditOpt.Elem.Id.IntegerValue <> doc.ActiveView.Id.IntegerValue Then
            Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim ProjSettings As Common.Models.ProjectSettings = Common.LotSpecXml.GetProjectSettings(lspecFile)

            Dim oEditOpts As New List(Of Models.IntAutoDimWallOverride)
            oEditOpts.Add(EditOpt)
            Using t As New Transaction(doc, "Refresh Option Labels")
                t.Start()
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.IntAutoDimWallOverrideLabelSchema, doc.ActiveView)
                OptionLabelTools.AddIntAutoDimWallOverrideLabels(doc, oEditOpts)
                t.Commit()
            End Using
        End If

    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
