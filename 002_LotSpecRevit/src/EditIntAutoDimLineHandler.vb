' Runs requests from the interior auto-dimension line editor window, reached through
' ExtApp.thisApp, in Revit's API context. Execute branches on request. Saving writes the edited
' line and then reloads both the edited and the original copies from the document. Picking loads
' another line into the window. Refreshing labels deletes this schema's labels in the active view
' and adds labels for the edited line only. The window is hidden during picks, and its
' WaitingForRevit flag is cleared at the end of Execute whenever the window reference is set.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Public Class EditIntAutoDimLineHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Execute reads this when Revit runs the handler and uses it to choose a branch.
    ''' </summary>
    Public request As EditIntAutoDimLineRequest

    Public Sub Execute(ByVal app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        If request = EditIntAutoDimLineRequest.RefreshLabels Then
            RefreshLabels(doc)

        ElseIf request = EditIntAutoDimLineRequest.Save Then
            SaveOption(uidoc)

        ElseIf request = EditIntAutoDimLineRequest.Close Then
            ' The flag is cleared before Close so the window does not stay in its waiting state
            ' while it closes.
            ExtApp.thisApp.EditIntAutoDimLine.WaitingForRevit = False
            ExtApp.thisApp.EditIntAutoDimLine.Close()

        ElseIf request = EditIntAutoDimLineRequest.SaveAndClose Then
            SaveOption(uidoc)
            ExtApp.thisApp.EditIntAutoDimLine.WaitingForRevit = False
            ExtApp.thisApp.EditIntAutoDimLine.Close()

        ElseIf request = EditIntAutoDimLineRequest.SelectDimensionLine Then
            Dim picked As Element = PickLine(uidoc, New SelIntDimRefLineFilter, "Select Detail Line")
            If picked IsNot Nothing Then
                ' Loaded as ShowEditIntAutoDimLineDialog loads the first picked line.
                Dim V As Views.EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine
                ' The original copy is read back by the edited copy's DimensionLineId. SaveOption
                ' later passes it to SaveIntAutoDimLine alongside the edited copy.
                V.IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(picked, True)
                V.OriginalIntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(V.IntAutoDimLine.DimensionLineId), False)
                ' First throws unless ExteriorOrientations has an entry whose Value equals the
                ' loaded line's ExteriorOrientation.
                V.SelExteriorOrientation = V.ExteriorOrientations.First(Function(o) o.Value = V.IntAutoDimLine.ExteriorOrientation)
                RefreshLabels(doc)
            End If

        ElseIf request = EditIntAutoDimLineRequest.SelectOffsetLine Then
            Dim picked As Element = PickLine(uidoc, New SelDetailLineFilter, "Select Offset Line")
            ' Only the in-memory model changes here; nothing reaches the document until a save
            ' request.
            If picked IsNot Nothing Then ExtApp.thisApp.EditIntAutoDimLine.IntAutoDimLine.OffsetLineId = picked.Id

        ElseIf request = EditIntAutoDimLineRequest.RemoveOffsetLine Then
            ' InvalidElementId marks the line as having no offset line. This also changes only the
            ' in-memory model.
            ExtApp.thisApp.EditIntAutoDimLine.IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId

        ElseIf request = EditIntAutoDimLineRequest.RemoveAll Then
            ' Saves with no original and True, then deletes this schema's labels from the active
            ' view in a separate transaction.
            AutoDimTools.SaveIntAutoDimLine(doc, ExtApp.thisApp.EditIntAutoDimLine.IntAutoDimLine, Nothing, True)
            Using t As New Transaction(doc, "Remove Interior Auto Dimension Labels")
                t.Start()
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.IntAutoDimLineLabelsSchema, doc.ActiveView)
                t.Commit()
            End Using
            ' Closed without the save prompt, which would write the removed data back.
            ExtApp.thisApp.EditIntAutoDimLine.RedXClose = False
            ExtApp.thisApp.EditIntAutoDimLine.WaitingForRevit = False
            ExtApp.thisApp.EditIntAutoDimLine.Close()

        End If

        ' This runs after every branch, including those with nothing else to do, whenever the
        ' window reference is set.
        If Not ExtApp.thisApp.EditIntAutoDimLine Is Nothing Then _
            ExtApp.thisApp.EditIntAutoDimLine.WaitingForRevit = False

    End Sub

    ''' <summary>
    ''' Writes the edited line against the original copy, then reloads both from the document so the
    ''' window holds exactly what was stored. Labels are refreshed unless _RefreshLabels is False;
    ''' every call in this file uses the default.
    ''' </summary>
    Private Sub SaveOption(ByVal uidoc As UIDocument, Optional ByVal _RefreshLabels As Boolean = True)
        Dim doc As Document = uidoc.Document
        Dim V As Views.EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine
        Dim EditOpt As Models.IntAutoDimLine = V.IntAutoDimLine

        AutoDimTools.SaveIntAutoDimLine(doc, EditOpt, V.OriginalIntAutoDimLine, False)

        ' Both copies are read back through DimensionLineId, so after a save the edited and
        ' original copies describe the same stored state.
        V.IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(EditOpt.DimensionLineId), False)
        V.OriginalIntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(EditOpt.DimensionLineId), False)

        If _RefreshLabels Then RefreshLabels(doc)

    End Sub

    ''' <summary>
    ''' Hides the window while the user picks a line. Escape cancels the pick, which throws; the
    ''' window is then shown as it was and Nothing is returned.
    ''' </summary>
    Private Function PickLine(ByVal uidoc As UIDocument, ByVal filter As Selection.ISelectionFilter, ByVal prompt As String) As Element
        Dim V As Views.EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine
        V.Visibility = System.Windows.Visibility.Collapsed
        ' This value is what is returned when the pick throws.
        PickLine = Nothing
        Try
            ' Any exception, not only a cancelled pick, ends with Nothing being returned.
            PickLine = uidoc.Document.GetElement(uidoc.Selection.PickObject(Selection.ObjectType.Element, filter, prompt))
        Catch ex As Exception
        End Try
        V.Visibility = System.Windows.Visibility.Visible
    End Function

    ''' <summary>
    ''' Clears every label of the interior auto-dimension line schema in the active view, then adds
    ''' labels for the single line being edited.
    ''' </summary>
    Private Sub RefreshLabels(ByVal doc As Document)
        Dim V As Views.EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine

        Using t As New Transaction(doc, "Refresh Interior Auto Dimension Labels")
            ' Any failure is swallowed. The transaction is then never committed, and disposing it
            ' at End Using rolls its changes back.
            Try
                t.Start()

                Dim EditOpts As New List(Of Models.IntAutoDimLine)
                EditOpts.Add(V.IntAutoDimLine)
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.IntAutoDimLineLabelsSchema, doc.ActiveView)
                If Not V Is Nothing Then OptionLabelTools.AddIntAutoDimLineLabels(doc, EditOpts)

                t.Commit()
            Catch ex As Exception
            End Try
        End Using
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
