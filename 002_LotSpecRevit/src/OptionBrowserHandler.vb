' Runs the option browser window's requests inside Revit's API context: it refreshes the listed
' option tools, selects or shows their elements, opens a modal editor for one tool, or deletes
' stored option data from elements. The window sets request, vOptionBrowser and EditSelElemsOnly
' and then raises the external event, and Execute branches on request. Edits and removals end with
' RefreshOptionBrowser. That method rebuilds the window's OptionTools list from each kind of
' stored option, groups elements whose options match, builds display text, and filters by category
' and condition text. Execute clears the window's WaitingForRevit flag at the end of every run.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Util
Imports LotSpec.Revit.Views
Public Class OptionBrowserHandler
    Implements IExternalEventHandler
    ''' <summary>
    ''' Request kind that the browser window picks before raising the event. Execute compares it
    ''' with each OptionBrowserRequest value in turn, and a value that matches no branch only clears
    ''' the waiting flag.
    ''' </summary>
    Public request As OptionBrowserRequest
    ''' <summary>
    ''' Browser window whose selections, filter flags and file path are read here and whose
    ''' OptionTools collection is replaced on refresh. Nearly every branch dereferences it, so it
    ''' must be set before the event is raised.
    ''' </summary>
    Public vOptionBrowser As OptionBrowser
    ''' <summary>
    ''' When True, edit and remove act only on the elements picked inside the selected tool
    ''' (SelOptionToolElements). When False, edit uses every element of SelOptionTool and removal
    ''' covers every tool in SelOptionTools.
    ''' </summary>
    Public EditSelElemsOnly As Boolean

    ''' <summary>
    ''' Revit calls this handler in API context, so transactions, selection changes and the modal
    ''' edit dialogs can run here. Any exception is caught and shown as a message box, and the flag
    ''' reset after the Try block still runs.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            ' uiapp is used only for MainWindowHandle, which makes Revit's main window the owner
            ' of each edit dialog.
            Dim uiapp As UIApplication = app.ActiveUIDocument.Application
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim activeDoc As Document = uidoc.Document
            Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(activeDoc)
            If request = OptionBrowserRequest.Refresh Then
                Me.RefreshOptionBrowser(activeDoc)

            ElseIf request = OptionBrowserRequest.SelectElements Then
                ' Only elements that are still valid in the model give their ids, so deleted
                ' elements still listed in the grid are skipped. The resulting selection can
                ' therefore be smaller than the grid selection.
                Dim itemlist As New List(Of ElementId)
                For Each item As Element In vOptionBrowser.dgOptionToolElements.SelectedItems
                    If item.IsValidObject Then itemlist.Add(item.Id)
                Next
                ' SetElementIds replaces Revit's current selection with the list, so an empty list
                ' clears the selection.
                uidoc.Selection.SetElementIds(itemlist)

            ElseIf request = OptionBrowserRequest.ShowElements Then
                Dim itemlist As New List(Of ElementId)
                For Each item As Element In vOptionBrowser.dgOptionToolElements.SelectedItems
                    If item.IsValidObject Then itemlist.Add(item.Id)
                Next
                ' Asks Revit to bring the collected elements into view. It uses the same validity
                ' filter as the select branch.
                uidoc.ShowElements(itemlist)

            ElseIf request = OptionBrowserRequest.EditOptionTool Then

                ' The element set handed to each GetDistinct call depends on EditSelElemsOnly.
                ' Editing a subset can therefore split a group that the grid showed as one tool.
                Dim selElems As List(Of Element)
                If EditSelElemsOnly Then
                    selElems = vOptionBrowser.SelOptionToolElements.ToList
                Else
                    selElems = vOptionBrowser.SelOptionTool.Elems.ToList
                End If

                'LEVEL: Edit Object Option
                If vOptionBrowser.SelOptionTool.Type = OptionToolType.ObjectOption Then
                    ' Exactly one distinct option means every chosen element carries the same
                    ' object option, so one dialog can edit them all. Zero or several distinct
                    ' options means the grid no longer matches the model, and the user is asked to
                    ' refresh.
                    Dim objOpts As List(Of ObjectOpt) = OptionTools.GetDistinctObjectOptions(selElems)
                    If objOpts.Count = 1 Then

                        ' The dialog receives the grouped option as EditOpt, then OriginalOpt read
                        ' again from EditOpt.Elem, and SelElemCount taken from the group size.
                        ' ShowDialog is called only after these are filled in.
                        Dim vEditObjOpt As New EditObjectOpt(activeDoc.ActiveView)
                        vEditObjOpt.IsModalDialog = True
                        vEditObjOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                        vEditObjOpt.EditOpt = objOpts(0)
                        vEditObjOpt.OriginalOpt = OptionTools.GetObjectOption(vEditObjOpt.EditOpt.Elem)
                        vEditObjOpt.SelElemCount = vEditObjOpt.EditOpt.Elems.Count
                        ' The interop helper sets Revit's main window as owner, so the WPF dialog
                        ' stays tied to Revit while it is open.
                        Dim uihelper As New Interop.WindowInteropHelper(vEditObjOpt)
                        uihelper.Owner = uiapp.MainWindowHandle
                        ' ShowDialog returns a nullable Boolean. Only True saves; False or Nothing
                        ' leaves the model as it was and skips the refresh.
                        If vEditObjOpt.ShowDialog = True Then
                            ' The save is followed by a refresh because the edit can change how
                            ' elements group. An edited subset may now form a tool of its own.
                            OptionTools.SaveObjectOptions(activeDoc, vEditObjOpt.EditOpt)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If

                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit Property Option
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.PropertyOption Then

                    ' Same one-distinct-option rule as object options, but this lookup also needs
                    ' the document.
                    Dim propOpts As List(Of Revit.Models.PropertyOpt) = OptionTools.GetDistinctPropertyOptions(activeDoc, selElems)
                    If propOpts.Count = 1 Then
                        Dim vPropOpt As Revit.Models.PropertyOpt = propOpts(0)
                        ' PrepareForEdit runs on the option before Properties is counted. The
                        ' count decides whether there is anything to edit or whether the info
                        ' message is shown.
                        vPropOpt.PrepareForEdit(activeDoc)
                        If vPropOpt.Properties.Count > 0 Then
                            Dim vEditPropOpt As New EditPropertyOpt(activeDoc.ActiveView)
                            vEditPropOpt.EditOpt = vPropOpt
                            ' OriginalOpt is read with the same False flag that
                            ' RefreshOptionBrowser uses when it reads property options.
                            vEditPropOpt.OriginalOpt = OptionTools.GetPropertyOption(activeDoc, vPropOpt.Elem, False)
                            ' The first condition starts out selected in the dialog. An option
                            ' with no conditions makes Conditions(0) throw, and the outer Catch
                            ' shows that message.
                            vEditPropOpt.EditOpt.SelCond = vPropOpt.Conditions(0)
                            vEditPropOpt.SelElemCount = vPropOpt.Elems.Count
                            vEditPropOpt.IsModalDialog = True
                            vEditPropOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                            Dim uihelper As New Interop.WindowInteropHelper(vEditPropOpt)
                            uihelper.Owner = uiapp.MainWindowHandle
                            If vEditPropOpt.ShowDialog = True Then
                                OptionTools.SavePropertyOptions(activeDoc, vEditPropOpt.EditOpt)
                                Me.RefreshOptionBrowser(activeDoc)
                            End If
                        Else
                            MessageBox.Show("Selected Object(s) has no Properties.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit Text Option
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.TextOption Then
                    ' Text options follow the same rule: one distinct option opens the editor,
                    ' anything else asks for a refresh.
                    Dim textOpts As List(Of TextOpt) = OptionTools.GetDistinctTextOptions(activeDoc, selElems)
                    If textOpts.Count = 1 Then
                        Dim vEditTextOpt As New EditTextOpt(activeDoc.ActiveView)
                        vEditTextOpt.EditOpt = textOpts(0)
                        vEditTextOpt.OriginalOpt = OptionTools.GetTextOption(activeDoc, vEditTextOpt.EditOpt.Elem)
                        ' As with property options, the first condition is preselected on EditOpt
                        ' itself.
                        vEditTextOpt.EditOpt.SelCond = vEditTextOpt.EditOpt.Conditions(0)
                        vEditTextOpt.SelElemCount = vEditTextOpt.EditOpt.Elems.Count
                        vEditTextOpt.IsModalDialog = True
                        vEditTextOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                        Dim uihelper As New Interop.WindowInteropHelper(vEditTextOpt)
                        uihelper.Owner = uiapp.MainWindowHandle
                        If vEditTextOpt.ShowDialog = True Then
                            OptionTools.SaveTextOptions(activeDoc, vEditTextOpt.EditOpt)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit Transform Option
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.TransformOption Then
                    ' Transform options are gathered the same way.
                    Dim xformOpts As List(Of TransformOpt) = OptionTools.GetDistinctTransformOptions(activeDoc, selElems)
                    If xformOpts.Count = 1 Then

                        Dim vEditXformOpt As New EditTransformOpt(activeDoc.ActiveView)
                        vEditXformOpt.EditOpt = xformOpts(0)
                        vEditXformOpt.OriginalOpt = OptionTools.GetTransformOption(activeDoc, vEditXformOpt.EditOpt.Elem)
                        ' Unlike the text and property branches, the preselected condition is set
                        ' on the dialog (SelCond), not on EditOpt.
                        vEditXformOpt.SelCond = vEditXformOpt.EditOpt.Conditions(0)
                        vEditXformOpt.SelElemCount = vEditXformOpt.EditOpt.Elems.Count
                        vEditXformOpt.IsModalDialog = True
                        vEditXformOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                        Dim uihelper As New Interop.WindowInteropHelper(vEditXformOpt)
                        uihelper.Owner = uiapp.MainWindowHandle
                        If vEditXformOpt.ShowDialog = True Then
                            OptionTools.SaveTransformOptions(activeDoc, vEditXformOpt.EditOpt)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If

                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit ScopeBox Option
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.ScopeBoxOption Then

                    'FOR NOW: We're expecting this to be only scopebox selected
                    Dim vEditScopeBoxOpt As New EditScopeBoxOpt(activeDoc.ActiveView)
                    vEditScopeBoxOpt.ScopeBoxOpt.ScopeBox = selElems(0)
                    ' Scope box options are not grouped; the first chosen element is the scope
                    ' box. GetScopeBoxOptionForEdit is called twice on the same element, giving
                    ' the edited option and the original from separate calls. Nothing means no
                    ' stored option, which leads to the refresh message.
                    Dim vScopeBoxOpt As ScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(activeDoc, selElems(0))
                    If vScopeBoxOpt IsNot Nothing Then
                        vEditScopeBoxOpt.ScopeBoxOpt = vScopeBoxOpt
                        vEditScopeBoxOpt.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(activeDoc, selElems(0))
                        vEditScopeBoxOpt.IsModalDialog = True
                        vEditScopeBoxOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                        Dim uihelper As New Interop.WindowInteropHelper(vEditScopeBoxOpt)
                        uihelper.Owner = uiapp.MainWindowHandle
                        If vEditScopeBoxOpt.ShowDialog = True Then
                            Dim errMsg As String = ""
                            ' errMsg starts empty. If it is non-empty after the save, it is shown
                            ' as an error, and the browser is refreshed either way.
                            OptionTools.SaveScopeBoxOption(activeDoc, vScopeBoxOpt, errMsg)
                            If errMsg <> "" Then MessageBox.Show(errMsg, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit Global Parameter Option
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.GlobalParameterOption Then
                    ' The first chosen element is assigned to a GlobalParameter variable. If it is
                    ' another element type, the conversion throws and the outer Catch reports it.
                    Dim glb As GlobalParameter = selElems(0)
                    ' The dialog is built straight from the stored option. Here the out-of-date
                    ' test is whether that option has any conditions, not a distinct count.
                    Dim vEditGlobalParameterOpt As New EditGlobalParameterOpt(OptionTools.GetGlobalParameterOption(activeDoc, glb))
                    vEditGlobalParameterOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                    If vEditGlobalParameterOpt.EditOpt.Conditions.Count > 0 Then
                        If vEditGlobalParameterOpt.ShowDialog = True Then
                            OptionTools.SaveGlobalParameterOption(activeDoc, vEditGlobalParameterOpt.EditOpt)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit OpeningAutoDim
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.ExtOpeningAutoDim Then
                    ' Opening auto-dimension settings are grouped and checked like the option
                    ' kinds above, but are read and saved through AutoDimTools.
                    Dim extOpeningAutoDims As List(Of ExtOpeningAutoDim) = OptionTools.GetDistinctExtOpeningAutoDims(activeDoc, selElems)
                    If extOpeningAutoDims.Count = 1 Then
                        Dim vEditExtOpeningAutoDim As New EditExtOpeningAutoDim
                        vEditExtOpeningAutoDim.EditOpt = extOpeningAutoDims(0)
                        ' PrepareForEdit runs on both the edited option and the original, so both
                        ' reach the dialog prepared the same way for the active document.
                        vEditExtOpeningAutoDim.EditOpt.PrepareForEdit(activeDoc)
                        vEditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(activeDoc, vEditExtOpeningAutoDim.EditOpt.Elem)
                        vEditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(activeDoc)
                        vEditExtOpeningAutoDim.SelCond = vEditExtOpeningAutoDim.EditOpt.Conditions(0)
                        vEditExtOpeningAutoDim.SelElemCount = vEditExtOpeningAutoDim.EditOpt.Elems.Count
                        vEditExtOpeningAutoDim.IsModalDialog = True
                        vEditExtOpeningAutoDim.lspecFile = LotSpecDefaults.GetLotSpecXML(activeDoc)
                        Dim uihelper As New Interop.WindowInteropHelper(vEditExtOpeningAutoDim)
                        uihelper.Owner = uiapp.MainWindowHandle
                        If vEditExtOpeningAutoDim.ShowDialog = True Then
                            AutoDimTools.SaveExtOpeningAutoDims(activeDoc, vEditExtOpeningAutoDim.EditOpt)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    'LEVEL: Edit IntAutoDimWallOverride
                ElseIf vOptionBrowser.SelOptionTool.Type = OptionToolType.IntAutoDimWallOverride Then
                    ' These overrides are distinguished from the elements alone; this lookup takes
                    ' no document.
                    Dim intAutoDimWallOverrides As List(Of IntAutoDimWallOverride) = AutoDimTools.GetDistinctIntAutoDimWallOverrides(selElems)
                    If intAutoDimWallOverrides.Count = 1 Then
                        Dim vEditIntAutoDimWallOverride As New EditIntAutoDimWallOverride(activeDoc.ActiveView)
                        vEditIntAutoDimWallOverride.IsModalDialog = True
                        vEditIntAutoDimWallOverride.IntAutoDimWallOverride = intAutoDimWallOverrides(0)
                        vEditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(vEditIntAutoDimWallOverride.IntAutoDimWallOverride.Elem)
                        vEditIntAutoDimWallOverride.SelElemCount = vEditIntAutoDimWallOverride.IntAutoDimWallOverride.Elems.Count
                        ' PrepareForEdit is called on the dialog after the override, its original
                        ' and the element count are assigned, and before the owner is set and the
                        ' dialog is shown.
                        vEditIntAutoDimWallOverride.PrepareForEdit(activeDoc)
                        Dim uihelper As New Interop.WindowInteropHelper(vEditIntAutoDimWallOverride)
                        uihelper.Owner = uiapp.MainWindowHandle
                        If vEditIntAutoDimWallOverride.ShowDialog = True Then
                            AutoDimTools.SaveIntAutoDimWallOverrides(activeDoc, vEditIntAutoDimWallOverride.IntAutoDimWallOverride)
                            Me.RefreshOptionBrowser(activeDoc)
                        End If
                    Else
                        MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                End If

            ElseIf request = OptionBrowserRequest.RemoveOptionTool Then

                ' Each schema is fetched once before the loops, and every element check reuses it.
                Dim objOptSchema As Schema = MySchemas.ObjectOptionSchema
                Dim propOptSchema As Schema = MySchemas.PropertyOptionSchema
                Dim textOptSchema As Schema = MySchemas.TextOptionSchema
                Dim xformOptSchema As Schema = MySchemas.TransformOptionSchema
                Dim scopeBoxOptSchema As Schema = MySchemas.ScopeBoxOptionSchema
                Dim globalParameterOptSchema As Schema = MySchemas.GlobalParameterOptionSchema
                Dim extOpeningAutoDimSchema As Schema = MySchemas.ExtOpeningAutoDimSchema
                Dim intAutoDimWallOverrideSchema As Schema = MySchemas.IntAutoDimWallInstanceOverridesSchema

                ' Both removal paths ask for confirmation first. Declining changes nothing and
                ' skips the refresh.
                If EditSelElemsOnly Then
                    'REMOVE SELECTED ELEMS
                    If MessageBox.Show("Remove " & vOptionBrowser.SelOptionTool.TypeDisplay & " from (" & vOptionBrowser.SelOptionToolElements.Count & ") selected objects?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' The deletions share one transaction. If an exception occurs before
                        ' Commit, disposing the started transaction at End Using rolls back any
                        ' deletions already made.
                        Using t As Transaction = New Transaction(activeDoc, "Remove " & vOptionBrowser.SelOptionTool.TypeDisplay)
                            t.Start()
                            With vOptionBrowser.SelOptionTool
                                ' Only the schema that matches the selected tool's type is
                                ' removed. Other option data stored on the same element is left in
                                ' place.
                                For Each elem As Element In vOptionBrowser.SelOptionToolElements
                                    If .Type = OptionToolType.ObjectOption Then
                                        ' Checking IsValid first skips elements that no longer
                                        ' carry an entity of this schema, so DeleteEntity runs
                                        ' only where data exists.
                                        If elem.GetEntity(objOptSchema).IsValid Then elem.DeleteEntity(objOptSchema)
                                    ElseIf .Type = OptionToolType.PropertyOption Then
                                        If elem.GetEntity(propOptSchema).IsValid Then elem.DeleteEntity(propOptSchema)
                                    ElseIf .Type = OptionToolType.TextOption Then
                                        If elem.GetEntity(textOptSchema).IsValid Then elem.DeleteEntity(textOptSchema)
                                    ElseIf .Type = OptionToolType.TransformOption Then
                                        If elem.GetEntity(xformOptSchema).IsValid Then elem.DeleteEntity(xformOptSchema)
                                    ElseIf .Type = OptionToolType.ScopeBoxOption Then
                                        If elem.GetEntity(scopeBoxOptSchema).IsValid Then elem.DeleteEntity(scopeBoxOptSchema)
                                    ElseIf .Type = OptionToolType.GlobalParameterOption Then
                                        If elem.GetEntity(globalParameterOptSchema).IsValid Then elem.DeleteEntity(globalParameterOptSchema)
                                    ElseIf .Type = OptionToolType.ExtOpeningAutoDim Then
                                        If elem.GetEntity(extOpeningAutoDimSchema).IsValid Then elem.DeleteEntity(extOpeningAutoDimSchema)
                                    ElseIf .Type = OptionToolType.IntAutoDimWallOverride Then
                                        If elem.GetEntity(intAutoDimWallOverrideSchema).IsValid Then elem.DeleteEntity(intAutoDimWallOverrideSchema)
                                    End If
                                Next
                            End With
                            ' Commit makes all deletions one undoable step, named after the tool
                            ' type.
                            t.Commit()
                        End Using
                        ' The refresh runs after the commit, so the rebuilt list no longer
                        ' contains the removed data.
                        Me.RefreshOptionBrowser(activeDoc)
                    End If
                Else
                    'REMOVE ALL IN OPTIONTOOLS
                    If MessageBox.Show("Remove (" & vOptionBrowser.SelOptionTools.Count & ") selected 'Option Tools' from project?", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        Using t As Transaction = New Transaction(activeDoc, "Remove Option Tools")
                            t.Start()
                            ' Each tool's own Type picks the schema, so a selection that mixes
                            ' tool kinds is handled per tool. Element-less or derived kinds such
                            ' as workset entries match no branch and delete nothing.
                            For Each opt As OptionTool In vOptionBrowser.SelOptionTools
                                For Each elem As Element In opt.Elems
                                    If opt.Type = OptionToolType.ObjectOption Then
                                        If elem.GetEntity(objOptSchema).IsValid Then elem.DeleteEntity(objOptSchema)
                                    ElseIf opt.Type = OptionToolType.PropertyOption Then
                                        If elem.GetEntity(propOptSchema).IsValid Then elem.DeleteEntity(propOptSchema)
                                    ElseIf opt.Type = OptionToolType.TextOption Then
                                        If elem.GetEntity(textOptSchema).IsValid Then elem.DeleteEntity(textOptSchema)
                                    ElseIf opt.Type = OptionToolType.TransformOption Then
                                        If elem.GetEntity(xformOptSchema).IsValid Then elem.DeleteEntity(xformOptSchema)
                                    ElseIf opt.Type = OptionToolType.ScopeBoxOption Then
                                        If elem.GetEntity(scopeBoxOptSchema).IsValid Then elem.DeleteEntity(scopeBoxOptSchema)
                                    ElseIf opt.Type = OptionToolType.GlobalParameterOption Then
                                        If elem.GetEntity(globalParameterOptSchema).IsValid Then elem.DeleteEntity(globalParameterOptSchema)
                                    ElseIf opt.Type = OptionToolType.ExtOpeningAutoDim Then
                                        If elem.GetEntity(extOpeningAutoDimSchema).IsValid Then elem.DeleteEntity(extOpeningAutoDimSchema)
                                    ElseIf opt.Type = OptionToolType.IntAutoDimWallOverride Then
                                        If elem.GetEntity(intAutoDimWallOverrideSchema).IsValid Then elem.DeleteEntity(intAutoDimWallOverrideSchema)
                                    End If
                                Next
                            Next
                            t.Commit()
                        End Using
                        Me.RefreshOptionBrowser(activeDoc)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the exception message is shown. Control then continues to the flag reset below.
            MsgBox(ex.Message)
        End Try
        ' Clearing WaitingForRevit on every path, including after a caught exception, lets the
        ' window accept the next request.
        vOptionBrowser.WaitingForRevit = False
    End Sub
    ''' <summary>
    ''' Rebuilds the browser's whole list. Each enabled section reads its stored options, drops
    ''' elements outside the checked categories, merges elements with matching options into one
    ''' tool, builds display text, and appends an OptionTool.
    ''' </summary>
    Private Sub RefreshOptionBrowser(doc As Document)
        ' The rule XML is loaded once from the window's lspecFile. Every rule check below uses
        ' this same XDocument.
        Dim xdoc As Xml.Linq.XDocument = LotSpecXml.GetXdoc(Me.vOptionBrowser.lspecFile)

        'Get the Active view
        Dim av As View = Nothing
        ' In active-view mode av holds the current view and is passed to each collector. Otherwise
        ' av stays Nothing and collection covers the project.
        If vOptionBrowser.ActiveViewOnly = True Then
            av = doc.ActiveView
            vOptionBrowser.SearchScope = "View: " & av.Name
        Else
            vOptionBrowser.SearchScope = "Project: " & System.IO.Path.GetFileNameWithoutExtension(doc.PathName)
        End If

        ' A new collection replaces the old one instead of being cleared. Each section below then
        ' appends to it in a fixed order: object, property, text, transform, scope box, global
        ' parameter, opening auto-dimension, workset, interior lines, wall overrides.
        vOptionBrowser.OptionTools = New ObjectModel.ObservableCollection(Of OptionTool)

        'OBJECT OPTIONS
        If vOptionBrowser.ShowObjectOptions Then
            ' Grouping pattern: each element's option is read again and compared with the groups
            ' gathered so far. A match adds the element to that group; otherwise a new group
            ' starts with it. Example: if doors A and C share an option and B differs, the result
            ' is two tools, {A, C} and {B}.
            Dim uObjectOptions As New List(Of ObjectOpt)
            For Each vObjectOpt As ObjectOpt In OptionTools.GetObjectOptions(doc, av)
                Dim elem As Element = vObjectOpt.Elem
                If Not IncludeElemCategory(elem) Then Continue For
                ' Object options apply the condition filter to the raw Rule before grouping. The
                ' other sections filter on their built display text.
                If Not IncludeCondition(vObjectOpt.Rule) Then Continue For

                Dim vNewObjectOpt As ObjectOpt = OptionTools.GetObjectOption(elem)
                Dim existingOpt As ObjectOpt = vNewObjectOpt.FindDuplicate(uObjectOptions)
                If existingOpt Is Nothing Then
                    vNewObjectOpt.Elems.Add(elem)
                    uObjectOptions.Add(vNewObjectOpt)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            For Each uObjectOppt As ObjectOpt In uObjectOptions
                Dim hasTargetObjects As Boolean = False
                ' Each OptRule is built from the shared XDocument, and the non-Nothing result of
                ' ValidRule becomes the last OptionTool argument.
                Dim vRule As New OptRule(xdoc, uObjectOppt.Rule)
                Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                If vRulePart IsNot Nothing Then hasTargetObjects = True 'Set has Target objects as True if any of its Rule Part has a Target Object

                ' For object options the display text is the rule itself.
                Dim UObjectOpt As New OptionTool(OptionToolType.ObjectOption, uObjectOppt.Rule, uObjectOppt.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(UObjectOpt)
            Next
        End If

        'PROPERTY OPTIONS
        If vOptionBrowser.ShowPropertyOptions Then
            Dim uPropertyOptions As New List(Of Models.PropertyOpt)
            ' PropertyOptionCollectMode.All is passed to the property collector, and av limits
            ' collection to the view as in the other sections.
            For Each vPropertyOpt As Models.PropertyOpt In OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, av)
                Dim elem As Element = vPropertyOpt.Elem
                If Not IncludeElemCategory(elem) Then Continue For

                Dim vNewPropertyOpt As Models.PropertyOpt = OptionTools.GetPropertyOption(doc, elem, False)
                Dim existingOpt As Models.PropertyOpt = vNewPropertyOpt.FindDuplicate(uPropertyOptions)
                If existingOpt Is Nothing Then
                    vNewPropertyOpt.Elems.Add(elem)
                    uPropertyOptions.Add(vNewPropertyOpt)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            For Each uPropertyOpt As Models.PropertyOpt In uPropertyOptions
                Dim hasTargetObjects As Boolean = False
                Dim Rule_Display As String = ""
                ' Builds one line per condition with a non-empty rule, shaped like "IF R THEN
                ' Width = 900". Lines are joined with newlines, and conditions with empty rules
                ' add nothing.
                For Each vCond As PropertyOptCond In uPropertyOpt.Conditions
                    If String.IsNullOrEmpty(vCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                    Rule_Display &= "IF " & vCond.Rule & " " & "THEN "

                    ' A condition with no target parameter ends the loop. Later conditions are not
                    ' displayed, and the flag is set to True even though no rule was checked.
                    If vCond.ParameterId Is Nothing OrElse vCond.ParameterId = ElementId.InvalidElementId Then
                        Rule_Display &= "**MISSING TARGET PROPERTY**"
                        hasTargetObjects = True
                        Exit For
                    End If

                    ' The parameter is looked up on the group's Elem by integer id. Nothing here
                    ' is handled the same way as a missing id.
                    Dim param As Parameter = ProjectTools.GetParameterById(uPropertyOpt.Elem, vCond.ParameterId.IntegerValue)
                    If param Is Nothing Then
                        Rule_Display &= "**MISSING TARGET PROPERTY**"
                        hasTargetObjects = True
                        Exit For
                    End If

                    Rule_Display &= param.Definition.Name & " " & "= "

                    ' ElementId parameters point at a family type or other element. The text shows
                    ' "FamilyName: TypeName" for an ElementType and the plain element name
                    ' otherwise.
                    If param.StorageType = StorageType.ElementId Then 'TYPE
                        If vCond.ElementId Is Nothing OrElse vCond.ElementId = ElementId.InvalidElementId Then
                            Rule_Display &= "**MISSING TARGET FAMILY OR TYPE**"
                            hasTargetObjects = True
                            Exit For
                        End If
                        Dim eType As Element = doc.GetElement(vCond.ElementId)
                        If eType Is Nothing Then
                            Rule_Display &= "**MISSING TARGET FAMILY OR TYPE**"
                            hasTargetObjects = True
                            Exit For
                        End If
                        Dim fType As Autodesk.Revit.DB.ElementType = TryCast(eType, Autodesk.Revit.DB.ElementType)
                        If fType IsNot Nothing Then
                            Rule_Display &= fType.FamilyName & ": " & fType.Name
                        Else
                            Rule_Display &= eType.Name
                        End If
                    Else
                        ' Other storage types show the stored OptValue as-is.
                        Rule_Display &= vCond.OptValue
                    End If
                Next

                ' The condition filter tests the built text, so a search also matches parameter
                ' names and values, not only rule text.
                If Not IncludeCondition(Rule_Display) Then Continue For

                ' If a missing-target marker already set the flag, the rule checks are skipped;
                ' otherwise the first condition whose rule gives a RulePart sets it.
                If hasTargetObjects = False Then 'Dont check if already true
                    'Check Rule Part if no target element already found (test: no connection)
                    For Each vCond As PropertyOptCond In uPropertyOpt.Conditions
                        Dim vRule As New OptRule(xdoc, vCond.Rule)
                        Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                        If vRulePart IsNot Nothing Then
                            hasTargetObjects = True
                            Exit For
                        End If
                    Next
                End If
                Dim vPropertyOptTool As New OptionTool(OptionToolType.PropertyOption, Rule_Display, uPropertyOpt.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vPropertyOptTool)
            Next
        End If

        'TEXT OPTIONS
        If vOptionBrowser.ShowTextOptions Then
            ' Text options are grouped with the same find-or-add pattern.
            Dim uTextOptions As New List(Of TextOpt)
            For Each vTextOpt As TextOpt In OptionTools.GetTextOptions(doc, av)
                Dim elem As Element = vTextOpt.Elem
                If Not IncludeElemCategory(elem) Then Continue For
                Dim vNewTextOpt As TextOpt = OptionTools.GetTextOption(doc, elem)
                Dim existingOpt As TextOpt = vNewTextOpt.FindDuplicate(uTextOptions)
                If existingOpt Is Nothing Then
                    vNewTextOpt.Elems.Add(elem)
                    uTextOptions.Add(vNewTextOpt)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            For Each uTextOpt As TextOpt In uTextOptions
                Dim Rule_Display As String = ""
                ' A condition can give up to three lines. Example: rule R with prefix "A",
                ' ReplaceText False and suffix "B" gives "IF R THEN PREFIX = A" and then "IF R
                ' THEN SUFFIX = B".
                For Each vCond As TextOptCond In uTextOpt.Conditions
                    If String.IsNullOrEmpty(vCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(vCond.Prefix) = False Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN PREFIX = " & vCond.Prefix
                    End If
                    ' The TEXT line depends on the ReplaceText flag alone, so an empty replacement
                    ' text is still listed.
                    If vCond.ReplaceText = True Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN TEXT = " & vCond.Text
                    End If
                    If String.IsNullOrEmpty(vCond.Suffix) = False Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN SUFFIX = " & vCond.Suffix
                    End If
                Next
                If Not IncludeCondition(Rule_Display) Then Continue For

                Dim hasTargetObjects As Boolean = False
                ' The rule check runs over every condition, including those with empty rules that
                ' were left out of the display.
                For Each vCond As TextOptCond In uTextOpt.Conditions
                    Dim vRule As New OptRule(xdoc, vCond.Rule)
                    Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                    If vRulePart IsNot Nothing Then
                        hasTargetObjects = True
                        Exit For
                    End If
                Next
                Dim vTextOptTool As New OptionTool(OptionToolType.TextOption, Rule_Display, uTextOpt.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vTextOptTool)
            Next
        End If

        'TRANSFORM OPTIONS
        If vOptionBrowser.ShowTransformOptions Then
            Dim uTransformOptions As New List(Of TransformOpt)
            For Each vTransformOpt As TransformOpt In OptionTools.GetTransformOptions(doc, av)
                Dim elem As Element = vTransformOpt.Elem
                If Not IncludeElemCategory(elem) Then Continue For

                Dim vNewTransformOpt As TransformOpt = OptionTools.GetTransformOption(doc, elem)
                Dim existingOpt As TransformOpt = vNewTransformOpt.FindDuplicate(uTransformOptions)
                If existingOpt Is Nothing Then
                    vNewTransformOpt.Elems.Add(elem)
                    uTransformOptions.Add(vNewTransformOpt)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            ' Transform options show up to four lines per condition, each only when that action
            ' applies.
            For Each uTransformOpt As TransformOpt In uTransformOptions
                Dim Rule_Display As String = ""
                For Each vCond As TransformOptCond In uTransformOpt.Conditions
                    If String.IsNullOrEmpty(vCond.Rule) Then Continue For
                    ' The translate line appears only when an offset is non-zero. Example: X=0,
                    ' Y=2, Z=0 gives "THEN TRANSLATE 0, 2, 0".
                    If vCond.X <> 0 OrElse vCond.Y <> 0 OrElse vCond.Z <> 0 Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN TRANSLATE " & vCond.X & ", " & vCond.Y & ", " & vCond.Z
                    End If
                    ' The rotate line needs both the Rotate flag and a non-zero angle. Chr(176)
                    ' appends the degree sign, as in "THEN ROTATE 90°".
                    If vCond.Rotate = True AndAlso vCond.RotateAngle <> 0 Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN ROTATE " & vCond.RotateAngle & Chr(176)
                    End If
                    If vCond.Mirror = True Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN MIRROR"
                    End If
                    If vCond.Copy = True Then
                        If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                        Rule_Display &= "IF " & vCond.Rule & " " & "THEN COPY"
                    End If
                Next
                If Not IncludeCondition(Rule_Display) Then Continue For

                Dim hasTargetObjects As Boolean = False
                For Each vCond As TransformOptCond In uTransformOpt.Conditions
                    Dim vRule As New OptRule(xdoc, vCond.Rule)
                    Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                    If vRulePart IsNot Nothing Then
                        hasTargetObjects = True
                        Exit For
                    End If
                Next
                Dim vTransformOptTool As New OptionTool(OptionToolType.TransformOption, Rule_Display, uTransformOpt.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vTransformOptTool)
            Next
        End If

        'SCOPEBOX OPTIONS
        If vOptionBrowser.ShowScopeBoxOptions Then
            ' Scope box options are not grouped; every scope box becomes its own tool. The
            ' category filter is applied to the scope box element.
            For Each uScopeBoxOpt As ScopeBoxOpt In OptionTools.GetScopeBoxOptions(doc, av, Nothing, False, False)
                If Not IncludeElemCategory(uScopeBoxOpt.ScopeBox) Then Continue For
                Dim Rule_Display As String = ""
                For Each vCond As ScopeBoxOptCond In uScopeBoxOpt.Conditions
                    If String.IsNullOrEmpty(vCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                    ' The display lists the bare rules, one per line, with no IF/THEN wording.
                    Rule_Display &= vCond.Rule
                Next
                If Not IncludeCondition(Rule_Display) Then Continue For

                ' The tool's element list holds only the scope box itself.
                Dim uElems As New List(Of Element)
                uElems.Add(uScopeBoxOpt.ScopeBox)
                Dim hasTargetObjects As Boolean = False
                For Each vCond As ScopeBoxOptCond In uScopeBoxOpt.Conditions
                    Dim vRule As New OptRule(xdoc, vCond.Rule)
                    Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                    If vRulePart IsNot Nothing Then
                        hasTargetObjects = True
                        Exit For
                    End If
                Next
                Dim vScopeBoxOptTool As New OptionTool(OptionToolType.ScopeBoxOption, Rule_Display, uElems, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vScopeBoxOptTool)
            Next
        End If

        'GLOBAL PARAMETER OPTIONS
        'No Active view here
        If vOptionBrowser.ShowGlobalParameterOptions AndAlso vOptionBrowser.ActiveViewOnly = False Then

            Dim uGlobalParameterOpts As New List(Of GlobalParameterOpt)
            For Each uGlobalParameterOpt As GlobalParameterOpt In OptionTools.GetGlobalParameterOptions(doc)
                Dim Rule_Display As String = ""
                For Each vCond As GlobalParameterOptCond In uGlobalParameterOpt.Conditions
                    If String.IsNullOrEmpty(vCond.Rule) Then Continue For
                    If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                    ' Each line names the global parameter in quotes and shows the condition's
                    ' OptDisplayValue, as in "IF R THEN 'Name' = value".
                    Rule_Display &= "IF " & vCond.Rule & " " & "THEN " & "'" & uGlobalParameterOpt.Elem.Name & "'" & " = " & vCond.OptDisplayValue
                Next
                If Not IncludeCondition(Rule_Display) Then Continue For

                Dim uElems As New List(Of Element)
                uElems.Add(uGlobalParameterOpt.Elem)
                Dim hasTargetObjects As Boolean = False
                ' Global parameter options are not grouped; each has a single element, the
                ' parameter.
                For Each vCond As GlobalParameterOptCond In uGlobalParameterOpt.Conditions
                    Dim vRule As New OptRule(xdoc, vCond.Rule)
                    Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                    If vRulePart IsNot Nothing Then
                        hasTargetObjects = True
                        Exit For
                    End If
                Next
                Dim vGlobalParameterOptTool As New OptionTool(OptionToolType.GlobalParameterOption, Rule_Display, uElems, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vGlobalParameterOptTool)
            Next
        End If

        'OPENING AUTO DIMENSION OPTIONS
        If vOptionBrowser.ShowExtOpeningAutoDims Then
            Dim extOpeningAutoDims As New List(Of ExtOpeningAutoDim)
            For Each uExtOpeningAutoDim As ExtOpeningAutoDim In AutoDimTools.GetExtOpeningAutoDims(doc, av)
                ' Entries whose IsValid is False are skipped before grouping.
                If Not uExtOpeningAutoDim.IsValid Then Continue For
                Dim elem As Element = uExtOpeningAutoDim.Elem
                If Not IncludeElemCategory(elem) Then Continue For

                Dim vExtOpeningAutoDim As ExtOpeningAutoDim = AutoDimTools.GetExtOpeningAutoDim(doc, elem)
                Dim existingOpt As ExtOpeningAutoDim = vExtOpeningAutoDim.FindDuplicate(extOpeningAutoDims)
                If existingOpt Is Nothing Then
                    vExtOpeningAutoDim.Elems.Add(elem)
                    extOpeningAutoDims.Add(vExtOpeningAutoDim)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            For Each extOpeningAutoDim As ExtOpeningAutoDim In extOpeningAutoDims
                Dim Rule_Display As String = ""
                For Each vCond As ExtOpeningAutoDimCond In extOpeningAutoDim.Conditions
                    ' Conditions without a ViewId add no line.
                    If vCond.ViewId Is Nothing Then Continue For
                    Dim dimView As View = doc.GetElement(vCond.ViewId)
                    If String.IsNullOrEmpty(Rule_Display) = False Then Rule_Display &= vbNewLine
                    ' Builds "Dimension To <sides> @<faces> In <view>" with " If <rule>" appended
                    ' when a rule exists. A slash goes in only after an earlier flag in the same
                    ' group. Example: DimLeft and DimCenter with IsFront and IsRight in view V and
                    ' rule R give "Dimension To LEFT/CENTER @FRONT/RIGHT In V If R".
                    Rule_Display &= "Dimension To "
                    If vCond.DimLeft = True Then Rule_Display &= "LEFT"
                    If vCond.DimRight = True Then
                        If vCond.DimLeft = True Then Rule_Display &= "/"
                        Rule_Display &= "RIGHT"
                    End If
                    If vCond.DimCenter = True Then
                        If vCond.DimLeft = True OrElse vCond.DimRight = True Then Rule_Display &= "/"
                        Rule_Display &= "CENTER"
                    End If
                    Rule_Display &= " "
                    Rule_Display &= "@"
                    If vCond.IsFront = True Then Rule_Display &= "FRONT"
                    If vCond.IsBack = True Then
                        If vCond.IsFront = True Then Rule_Display &= "/"
                        Rule_Display &= "BACK"
                    End If
                    If vCond.IsLeft = True Then
                        If vCond.IsFront = True OrElse vCond.IsBack = True Then Rule_Display &= "/"
                        Rule_Display &= "LEFT"
                    End If
                    If vCond.IsRight = True Then
                        If vCond.IsFront = True OrElse vCond.IsBack = True OrElse vCond.IsLeft = True Then Rule_Display &= "/"
                        Rule_Display &= "RIGHT"
                    End If
                    Rule_Display &= " " & "In " & dimView.Name
                    If Not String.IsNullOrEmpty(vCond.Rule) Then Rule_Display &= " If " & vCond.Rule
                Next
                If Not IncludeCondition(Rule_Display) Then Continue For

                Dim hasTargetObjects As Boolean = False
                For Each vCond As ExtOpeningAutoDimCond In extOpeningAutoDim.Conditions
                    Dim vRule As New OptRule(xdoc, vCond.Rule)
                    Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                    If vRulePart IsNot Nothing Then
                        hasTargetObjects = True
                        Exit For
                    End If
                Next

                Dim UExtOpeningAutoDim As New OptionTool(OptionToolType.ExtOpeningAutoDim, Rule_Display, extOpeningAutoDim.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(UExtOpeningAutoDim)
            Next
        End If

        'WORKSET OPTIONS
        'No Active view here
        If vOptionBrowser.ShowWorksetOptions AndAlso vOptionBrowser.ActiveViewOnly = False Then
            ' Only worksets whose rule is non-empty are listed, and the condition filter is tested
            ' against the raw rule.
            Dim worksets As List(Of WorksetModel) = ProjectTools.GetWorksets(doc)
            For Each vWsModel As WorksetModel In worksets.Where(Function(wsm) String.IsNullOrEmpty(wsm.Rule) = False)
                If Not IncludeCondition(vWsModel.Rule) Then Continue For

                Dim filter As New FilteredElementCollector(doc)
                ' The False argument keeps the filter uninverted, so the collector returns the
                ' elements in this workset across the whole document.
                Dim worksetFilter As New ElementWorksetFilter(vWsModel.Workset.Id, False)
                Dim wsElems As IList(Of Element) = filter.WherePasses(worksetFilter).ToElements
                Dim hasTargetObjects As Boolean = False
                Dim vRule As New OptRule(xdoc, vWsModel.Rule)
                Dim vRulePart As RulePart = vRule.ValidRule(xdoc)
                If vRulePart IsNot Nothing Then hasTargetObjects = True 'Set has Target objects as True if any of its Rule Part has a Target Object
                ' The display reads as "KEEP 'WorksetName' IF rule".
                Dim Rule_Display As String = "KEEP " & "'" & vWsModel.Workset.Name & "' " & "IF " & vWsModel.Rule
                Dim UWorksetOpt As New OptionTool(OptionToolType.WorksetOption, Rule_Display, wsElems, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(UWorksetOpt)
            Next
        End If

        'INTERIOR AUTO DIMENSION LINES
        If vOptionBrowser.ShowIntAutoDimLines AndAlso String.IsNullOrEmpty(vOptionBrowser.ConditionContains) Then
            ' Interior auto-dimension lines are listed only when no condition search text is set.
            ' Their display text carries no rule.
            For Each intAutoDimLine As IntAutoDimLine In AutoDimTools.GetIntAutoDimLines(doc, av)
                Dim isError As Boolean = False
                ' The view name shown comes from the owner view of the dimension line element.
                Dim dimLineView As View = doc.GetElement(doc.GetElement(intAutoDimLine.DimensionLineId).OwnerViewId)
                Dim Rule_Display As String = "Interior Auto Dimension"
                ' When an offset line id is set, the exterior orientation is left out of the text.
                ' Orientation shows only when there is no offset line.
                If Not intAutoDimLine.OffsetLineId Is Nothing AndAlso intAutoDimLine.OffsetLineId <> ElementId.InvalidElementId Then
                    Rule_Display &= " w/Offset Line"
                ElseIf intAutoDimLine.ExteriorOrientation <> Orientation.None Then
                    Rule_Display = Rule_Display & " @Exterior " & intAutoDimLine.ExteriorOrientation.ToString
                End If
                Rule_Display &= " " & "In " & dimLineView.Name

                ' The tool's elements are the dimension line plus its offset line when that line
                ' still exists.
                Dim dimElem As New List(Of Element)
                dimElem.Add(doc.GetElement(intAutoDimLine.DimensionLineId))
                If Not intAutoDimLine.OffsetLineId Is Nothing AndAlso intAutoDimLine.OffsetLineId <> ElementId.InvalidElementId Then
                    ' A missing offset line, or any exception while fetching it, marks the entry
                    ' as an error, and the refresh carries on.
                    Try
                        Dim offsetLine As Element = doc.GetElement(intAutoDimLine.OffsetLineId)
                        If offsetLine Is Nothing Then
                            isError = True
                            Rule_Display &= vbNewLine & "**MISSING OFFSET LINE**"
                        Else
                            dimElem.Add(offsetLine)
                        End If
                    Catch ex As Exception
                        isError = True
                        Rule_Display &= vbNewLine & "**MISSING OFFSET LINE**"
                    End Try
                End If

                'Check if SPLINE + no offset line
                If TypeOf (doc.GetElement(intAutoDimLine.DimensionLineId)) Is DetailNurbSpline AndAlso
                (intAutoDimLine.OffsetLineId Is Nothing OrElse intAutoDimLine.OffsetLineId = ElementId.InvalidElementId) AndAlso
                intAutoDimLine.ExteriorOrientation = Orientation.None Then
                    ' A spline dimension line with neither an offset line nor an exterior
                    ' orientation is flagged with an error line.
                    isError = True
                    Rule_Display &= vbNewLine & "**SPLINE NEEDS OFFSET LINE OR EXT. ORIENTATION**"
                End If
                ' isError fills the argument that other sections use for rule results, so for
                ' these entries the flag marks a missing offset line or an unusable spline.
                Dim UIntAutoDimLine As New OptionTool(OptionToolType.IntAutoDimLine, Rule_Display, dimElem, isError)
                vOptionBrowser.OptionTools.Add(UIntAutoDimLine)
            Next
        End If

        'INTERIOR AUTO DIMENSION WALL OVERRIDES
        If vOptionBrowser.ShowIntAutoDimWallOverrides AndAlso String.IsNullOrEmpty(vOptionBrowser.ConditionContains) Then
            ' Wall overrides are shown only without a condition search, and are grouped with the
            ' same find-or-add pattern.
            Dim intAutoDimWallOverrides As New List(Of IntAutoDimWallOverride)
            For Each uIntAutoDimWallOverride As IntAutoDimWallOverride In AutoDimTools.GetIntAutoDimWallOverrides(doc, av)
                Dim elem As Element = uIntAutoDimWallOverride.Elem
                If Not IncludeElemCategory(elem) Then Continue For

                Dim vIntAutoDimWallOverride As IntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(elem)
                Dim existingOpt As IntAutoDimWallOverride = vIntAutoDimWallOverride.FindDuplicate(intAutoDimWallOverrides)
                If existingOpt Is Nothing Then
                    vIntAutoDimWallOverride.Elems.Add(elem)
                    intAutoDimWallOverrides.Add(vIntAutoDimWallOverride)
                Else
                    existingOpt.Elems.Add(elem)
                End If
            Next

            For Each uIntAutoDimWallOverride As IntAutoDimWallOverride In intAutoDimWallOverrides
                Dim hasTargetObjects As Boolean = False
                ' The override's Description is the display text, and the flag passed to
                ' OptionTool stays False.
                Dim Rule_Display As String = uIntAutoDimWallOverride.Description
                Dim vIntAutoDimWallOverrideTool As New OptionTool(OptionToolType.IntAutoDimWallOverride, Rule_Display, uIntAutoDimWallOverride.Elems.ToList, hasTargetObjects)
                vOptionBrowser.OptionTools.Add(vIntAutoDimWallOverrideTool)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True for every element when ShowAllCategories is set. Otherwise the element's
    ''' category name must equal, ignoring case, the name of a checked category. Elements with no
    ''' category are never included in that mode.
    ''' </summary>
    Private Function IncludeElemCategory(elem As Element) As Boolean
        If Not Me.vOptionBrowser.ShowAllCategories Then
            For Each catmodel As CategoryModel In Me.vOptionBrowser.Categories
                ' The comparison uses names, not category ids. Example: "Doors" matches a checked
                ' "doors" entry.
                If Not elem.Category Is Nothing AndAlso catmodel.IsChecked AndAlso elem.Category.Name.ToLower = catmodel.Category.Name.ToLower Then Return True
            Next
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' An empty search text lets every entry through. Otherwise the text must contain it, ignoring
    ''' case. Example: a search for "door" keeps "IF Door Style THEN ..." and drops entries without
    ''' that word.
    ''' </summary>
    Private Function IncludeCondition(txt As String) As Boolean
        If String.IsNullOrEmpty(vOptionBrowser.ConditionContains) = False AndAlso
           txt.ToLower.Contains(vOptionBrowser.ConditionContains.ToLower) = False Then Return False
        Return True
    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function


End Class
