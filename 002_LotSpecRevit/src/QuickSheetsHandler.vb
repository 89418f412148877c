' Runs on Revit's API thread when an external event raised from the QuickSheets panel fires,
' reading the pending request value and the panel's current selection to decide what to do. A
' refresh rebuilds the panel's sheet tree: every sheet is collected with the Master Set views
' placed on it, their option set code and source view name come from extensible storage, and
' sheets are grouped by their "Sheet Sort" and "Sheet Subsort" parameters. Edit and clone open the
' CloneSheet dialog and apply its choices in a transaction, then patch the in-memory tree when
' sort and subsort are unchanged and rebuild it otherwise. The other requests delete or open the
' selected sheet, place chosen Master Set views on the active sheet, or purge Master Set plans
' that sit on no sheet. A pass that completes normally ends by clearing the panel's
' WaitingForRevit flag.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI

Public Class QuickSheetsHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Set by the caller before the event is raised and read once per Execute; nothing here resets
    ''' it, so it keeps the last request until it is overwritten.
    ''' </summary>
    Public request As QuickSheetsRequest
    ''' <summary>
    ''' Must be assigned before any request runs, because every branch reads the tree selection,
    ''' option sets or flag from it. RefreshSheets also writes its results back into this panel.
    ''' </summary>
    Public vQuickSheets As Views.QuickSheetsPanel

    ''' <summary>
    ''' Dispatches on request through one If/ElseIf chain. A value that matches no branch does
    ''' nothing except clear the waiting flag at the end.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim uidoc As UIDocument = app.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        If request = QuickSheetsRequest.RefreshAll Then
            RefreshSheets(doc)
        ElseIf request = QuickSheetsRequest.EditSheet Then
            ' DirectCast gives Nothing when nothing is selected and throws when the selected tree
            ' node is not a ViewSheetModel, for example a sort or subsort group node.
            Dim vsm As Models.ViewSheetModel = DirectCast(vQuickSheets.tvSheets.SelectedItem, Models.ViewSheetModel)
            EditSheet(doc, vsm, vQuickSheets.OptSets, app)
        ElseIf request = QuickSheetsRequest.CloneSheet Then
            Dim vsm As Models.ViewSheetModel = DirectCast(vQuickSheets.tvSheets.SelectedItem, Models.ViewSheetModel)
            CloneSheet(doc, vsm, vQuickSheets.OptSets, app)
        ElseIf request = QuickSheetsRequest.DeleteSheet Then
            Dim vsm As Models.ViewSheetModel = DirectCast(vQuickSheets.tvSheets.SelectedItem, Models.ViewSheetModel)
            ' Deletion is confirmed first. Declining skips the transaction but still returns focus
            ' to the tree below.
            If MessageBox.Show($"Delete sheet '{vsm.ViewSheetTitle}' ?",
                                "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Using t As New Transaction(doc, "Delete Sheet")
                    t.Start()
                    Try
                        ' The tree entry is removed only after Commit succeeds, so a failed delete
                        ' leaves both the document and the panel unchanged.
                        doc.Delete(vsm.ViewSheet.Id)
                        t.Commit()
                        vsm.SheetSubsortGroup.Sheets.Remove(vsm)
                    Catch ex As Exception
                        ' Any failure in Delete or Commit rolls back the transaction. The message
                        ' points to the most likely cause, a sheet that is open in a view window.
                        t.RollBack()
                        MessageBox.Show("Unable to delete sheet. Please ensure sheet is closed.",
                                        "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End Try
                End Using
            End If
            ' Focus goes back to the tree so keyboard navigation continues from the same place.
            vQuickSheets.tvSheets.Focus()
        ElseIf request = QuickSheetsRequest.OpenSheet Then
            Dim vsm As Models.ViewSheetModel = DirectCast(vQuickSheets.tvSheets.SelectedItem, Models.ViewSheetModel)
            ' Assigning ActiveView opens the selected sheet, or switches to it if it is already
            ' open.
            app.ActiveUIDocument.ActiveView = vsm.ViewSheet
            vQuickSheets.tvSheets.Focus()
        ElseIf request = QuickSheetsRequest.InsertView Then
            ' Views are placed on doc.ActiveView, so the insert only proceeds when that view is a
            ' sheet.
            If doc.ActiveView.ViewType <> ViewType.DrawingSheet Then
                MessageBox.Show("Must be active in a sheet.",
                                "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Dim view As New Views.InsertSheetView
                ' The LotSpec XML is loaded once so option set names can be looked up for codes
                ' that have not been seen yet in the loop below.
                Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
                Dim lspecXML As XDocument = Common.LotSpecXml.GetXdoc(lspecFile)

                'add source views to view group
                Dim classFilters As New List(Of ElementFilter)
                ' Plans, schedules and sections are the only view classes offered for insertion,
                ' and they are combined with a logical OR filter.
                classFilters.Add(New ElementClassFilter(GetType(ViewPlan)))
                classFilters.Add(New ElementClassFilter(GetType(ViewSchedule)))
                classFilters.Add(New ElementClassFilter(GetType(ViewSection)))
                Dim colAllViews As New FilteredElementCollector(doc)
                colAllViews.WherePasses(New LogicalOrFilter(classFilters))

                Dim viewsMasterSet As New ObjectModel.ObservableCollection(Of View)
                ' Templates are skipped. Only views that carry a MasterSetViewSchema entity count
                ' as Master Set views.
                For Each v As View In colAllViews
                    If v.IsTemplate Then Continue For
                    Dim ent As Entity = v.GetEntity(MySchemas.MasterSetViewSchema)
                    If ent.IsValid Then
                        viewsMasterSet.Add(v)
                    End If
                Next

                For Each item As View In viewsMasterSet
                    ' Any exception while building the entry for one view, such as a missing
                    ' parameter, drops only that view from the dialog. The loop carries on with
                    ' the next view.
                    Try
                        Dim currView As View = item

                        ' A view already placed on a sheet has a sheet number value. Such views
                        ' stay checked but are marked not enabled, and the tooltip names the
                        ' sheet, for example "A101 - Ground Floor".
                        Dim fldValue_DrawNumber As Parameter = currView.Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER)
                        Dim fldValue_DrawTitle As Parameter = currView.Parameter(BuiltInParameter.VIEWPORT_SHEET_NAME)
                        Dim sourceViewModel As New Models.ViewModel(currView)
                        sourceViewModel.IsChecked = True
                        If fldValue_DrawNumber.HasValue Then
                            sourceViewModel.IsEnabled = False
                            sourceViewModel.ToolTip = fldValue_DrawNumber.AsString & " - " & fldValue_DrawTitle.AsString
                        End If

                        ' Option set code and source view name come from the MasterSetDataSchema
                        ' entity. Read errors are swallowed and leave the values empty.
                        Dim ent As Entity = currView.GetEntity(MySchemas.MasterSetDataSchema)
                        Try
                            If ent.IsValid Then
                                sourceViewModel.OptSetCode = ent.Get(Of String)("OptionSetCode")
                                sourceViewModel.SourceViewName = ent.Get(Of String)("SourceViewName")
                            End If
                        Catch ex As Exception

                        End Try
                        ' Empty values become "???", so views without data all land under one
                        ' "???" option set and source view name instead of breaking the grouping.
                        If String.IsNullOrEmpty(sourceViewModel.OptSetCode) Then sourceViewModel.OptSetCode = "???"
                        If String.IsNullOrEmpty(sourceViewModel.SourceViewName) Then sourceViewModel.SourceViewName = "???"

                        'add source view to optset->viewgroup
                        'check if optset exists
                        Dim solveds = (From item2 In view.SolvedOptionSets Where item2.OptionSet.Code.ToLower = sourceViewModel.OptSetCode.ToLower)
                        ' Option sets are matched on code without regard to case, so "a1" and "A1"
                        ' share one entry.
                        Dim solved As Models.SolvedOptionSet = Nothing

                        ' A new code is looked up in the XML, falling back to a nameless OptSet.
                        ' It is marked selected and added to the dialog's option set list. The
                        ' solved set gets its own new OptSet copy holding the same code and name.
                        If solveds.Count > 0 Then
                            solved = solveds(0)
                        Else
                            Dim optSetTemp As Common.Models.OptSet = Common.LotSpecXml.GetOptSet(lspecXML,
                                                                                                 New Common.Models.OptSet(sourceViewModel.OptSetCode, ""), True)
                            If optSetTemp Is Nothing Then optSetTemp = New Common.Models.OptSet(sourceViewModel.OptSetCode, "")
                            optSetTemp.IsSelected = True
                            view.OptionSets.Add(optSetTemp)
                            solved = New Models.SolvedOptionSet
                            solved.OptionSet = New Common.Models.OptSet(optSetTemp.Code, optSetTemp.Name)
                            view.SolvedOptionSets.Add(solved)
                        End If

                        ' Inside an option set, views are grouped by their VIEW_DESCRIPTION value
                        ' using an exact, case-sensitive match.
                        Dim vGroups = (From item2 In solved.ViewGroups Where item2.Name = currView.Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString)
                        Dim vGroup As Models.ViewGroup = Nothing

                        If vGroups.Count > 0 Then
                            vGroup = vGroups(0)
                        Else
                            vGroup = New Models.ViewGroup(currView) With {.Name = currView.Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString}
                            vGroup.IsExpanded = True
                            solved.ViewGroups.Add(vGroup)
                        End If
                        ' Each Master Set view is added to exactly one group, under its own option
                        ' set.
                        vGroup.Views.Add(sourceViewModel)

                        'add source views to srcviewgroup
                        Dim vGroupsSrc = (From item2 In view.SourceViewGroups Where item2.Name = currView.Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString)
                        ' Source view groups use the same description key but span all option
                        ' sets. Each source view name is listed once per group, so views in option
                        ' sets A and B that both come from "Level 1" give a single "Level 1"
                        ' entry.
                        If vGroupsSrc.Count > 0 Then
                            Dim vGroupSrc As Models.ViewGroup = vGroupsSrc(0)

                            'check if view already exists
                            Dim matchingSrcViews = (From item2 In vGroupSrc.Views Where item2.ViewTitle = sourceViewModel.SourceViewName)
                            If matchingSrcViews.Count < 1 Then
                                Dim vmSource As New Models.ViewModel
                                vmSource.ViewTitle = sourceViewModel.SourceViewName
                                vmSource.IsChecked = True
                                vGroupSrc.Views.Add(vmSource)
                            End If
                        Else
                            ' The first view with a given description creates the source group,
                            ' which starts expanded and checked with that view's source name as
                            ' its only entry.
                            Dim vGroupSrc As New Models.ViewGroup(currView) With {.Name = currView.Parameter(BuiltInParameter.VIEW_DESCRIPTION).AsString}
                            vGroupSrc.IsExpanded = True
                            vGroupSrc.IsChecked = True
                            Dim vmSource As New Models.ViewModel
                            vmSource.ViewTitle = sourceViewModel.SourceViewName
                            vmSource.IsChecked = True
                            vGroupSrc.Views.Add(vmSource)
                            view.SourceViewGroups.Add(vGroupSrc)
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' The collections are replaced with sorted copies rather than sorted in place.
                ' Option sets are ordered by code and source groups by name.
                view.OptionSets = New ObjectModel.ObservableCollection(Of Common.Models.OptSet)(view.OptionSets.OrderBy(Function(ostTmp) ostTmp.Code))
                view.SourceViewGroups = New ObjectModel.ObservableCollection(Of Models.ViewGroup)(view.SourceViewGroups.OrderBy(Function(vgTmp) vgTmp.Name))
                view.SolvedOptionSets = New ObjectModel.ObservableCollection(Of Models.SolvedOptionSet)(view.SolvedOptionSets.OrderBy(Function(sostTmp) sostTmp.OptionSet.Code))
                ' Within each solved option set, groups are ordered by name and their views by
                ' Revit view name.
                For Each solved As Models.SolvedOptionSet In view.SolvedOptionSets
                    solved.ViewGroups = New ObjectModel.ObservableCollection(Of Models.ViewGroup)(solved.ViewGroups.OrderBy(Function(vgTmp) vgTmp.Name))
                    For Each vGroup As Models.ViewGroup In solved.ViewGroups
                        vGroup.Views = New ObjectModel.ObservableCollection(Of Models.ViewModel)(vGroup.Views.OrderBy(Function(vmTmp) vmTmp.View.Name))
                    Next
                Next

                ' This runs after all the sorting, so whatever it derives is built from the
                ' ordered collections.
                view.UpdateFilteredViews()

                ' The document's default viewport type is preselected when it appears in the list
                ' that follows.
                Dim defaultViewportType As ElementType = doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.ViewportType))
                Dim colViewports As New FilteredElementCollector(doc)
                colViewports.OfClass(GetType(Viewport)).WhereElementIsNotElementType
                ' The valid viewport types are read from the first viewport found in the document.
                ' When the document has no viewport yet, only the default type is offered.
                If colViewports.Count > 0 Then
                    Dim viewport As Viewport = colViewports(0)
                    For Each idType As ElementId In viewport.GetValidTypes
                        Dim vpType As ElementType = doc.GetElement(idType)
                        view.ViewportTypes.Add(vpType)
                        If vpType.Id = defaultViewportType.Id Then view.SelViewportType = vpType
                    Next
                Else
                    view.ViewportTypes.Add(defaultViewportType)
                    view.SelViewportType = defaultViewportType
                End If

                ' Types are listed by name. SelViewportType still refers to the same element after
                ' this reordering.
                view.ViewportTypes = New ObjectModel.ObservableCollection(Of ElementType)(view.ViewportTypes.OrderBy(Function(et) et.Name))

                ' ShowDialog returns a nullable Boolean, and the If treats Nothing the same as
                ' False, so the views are placed only on an explicit OK.
                Dim chk = view.ShowDialog
                If chk Then
                    Dim pt As XYZ = Nothing
                    Dim xStart As Double = 0.0
                    Try
                        ' Any exception from picking or placing lands in the catch at the end, so
                        ' the message is shown and nothing is committed.
                        pt = UserInput.PickPoint(uidoc, "Left click to place view(s).")
                        xStart = pt.X
                        Using t As New Transaction(doc, "Insert Sheet Views")
                            t.Start()
                            ' All chosen views are laid out in one row to the right of the picked
                            ' point, and every one keeps the picked Y and Z.
                            For Each solvedOptSet As Models.SolvedOptionSet In view.SolvedOptionSetsFiltered
                                For Each vGroup As Models.ViewGroup In solvedOptSet.ViewGroups
                                    Dim bFirstViewIteration As Boolean = True
                                    Dim xDimMaxLast As Double = 0.0
                                    For Each vm As Models.ViewModel In vGroup.Views
                                        ' Views that are not checked are skipped. A Nothing value
                                        ' makes the If test False, so it does not skip the view.
                                        Dim chkOptSetFirst As Nullable(Of Boolean) = vm.IsChecked
                                        If Not chkOptSetFirst Then Continue For
                                        If pt Is Nothing Then Continue For

                                        ' A schedule instance is anchored at pt itself. The next
                                        ' point moves right by 1.25 times the schedule's
                                        ' bounding-box width, so a 0.5 ft wide schedule shifts it
                                        ' by 0.625 ft.
                                        If vm.View.ViewType = ViewType.Schedule Then
                                            Dim scheduleSheetInstance As ScheduleSheetInstance = ScheduleSheetInstance.Create(doc, doc.ActiveView.Id, vm.View.Id, pt)
                                            Dim bbox = scheduleSheetInstance.BoundingBox(doc.ActiveView)
                                            pt = New XYZ((pt.X + (Math.Abs(bbox.Max.X - bbox.Min.X) * 1.25)), pt.Y, pt.Z)
                                        Else
                                            ' A viewport is placed by its centre, so pt first
                                            ' moves half the view outline width to the right. For
                                            ' example, from x = 0 a view 0.4 wide is centred at
                                            ' 0.2.
                                            pt = New XYZ((pt.X + (Math.Abs(vm.View.Outline.Max.U - vm.View.Outline.Min.U) / 2)), pt.Y, pt.Z)
                                            Dim vpNew As Viewport = Viewport.Create(doc, doc.ActiveView.Id, vm.View.Id, pt)
                                            vpNew.ChangeTypeId(view.SelViewportType.Id)
                                            Dim bbox = vpNew.BoundingBox(doc.ActiveView)
                                            ' After placement, pt moves 0.75 of the viewport's
                                            ' width. In the example the next point is 0.5, so a
                                            ' following view 0.4 wide is centred at 0.7 and leaves
                                            ' a gap of about 0.1.
                                            pt = New XYZ((pt.X + (Math.Abs(bbox.Max.X - bbox.Min.X) * 0.75)), pt.Y, pt.Z)
                                        End If
                                    Next
                                Next
                            Next

                            ' Every placement commits together. An exception before this line
                            ' leaves the transaction uncommitted, and disposing it rolls the
                            ' placements back.
                            t.Commit()

                        End Using

                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End If

        ElseIf request = QuickSheetsRequest.PurgeViews Then
            ' Only ViewPlan elements are considered, so Master Set schedules and sections are
            ' never purged here.
            Dim idListUnused As New List(Of ElementId)
            Dim colMasterSetViews As New FilteredElementCollector(doc)
            colMasterSetViews.OfClass(GetType(ViewPlan))
            For Each viewPlan As ViewPlan In colMasterSetViews
                If viewPlan.IsTemplate Then Continue For
                Dim fldValue_DrawNumber As Parameter = viewPlan.Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER)
                ' A plan is unused when it has no sheet number value, which means it is on no
                ' sheet, and it still carries the Master Set view entity. Both sides of this And
                ' are evaluated.
                If Not fldValue_DrawNumber.HasValue And viewPlan.GetEntity(MySchemas.MasterSetViewSchema).IsValid() Then
                    idListUnused.Add(viewPlan.Id)
                End If
            Next

            ' The count is shown in the prompt, for example "Purge (12) Master Set views?", before
            ' anything is deleted.
            If idListUnused.Count < 1 Then
                MessageBox.Show("No Master Set views to purge.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            ElseIf MessageBox.Show($"Purge ({idListUnused.Count}) Master Set views?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Try
                    Using t As New Transaction(doc, "Purge unused views")
                        t.Start()

                        ' All ids are deleted in one batch inside one transaction. A failure is
                        ' reported from the catch below.
                        doc.Delete(idListUnused)

                        t.Commit()
                    End Using

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End Try

            End If

        End If

        ' This runs after whichever branch completed normally, and tells the panel that Revit has
        ' finished the request.
        vQuickSheets.WaitingForRevit = False
    End Sub

    ''' <summary>
    ''' Rebuilds the panel's entire sheet tree from the current document.
    ''' </summary>
    Private Sub RefreshSheets(doc As Document)
        ' The XML path and option sets are reloaded on every refresh, so changes made to the
        ' LotSpec file in the meantime are picked up.
        vQuickSheets.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
        vQuickSheets.OptSets = New ObjectModel.ObservableCollection(Of Common.Models.OptSet)(
            Common.LotSpecXml.GetOptSets(vQuickSheets.lspecFile).ToList)

        ' Every sheet in the document is collected, including sheets that hold no Master Set
        ' views.
        Dim lstMasterSetSheets As New List(Of Models.ViewSheetModel)
        Dim colSheets As New FilteredElementCollector(doc)
        colSheets.OfClass(GetType(ViewSheet))

        For Each vs As ViewSheet In colSheets
            Dim vsm As New Models.ViewSheetModel(vs)
            lstMasterSetSheets.Add(vsm)
        Next

        ' Only placed views that carry the Master Set view entity are listed under a sheet. Placed
        ' views without it are left out.
        For Each vsm In lstMasterSetSheets
            Dim viewsOnSheet = vsm.ViewSheet.GetAllPlacedViews
            For Each idView In viewsOnSheet
                Dim elemView As Element = doc.GetElement(idView)
                Dim ent As Entity = elemView.GetEntity(MySchemas.MasterSetViewSchema)
                Dim ent2 As Entity = elemView.GetEntity(MySchemas.MasterSetDataSchema)
                ' When both entities exist, the codes are read from the data entity. A read error
                ' is swallowed, and those two values stay as the ViewModel constructor left them.
                If ent.IsValid AndAlso ent2.IsValid Then
                    Dim vmTestValidView As New Models.ViewModel(elemView)
                    vmTestValidView.ParentSheet = vsm.ViewSheet
                    vmTestValidView.NewSourceView = Nothing
                    vmTestValidView.NewOptSet = Nothing
                    Try
                        vmTestValidView.OptSetCode = ent2.Get(Of String)("OptionSetCode")
                        vmTestValidView.SourceViewName = ent2.Get(Of String)("SourceViewName")
                    Catch ex As Exception

                    End Try
                    vsm.Views.Add(vmTestValidView)
                ElseIf ent.IsValid And ent2.IsValid = False Then
                    Dim vmTestValidView As New Models.ViewModel(elemView)
                    vmTestValidView.ParentSheet = vsm.ViewSheet
                    vmTestValidView.NewSourceView = Nothing
                    vmTestValidView.NewOptSet = Nothing
                    vmTestValidView.OptSetCode = "???"
                    vmTestValidView.SourceViewName = "???"
                    vsm.Views.Add(vmTestValidView)
                End If
            Next

            ' "Sheet Sort" and "Sheet Subsort" are found by parameter name. If two parameters
            ' share a name, the later one in the ordered list wins.
            Dim params As IList(Of Parameter) = vsm.ViewSheet.GetOrderedParameters
            For Each p As Parameter In params
                If p.Definition.Name = "Sheet Sort" Then
                    vsm.SheetSort = p.AsString
                ElseIf p.Definition.Name = "Sheet Subsort" Then
                    vsm.SheetSubsort = p.AsString
                End If
            Next
            ' Empty values become "???", so sheets without these parameters still get a group key.
            If String.IsNullOrEmpty(vsm.SheetSort) Then vsm.SheetSort = "???"
            If String.IsNullOrEmpty(vsm.SheetSubsort) Then vsm.SheetSubsort = "???"

            vsm.Number = vsm.ViewSheet.SheetNumber
            vsm.Name = vsm.ViewSheet.Name

            ' The views on a sheet are ordered by option set code, then by source view name.
            vsm.Views = New ObjectModel.ObservableCollection(Of Models.ViewModel)(vsm.Views.OrderBy(Function(vmTmp) vmTmp.OptSetCode).ThenBy(Function(vmTmp) vmTmp.SourceViewName).ToList)
        Next
        ' Sheets are ordered by ViewSheetTitle, and the sheet list inside each subsort group keeps
        ' this order.
        Dim lstgpSheets = (From s In lstMasterSetSheets Order By s.ViewSheetTitle).ToList

        vQuickSheets.MasterSetSheets = New ObjectModel.ObservableCollection(Of Models.ViewSheetModel)(lstgpSheets)

        ' The grouping has two levels, sort groups containing subsort groups, and both levels are
        ' ordered by name. For example, sheets with Sort "A" and Subsorts "1" and "2" give one
        ' group "A" holding two subsort groups.
        vQuickSheets.SheetGroups = New ObjectModel.ObservableCollection(Of Models.SheetSortGroup)

        Dim grpgrpSheets = From svm In vQuickSheets.MasterSetSheets Group By GroupName = svm.SheetSort Into SheetSortViews = Group Order By GroupName
        For Each g1 In grpgrpSheets
            Dim newSortGroup As New Models.SheetSortGroup(g1.GroupName)

            Dim grpgrpSheets2 = From svm In g1.SheetSortViews Group By GroupName = svm.SheetSubsort Into SheetSubsortViews = Group Order By GroupName
            For Each g2 In grpgrpSheets2
                Dim newSubsortGroup As New Models.SheetSubsortGroup(g2.GroupName)

                For Each vsm In g2.SheetSubsortViews
                    newSubsortGroup.Sheets.Add(vsm)
                    ' This back-reference lets delete, clone and edit update a single group in
                    ' place without a full refresh.
                    vsm.SheetSubsortGroup = newSubsortGroup
                Next

                newSortGroup.SheetSubsorts.Add(newSubsortGroup)
            Next

            vQuickSheets.SheetGroups.Add(newSortGroup)
        Next

    End Sub

    ''' <summary>
    ''' Builds a new sheet from the selected one using the CloneSheet dialog's choices. Every
    ''' document change happens in one transaction that is rolled back on any failure.
    ''' </summary>
    Private Sub CloneSheet(doc As Document, vsm As Models.ViewSheetModel, OptSets As ObjectModel.ObservableCollection(Of Common.Models.OptSet), app As UIApplication)
        Try
            Dim cloneSheet As New Views.CloneSheet(doc, vsm, OptSets)
            If cloneSheet.ShowDialog Then
                Using t As New Transaction(doc, "Create a new ViewSheet")
                    t.Start()
                    Try
                        Dim vsNew As ElementId = ElementId.InvalidElementId
                        ' InvalidElementId as the title block type creates the sheet without a
                        ' title block. Title blocks and other annotations arrive later through
                        ' CopyElements.
                        Dim vs As ViewSheet = ViewSheet.Create(doc, vsNew)
                        vs.Name = cloneSheet.Sheet.Name
                        vs.SheetNumber = cloneSheet.Sheet.Number
                        ' The sort parameters are set only if the new sheet has them, and the
                        ' first parameter found with each name is used.
                        Dim params As IList(Of Parameter) = vs.GetParameters("Sheet Sort")
                        If params.Count > 0 Then
                            Dim pSheetSort As Parameter = params(0)
                            pSheetSort.Set(cloneSheet.Sheet.SheetSort)
                        End If
                        params = vs.GetParameters("Sheet Subsort")
                        If params.Count > 0 Then
                            Dim pSheetSubsort As Parameter = params(0)
                            pSheetSubsort.Set(cloneSheet.Sheet.SheetSubsort)
                        End If

                        'get all viewports on current sheet
                        Try
                            Dim colViewports As New FilteredElementCollector(doc, vsm.ViewSheet.Id)
                            colViewports.OfClass(GetType(Viewport))
                            For Each viewport As Viewport In colViewports
                                Dim view As View = doc.GetElement(viewport.ViewId)
                                ' Legend views may be placed on several sheets, so a legend is
                                ' placed again as the same view, at the same centre and with the
                                ' same viewport type. Failures are ignored for each legend.
                                If view.ViewType = ViewType.Legend Then
                                    Try
                                        Dim newViewport As Viewport = Viewport.Create(doc, vs.Id, view.Id, viewport.GetBoxCenter)
                                        newViewport.ChangeTypeId(viewport.GetTypeId)
                                    Catch ex As Exception

                                    End Try

                                Else

                                    ' For any other viewport, the view model for that view is
                                    ' looked up among the entries that are not checked. Its
                                    ' NewView is placed at the original centre with the original
                                    ' viewport type. Checked views are left off the new sheet.
                                    Dim vmSource = (From viewModel In cloneSheet.Sheet.Views Where viewModel.View.Id = viewport.ViewId AndAlso Not viewModel.IsChecked)
                                    If vmSource.Count > 0 Then
                                        Dim currSourceViewModel As Models.ViewModel = vmSource(0)

                                        Dim fmDocVC As XYZ = currSourceViewModel.View.ViewDirection
                                        Dim fmSrcVC As XYZ = currSourceViewModel.NewView.ViewDirection
                                        ' The crop box is copied only when both view directions
                                        ' print the same. Crop visibility, crop activity and
                                        ' detail level are always copied.
                                        If fmDocVC.ToString = fmSrcVC.ToString Then 'same orientation
                                            currSourceViewModel.NewView.CropBox = currSourceViewModel.View.CropBox
                                        End If

                                        currSourceViewModel.NewView.CropBoxActive = currSourceViewModel.View.CropBoxActive
                                        currSourceViewModel.NewView.CropBoxVisible = currSourceViewModel.View.CropBoxVisible

                                        currSourceViewModel.NewView.Parameter(BuiltInParameter.VIEW_DETAIL_LEVEL).Set(currSourceViewModel.View.Parameter(BuiltInParameter.VIEW_DETAIL_LEVEL).AsInteger)

                                        'create new viewport
                                        Dim newViewport As Viewport = Viewport.Create(doc, vs.Id, currSourceViewModel.NewView.Id, viewport.GetBoxCenter)
                                        newViewport.ChangeTypeId(viewport.GetTypeId)
                                    End If

                                End If

                            Next

                            Dim colSchedules As New FilteredElementCollector(doc, vsm.ViewSheet.Id)
                            colSchedules.OfClass(GetType(ScheduleSheetInstance))
                            For Each schedule As ScheduleSheetInstance In colSchedules

                                ' Schedules follow the same rule. The NewView of each unchecked
                                ' schedule is placed at the old instance's point.
                                Dim vmSource = (From viewModel In cloneSheet.Sheet.Views Where viewModel.View.Id = schedule.ScheduleId AndAlso Not viewModel.IsChecked)
                                If vmSource.Count > 0 Then
                                    Dim currSourceViewModel As Models.ViewModel = vmSource(0)

                                    Dim si As ScheduleSheetInstance = ScheduleSheetInstance.Create(doc, vs.Id, currSourceViewModel.NewView.Id, schedule.Point)

                                End If

                            Next

                            'copy detail items and other annotations
                            Try
                                ' Every remaining non-type element owned by the old sheet, which
                                ' is everything except viewports and schedule instances, is copied
                                ' with no transform. A failure here is ignored so the clone still
                                ' commits.
                                Dim idsModelLines As New List(Of ElementId)
                                Dim colModelLines As New FilteredElementCollector(doc, vsm.ViewSheet.Id)
                                colModelLines.WhereElementIsNotElementType()
                                For Each elem As Element In colModelLines.ToElements
                                    If TypeOf elem Is Viewport OrElse
                                        TypeOf elem Is ScheduleSheetInstance Then
                                        Continue For
                                    End If
                                    idsModelLines.Add(elem.Id)
                                Next
                                If idsModelLines.Count > 0 Then
                                    ElementTransformUtils.CopyElements(vsm.ViewSheet, idsModelLines,
                                                                       vs, Nothing, Nothing)
                                End If

                            Catch ex As Exception

                            End Try

                        Catch ex As Exception
                            ' An error in the placement stage is rethrown to the outer catch,
                            ' which rolls back the whole clone.
                            Throw
                        End Try

                        t.Commit()
                        ' The new sheet is opened only after Commit.
                        app.ActiveUIDocument.ActiveView = vs

                        ' When sort and subsort are unchanged (ignoring case), the clone belongs
                        ' in the original's subsort group, so only that group is patched.
                        ' Otherwise the whole tree is rebuilt.
                        If cloneSheet.Sheet.SheetSort.ToLower = cloneSheet.OriginalSheet.SheetSort.ToLower AndAlso
                            cloneSheet.Sheet.SheetSubsort.ToLower = cloneSheet.OriginalSheet.SheetSubsort.ToLower Then
                            Dim newVsm As New Models.ViewSheetModel(vs)
                            newVsm.SheetSort = cloneSheet.Sheet.SheetSort
                            newVsm.SheetSubsort = cloneSheet.Sheet.SheetSubsort
                            newVsm.Number = cloneSheet.Sheet.Number
                            newVsm.Name = cloneSheet.Sheet.Name
                            newVsm.SheetSubsortGroup = cloneSheet.OriginalSheet.SheetSubsortGroup
                            If String.IsNullOrEmpty(newVsm.SheetSort) Then newVsm.SheetSort = "???"
                            If String.IsNullOrEmpty(newVsm.SheetSubsort) Then newVsm.SheetSubsort = "???"
                            ' The new sheet's views are listed by the same rules RefreshSheets
                            ' uses, so the patched entry matches what a full refresh would
                            ' produce.
                            Dim viewsOnSheet = vs.GetAllPlacedViews
                            For Each idView In viewsOnSheet
                                Dim elemView As Element = doc.GetElement(idView)
                                Dim ent As Entity = elemView.GetEntity(MySchemas.MasterSetViewSchema)
                                Dim ent2 As Entity = elemView.GetEntity(MySchemas.MasterSetDataSchema)
                                If ent.IsValid AndAlso ent2.IsValid Then
                                    Dim vmTestValidView As New Models.ViewModel(elemView)
                                    vmTestValidView.ParentSheet = newVsm.ViewSheet
                                    vmTestValidView.NewSourceView = Nothing
                                    vmTestValidView.NewOptSet = Nothing
                                    Try
                                        vmTestValidView.OptSetCode = ent2.Get(Of String)("OptionSetCode")
                                        vmTestValidView.SourceViewName = ent2.Get(Of String)("SourceViewName")
                                    Catch ex As Exception

                                    End Try
                                    newVsm.Views.Add(vmTestValidView)
                                ElseIf ent.IsValid And ent2.IsValid = False Then
                                    Dim vmTestValidView As New Models.ViewModel(elemView)
                                    vmTestValidView.ParentSheet = newVsm.ViewSheet
                                    vmTestValidView.NewSourceView = Nothing
                                    vmTestValidView.NewOptSet = Nothing
                                    vmTestValidView.OptSetCode = "???"
                                    vmTestValidView.SourceViewName = "???"
                                    newVsm.Views.Add(vmTestValidView)
                                End If
                            Next

                            cloneSheet.OriginalSheet.SheetSubsortGroup.Sheets.Add(newVsm)
                            ' The group is re-sorted by Number, then Name, as strings, so "A10"
                            ' sorts before "A2".
                            cloneSheet.OriginalSheet.SheetSubsortGroup.Sheets = New ObjectModel.ObservableCollection(Of Models.ViewSheetModel)(cloneSheet.OriginalSheet.SheetSubsortGroup.Sheets.OrderBy(Function(vsmTmp) vsmTmp.Number).ThenBy(Function(vsmTmp) vsmTmp.Name).ToList)

                        Else
                            RefreshSheets(doc)
                        End If
                    Catch ex As Exception
                        ' Any failure after Start undoes the new sheet and everything placed on
                        ' it.
                        t.RollBack()
                        MessageBox.Show("Unable to clone sheet.",
                                            "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End Try

                End Using
            End If
        Catch ex As Exception
            ' Catches failures outside the transaction, such as errors while building the dialog.
            MessageBox.Show(ex.Message, "LotSpec",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same dialog, in edit mode, to the existing sheet: name, number, sort parameters,
    ''' and replacement or removal of views and schedules.
    ''' </summary>
    Private Sub EditSheet(doc As Document, vsm As Models.ViewSheetModel, OptSets As ObjectModel.ObservableCollection(Of Common.Models.OptSet), app As UIApplication)
        Try
            Dim cloneSheet As New Views.CloneSheet(doc, vsm, OptSets)
            cloneSheet.IsEditMode = True
            cloneSheet.Title = "Edit Sheet"
            If cloneSheet.ShowDialog Then
                Using t As New Transaction(doc, "Edit Sheet")
                    t.Start()
                    Try
                        vsm.ViewSheet.Name = cloneSheet.Sheet.Name
                        vsm.ViewSheet.SheetNumber = cloneSheet.Sheet.Number
                        Dim params As IList(Of Parameter) = vsm.ViewSheet.GetParameters("Sheet Sort")
                        If params.Count > 0 Then
                            Dim pSheetSort As Parameter = params(0)
                            pSheetSort.Set(cloneSheet.Sheet.SheetSort)
                        End If
                        params = vsm.ViewSheet.GetParameters("Sheet Subsort")
                        If params.Count > 0 Then
                            Dim pSheetSubsort As Parameter = params(0)
                            pSheetSubsort.Set(cloneSheet.Sheet.SheetSubsort)
                        End If

                        'get all viewports on current sheet
                        Try
                            Dim colViewports As New FilteredElementCollector(doc, vsm.ViewSheet.Id)
                            colViewports.OfClass(GetType(Viewport))
                            For Each viewport As Viewport In colViewports
                                Dim view As View = doc.GetElement(viewport.ViewId)
                                ' Legend viewports are left untouched in edit mode.
                                If view.ViewType = ViewType.Legend Then
                                    'skip
                                Else
                                    ' The view model is matched by the id of the view the viewport
                                    ' shows. Viewports with no match are left alone.
                                    Dim newViewModels = (From vm In cloneSheet.Sheet.Views Where vm.View.Id = viewport.ViewId).ToList
                                    If newViewModels.Count > 0 Then
                                        Dim vmNew As Models.ViewModel = newViewModels(0)
                                        ' Centre and type are captured before the viewport may be
                                        ' deleted, so the replacement can reuse them.
                                        Dim pt = viewport.GetBoxCenter
                                        Dim idType As ElementId = viewport.GetTypeId
                                        ' A viewport is removed when its view is replaced (NewView
                                        ' is set) or when it is checked. A checked view with no
                                        ' NewView is simply removed from the sheet.
                                        If vmNew.NewView IsNot Nothing OrElse vmNew.IsChecked Then
                                            doc.Delete(viewport.Id)
                                        End If
                                        If vmNew.NewView IsNot Nothing Then
                                            ' Unlike cloning, the crop box is copied here without
                                            ' comparing view directions, and detail level is not
                                            ' copied.
                                            vmNew.NewView.CropBox = vmNew.View.CropBox
                                            vmNew.NewView.CropBoxActive = vmNew.View.CropBoxActive
                                            vmNew.NewView.CropBoxVisible = vmNew.View.CropBoxVisible
                                            Dim newViewport As Viewport = Viewport.Create(doc, vsm.ViewSheet.Id, vmNew.NewView.Id, pt)
                                            newViewport.ChangeTypeId(idType)
                                        End If

                                    End If
                                End If
                            Next

                            'handle schedules
                            Dim colSchedules As New FilteredElementCollector(doc, vsm.ViewSheet.Id)
                            colSchedules.OfClass(GetType(ScheduleSheetInstance))
                            For Each schedule As ScheduleSheetInstance In colSchedules
                                ' Only unchecked schedules that have a NewView are replaced. The
                                ' new instance goes at the old point before the old one is
                                ' deleted. Checked schedules stay on the sheet.
                                Dim vmsNew = (From vm In cloneSheet.Sheet.Views Where vm.View.Id = schedule.ScheduleId AndAlso Not vm.IsChecked AndAlso vm.NewView IsNot Nothing)
                                If vmsNew.Count > 0 Then
                                    Dim vmNew As Models.ViewModel = vmsNew(0)
                                    Dim si As ScheduleSheetInstance = ScheduleSheetInstance.Create(doc, vsm.ViewSheet.Id, vmNew.NewView.Id, schedule.Point)
                                    doc.Delete(schedule.Id)
                                End If
                            Next


                        Catch ex As Exception
                            ' Errors in the viewport and schedule stage are shown here. The
                            ' transaction still commits the changes made up to that point.
                            MessageBox.Show(ex.Message)
                        End Try

                        t.Commit()

                        ' With the grouping unchanged, the existing tree entry is refreshed in
                        ' place: its number, name and "Number - Name" title, and a view list
                        ' rebuilt by RefreshSheets' rules.
                        If cloneSheet.Sheet.SheetSort.ToLower = cloneSheet.OriginalSheet.SheetSort.ToLower AndAlso
                            cloneSheet.Sheet.SheetSubsort.ToLower = cloneSheet.OriginalSheet.SheetSubsort.ToLower Then
                            vsm.Number = cloneSheet.Sheet.Number
                            vsm.Name = cloneSheet.Sheet.Name
                            vsm.ViewSheetTitle = vsm.Number & " - " & vsm.Name
                            vsm.Views = New ObjectModel.ObservableCollection(Of Models.ViewModel)
                            Dim viewsOnSheet = vsm.ViewSheet.GetAllPlacedViews
                            For Each idView In viewsOnSheet
                                Dim elemView As Element = doc.GetElement(idView)
                                Dim ent As Entity = elemView.GetEntity(MySchemas.MasterSetViewSchema)
                                Dim ent2 As Entity = elemView.GetEntity(MySchemas.MasterSetDataSchema)
                                If ent.IsValid AndAlso ent2.IsValid Then
                                    Dim vmTestValidView As New Models.ViewModel(elemView)
                                    vmTestValidView.ParentSheet = vsm.ViewSheet
                                    vmTestValidView.NewSourceView = Nothing
                                    vmTestValidView.NewOptSet = Nothing
                                    Try
                                        vmTestValidView.OptSetCode = ent2.Get(Of String)("OptionSetCode")
                                        vmTestValidView.SourceViewName = ent2.Get(Of String)("SourceViewName")
                                    Catch ex As Exception

                                    End Try
                                    vsm.Views.Add(vmTestValidView)
                                ElseIf ent.IsValid And ent2.IsValid = False Then
                                    Dim vmTestValidView As New Models.ViewModel(elemView)
                                    vmTestValidView.ParentSheet = vsm.ViewSheet
                                    vmTestValidView.NewSourceView = Nothing
                                    vmTestValidView.NewOptSet = Nothing
                                    vmTestValidView.OptSetCode = "???"
                                    vmTestValidView.SourceViewName = "???"
                                    vsm.Views.Add(vmTestValidView)
                                End If
                            Next

                            ' The group is re-sorted by Number, then Name, because the edited
                            ' number may move the sheet within its group.
                            vsm.SheetSubsortGroup.Sheets = New ObjectModel.ObservableCollection(Of Models.ViewSheetModel)(vsm.SheetSubsortGroup.Sheets.OrderBy(Function(vsmTmp) vsmTmp.Number).ThenBy(Function(vsmTmp) vsmTmp.Name).ToList)

                        Else
                            ' A changed sort or subsort moves the sheet to another group, which
                            ' only a full rebuild handles.
                            RefreshSheets(doc)
                        End If
                    Catch ex As Exception
                        ' On failure, the rollback restores the document and the refresh brings
                        ' the tree back in line with it.
                        t.RollBack()
                        MessageBox.Show("Unable to clone sheet.",
                                            "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        RefreshSheets(doc)
                    End Try

                End Using


            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "LotSpec",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Required by IExternalEventHandler. This handler supplies no name.
    ''' </summary>
    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function
End Class
