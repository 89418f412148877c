' Defines the Revit external commands that open LotSpec windows over the active document.
' SolveHistory and BatchOptionBrowser hand off to methods on the shared ExtApp.thisApp instance,
' and ServerMonitor keeps a single modeless window in a field on that instance.
' GlobalParameterOptions, WorksetOptions and UpdateCADLinkPaths each open a modal window that is
' given the document's LotSpec XML path and owned by Revit's main window. EditSettings loads
' stored project settings into the Settings window; if the dialog is accepted, it writes them back
' inside one transaction group and then refreshes the open panels.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports System.Windows.Interop
Imports System.Windows
Imports LotSpec.Common


Namespace Commands


    ''' <summary>
    ''' ReadOnly mode means this command cannot open transactions of its own; it only checks
    ''' availability and opens the history view.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)> _
    Public Class SolveHistory
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' The result is used as a pair: element 0 is compared with False and element 1 is the
            ' text shown to the user when LotSpec is not available.
            Dim initRes = SettingTools.IsLotSpecAvailable(doc)
            If initRes(0) = False Then
                MessageBox.Show(initRes(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                ' Succeeded is returned even when the check fails, so Revit adds no error of its
                ' own and the message box is the only feedback.
                Return Result.Succeeded
            End If

            ExtApp.thisApp.ShowSolveHistory(commandData.Application)

            Return Result.Succeeded

        End Function

    End Class


    <Transaction(TransactionMode.ReadOnly)> _
    Public Class ServerMonitor
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' The monitor window is kept on ExtApp.thisApp so repeated runs reuse one modeless
            ' instance; a later run only brings it to focus.
            If ExtApp.thisApp.ServerMonitor Is Nothing Then
                ExtApp.thisApp.ServerMonitor = New LotSpec.Revit.Views.ServerMonitor()
                ' Setting the owner to Revit's main window handle keeps this WPF window above
                ' Revit and lets it minimize and close with Revit's window.
                Dim helper As WindowInteropHelper = New WindowInteropHelper(ExtApp.thisApp.ServerMonitor)
                helper.Owner = uiApp.MainWindowHandle
                ' The window is filled before Show, so it displays current data on first
                ' appearance; Show returns at once and the command ends while the window stays
                ' open.
                ExtApp.thisApp.ServerMonitor.RefreshAll()
                ExtApp.thisApp.ServerMonitor.Show()
            Else
                ExtApp.thisApp.ServerMonitor.Focus()
            End If


            Return Result.Succeeded

        End Function
    End Class


    <Transaction(TransactionMode.ReadOnly)> _
    Public Class BatchOptionBrowser
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ExtApp.thisApp.ShowBatchOptionBrowser(commandData.Application)

            Return Result.Succeeded

        End Function
    End Class


    ''' <summary>
    ''' Manual mode is used because the dialog receives the document and may open its own
    ''' transactions against it.
    ''' </summary>
    <Transaction(TransactionMode.Manual)> _
    Public Class GlobalParameterOptions
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            Dim win As LotSpec.Revit.Views.GlobalParameterOptions = New LotSpec.Revit.Views.GlobalParameterOptions(doc)
            ' The LotSpec XML path is assigned before ShowDialog, which blocks until the window
            ' closes, so the window can read it while it is open.
            win.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            Dim helper As WindowInteropHelper = New WindowInteropHelper(win)
            helper.Owner = uiApp.MainWindowHandle
            win.ShowDialog()

            Return Result.Succeeded

        End Function
    End Class


    <Transaction(TransactionMode.Manual)> _
    Public Class WorksetOptions
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            Dim win As LotSpec.Revit.Views.WorksetOptions = New LotSpec.Revit.Views.WorksetOptions(doc)
            win.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            Dim helper As WindowInteropHelper = New WindowInteropHelper(win)
            helper.Owner = uiApp.MainWindowHandle
            win.ShowDialog()

            Return Result.Succeeded

        End Function
    End Class


    <Transaction(TransactionMode.Manual)> _
    Public Class UpdateCADLinkPaths
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            Dim win As UpdateCADLinks = New UpdateCADLinks(doc)
            win.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            Dim helper As WindowInteropHelper = New WindowInteropHelper(win)
            helper.Owner = uiApp.MainWindowHandle
            win.ShowDialog()

            Return Result.Succeeded

        End Function
    End Class


    ''' <summary>
    ''' Manual transaction mode is needed because the save path below opens a TransactionGroup and a
    ''' Transaction directly.
    ''' </summary>
    <Transaction(TransactionMode.Manual)> _
    <Regeneration(RegenerationOption.Manual)> _
    Public Class EditSettings
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim bln As Boolean?

            ' When project initialization reports False the command ends without opening the
            ' settings window, and it still reports success to Revit.
            If SettingTools.InitializeProject(doc, lspecFile) = False Then Return Result.Succeeded

            Dim win = New LotSpec.Revit.Views.Settings(doc)

            ' The dispatch queue folder is an application setting rather than a project setting;
            ' it is written back under the same key when the dialog is accepted.
            win.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder")

            'Project Settings
            Dim proSet = LotSpecXml.GetProjectSettings(lspecFile)
            ' proSet is kept as the baseline that win.ProjectSettings is compared with after the
            ' dialog closes, to decide whether the XML file needs rewriting.
            win.ProjectSettings = LotSpecXml.GetProjectSettings(lspecFile)

            'View Settings
            win.RefreshViewSettings()

            'Export 3D Settings
            win.Export3DViews = New ObjectModel.ObservableCollection(Of ViewModel)(SettingTools.GetExport3DViews(doc))

            'Purge After Solve
            win.PurgeAfterSolve = SettingTools.GetBoolProjectSetting(doc, MySchemas.PurgeAfterSolveSchema)

            'Workset Header textnote type
            Dim nTypeId As ElementId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType)
            Dim collector = New FilteredElementCollector(doc)
            collector.OfClass(GetType(TextNoteType))
            ' All text note types in the document are listed and sorted by name for the dropdown.
            Dim nTypes = From tnt As TextNoteType In collector Order By tnt.Name
            win.TextNoteTypes = New ObjectModel.ObservableCollection(Of TextNoteType)(nTypes)
            Dim textTypeId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema)
            ' If no text type was stored, or the stored id is invalid, the document's default text
            ' note type is preselected instead.
            If textTypeId Is Nothing OrElse textTypeId = ElementId.InvalidElementId Then textTypeId = nTypeId
            Dim text = From elem As TextNoteType In win.TextNoteTypes Where elem.Id = textTypeId
            ' If the id matches no listed type, for example because the stored type was deleted,
            ' OptionLabelTextType is not set here.
            If text.Count > 0 Then win.OptionLabelTextType = text(0)

            'Workset Header line style
            win.LineStyles = New ObjectModel.ObservableCollection(Of Element)(ProjectTools.GetLineStyles(doc))
            ' The stored line style is matched by integer id value; when there is no stored value
            ' or no match, no line style is preselected.
            Dim LineStyleId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema)
            If LineStyleId IsNot Nothing Then
                For Each elem As Element In win.LineStyles
                    If elem.Id.IntegerValue = LineStyleId.IntegerValue Then
                        win.OptionLabelLineStyle = elem
                        Exit For
                    End If
                Next
            End If

            'Sub cat for reference planes 
            win.RefPlaneSubCats.Add(New CategoryModel(Nothing, True))
            ' The first entry wraps a Nothing category and stands for "no subcategory"; it is the
            ' default selection when nothing stored matches.
            win.SelRefPlaneSubCat = win.RefPlaneSubCats(0)

            Dim genericCat As Category = Category.GetCategory(doc, BuiltInCategory.OST_CLines)
            ' One model is added for each subcategory of the OST_CLines category, the category
            ' that the reference plane subcategory parameter refers to.
            For Each subcat As Category In genericCat.SubCategories
                Dim subModel As CategoryModel = New CategoryModel(subcat, True)
                win.RefPlaneSubCats.Add(subModel)
            Next

            ' raddSub keeps the stored subcategory id as an integer, with -1 meaning none stored,
            ' so the save path can tell whether the user changed it.
            Dim raddSub As Integer = -1
            Dim raddSubId As ElementId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.ReferencePlaneSubCategorySchema)
            If raddSubId IsNot Nothing Then
                raddSub = raddSubId.IntegerValue
                Dim raddSubCat As Element = doc.GetElement(raddSubId)

                ' The stored subcategory is matched to a model by name, not by id; if the stored
                ' id no longer resolves to an element, the default entry stays selected.
                For Each model In win.RefPlaneSubCats
                    If model IsNot Nothing AndAlso raddSubCat IsNot Nothing Then
                        If model.Name = raddSubCat.Name Then
                            win.SelRefPlaneSubCat = model
                            Exit For
                        End If
                    End If
                Next
            End If

            'View Sheet Set for lot views 
            Dim lotVssmList As New List(Of ViewSheetSetModel)
            Dim vssSchema As Schema = MySchemas.LotViewSheetSetSchema
            Dim vssCollector = New FilteredElementCollector(doc)
            vssCollector.OfClass(GetType(ViewSheetSet)).WhereElementIsNotElementType()
            ' A view sheet set counts as the lot set when it carries a valid entity of the lot
            ' view sheet set schema; if more than one does, the last one enumerated is selected.
            For Each vss As ViewSheetSet In vssCollector
                Dim lotVssm As ViewSheetSetModel = New ViewSheetSetModel(vss)
                lotVssmList.Add(lotVssm)
                Dim vssEntity As Entity = vss.GetEntity(vssSchema)
                If vssEntity.IsValid Then win.SelViewSheetSet = lotVssm
            Next

            ' An empty model is added as the "none" choice and becomes the selection when no set
            ' carries the schema entity; the combined list is then sorted by name.
            Dim emptyLotVssm As New ViewSheetSetModel()
            lotVssmList.Add(emptyLotVssm)
            If win.SelViewSheetSet Is Nothing Then win.SelViewSheetSet = emptyLotVssm
            win.ViewSheetSets = New ObjectModel.ObservableCollection(Of ViewSheetSetModel)(From vssm As ViewSheetSetModel In lotVssmList Order By vssm.Name)

            'Project Template Files
            win.ProjectFiles = New ObjectModel.ObservableCollection(Of ProjectFile)(SettingTools.GetProjectFiles(lspecFile))

            'Solve Routines 
            win.SolveRoutines = New ObjectModel.ObservableCollection(Of RevitSolveRoutine)((From sr In SettingTools.GetSolveRoutines(lspecFile) Order By sr.SortOrder))

            'Open Edit Settings
            Dim helper = New WindowInteropHelper(win)
            helper.Owner = uiApp.MainWindowHandle
            ' ShowDialog returns a nullable Boolean; in the If below a Nothing result behaves like
            ' False, so only an explicit accept saves anything.
            bln = win.ShowDialog
            If bln Then
                SettingTools.SaveAppSetting("DispatchQueueFolder", win.DispatchQueue)
                ' Failure rollback is switched on and a fresh SolveLog is created before any
                ' writes, so failure messages raised during the saves collect in
                ' sl.RevitFailureMessages and can be shown after the group closes.
                ExtApp.thisApp.RollBackFailures = True
                ExtApp.thisApp.sl = New SolveLog(SolveRequest.None)

                ' The group gathers every save below into one undo entry; if an exception leaves
                ' it without Assimilate, disposing the started group rolls back its transactions.
                Using tg As New TransactionGroup(doc, "Edit LotSpec Settings")

                    tg.Start()

                    'Save view settings
                    win.SaveViewSettings(False)

                    'Export 3D Settings
                    SettingTools.SaveExport3DViews(doc, win.Export3DViews.ToList)

                    'Purge After Solve
                    SettingTools.SaveBoolProjectSetting(doc, MySchemas.PurgeAfterSolveSchema, win.PurgeAfterSolve)

                    Dim preserveWorksetsValue As Integer
                    If win.PreserveWorksets Then
                        preserveWorksetsValue = 1
                    Else
                        preserveWorksetsValue = 2
                    End If

                    'Workset Header textnote type
                    SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionLabelTextTypeSchema, win.OptionLabelTextType.Id)

                    'Reference Plane subcategory
                    Dim saveRADDSub As Integer = -1
                    ' saveRADDSub uses the same -1 convention as raddSub. Example: stored
                    ' subcategory id 5000 and the user picks the "none" entry gives 5000 versus
                    ' -1, so the setting is cleared and every affected plane is reset.
                    If win.SelRefPlaneSubCat.Category IsNot Nothing Then saveRADDSub = win.SelRefPlaneSubCat.Category.Id.IntegerValue
                    If Not raddSub = saveRADDSub Then
                        'Update the Projects Settings 
                        raddSubId = Nothing
                        If win.SelRefPlaneSubCat.Category IsNot Nothing Then raddSubId = win.SelRefPlaneSubCat.Category.Id
                        SettingTools.SaveElemIdProjectSetting(doc, MySchemas.ReferencePlaneSubCategorySchema, raddSubId)
                        'Fix the Reference Planes in the OptionSets 
                        Dim updateRefPlanesList As New List(Of ReferencePlane)
                        ' Each scope box option condition can reference up to four planes; they
                        ' are gathered into one list, with duplicates removed by integer id, so
                        ' each plane's parameter is set exactly once.
                        For Each ssopt As ScopeBoxOpt In OptionTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
                            For Each cond As ScopeBoxOptCond In ssopt.Conditions
                                If Not cond.FromPlane1 Is Nothing Then
                                    Dim updatePlaneSearch = From rp As ReferencePlane In updateRefPlanesList Where rp.Id.IntegerValue = cond.FromPlane1.Id.IntegerValue
                                    If updatePlaneSearch.Count < 1 Then updateRefPlanesList.Add(cond.FromPlane1)
                                End If
                                If Not cond.FromPlane2 Is Nothing Then
                                    Dim updatePlaneSearch = From rp As ReferencePlane In updateRefPlanesList Where rp.Id.IntegerValue = cond.FromPlane2.Id.IntegerValue
                                    If updatePlaneSearch.Count < 1 Then updateRefPlanesList.Add(cond.FromPlane2)
                                End If
                                If Not cond.ToPlane1 Is Nothing Then
                                    Dim updatePlaneSearch = From rp As ReferencePlane In updateRefPlanesList Where rp.Id.IntegerValue = cond.ToPlane1.Id.IntegerValue
                                    If updatePlaneSearch.Count < 1 Then updateRefPlanesList.Add(cond.ToPlane1)
                                End If
                                If Not cond.ToPlane2 Is Nothing Then
                                    Dim updatePlaneSearch = From rp As ReferencePlane In updateRefPlanesList Where rp.Id.IntegerValue = cond.ToPlane2.Id.IntegerValue
                                    If updatePlaneSearch.Count < 1 Then updateRefPlanesList.Add(cond.ToPlane2)
                                End If
                            Next
                        Next
                        ' Parameter.Set needs an open transaction, so the plane updates get their
                        ' own transaction inside the group.
                        Using tx As New Transaction(doc, "Update Scope Box Option Reference Planes")
                            tx.Start()
                            ' A cleared selection is written as InvalidElementId, which takes the
                            ' planes out of any subcategory.
                            If raddSubId Is Nothing Then raddSubId = ElementId.InvalidElementId
                            For Each refPlane In updateRefPlanesList
                                Dim subCatParam As Parameter = refPlane.Parameter(BuiltInParameter.CLINE_SUBCATEGORY)
                                subCatParam.Set(raddSubId)
                            Next
                            tx.Commit()
                        End Using
                    End If

                    'Option Label Line Style
                    LineStyleId = Nothing
                    ' When no line style is chosen, Nothing is saved in place of the previous id.
                    If win.OptionLabelLineStyle IsNot Nothing Then LineStyleId = win.OptionLabelLineStyle.Id
                    SettingTools.SaveElemIdProjectSetting(doc, MySchemas.OptionLabelLineStyleSchema, LineStyleId)

                    'Lot View Sheet Set
                    SettingTools.SaveLotViewSheetSet(doc, win.SelViewSheetSet)

                    tg.Assimilate()

                End Using

                ' Rollback is switched off only after the group has been assimilated, and the log
                ' is shown only when failures were collected during the saves.
                ExtApp.thisApp.RollBackFailures = False
                If ExtApp.thisApp.sl.RevitFailureMessages.Count > 0 Then
                    ProjectTools.RemoveDuplicateFailureMessages()
                    Dim log As FailureMessageLog = New FailureMessageLog(ExtApp.thisApp.sl.RevitFailureMessages)
                    log.ShowDialog()
                End If
                ' Clearing sl afterwards means the log created for this save is not reused by
                ' later operations.
                ExtApp.thisApp.sl = Nothing

                'Save Project Settings
                If (proSet.IsRotatedPlan = win.ProjectSettings.IsRotatedPlan _
                   AndAlso proSet.CenterLabelMaxObjectExtents = win.ProjectSettings.CenterLabelMaxObjectExtents _
                   AndAlso proSet.GroupLabelsMaxObjectDistance = win.ProjectSettings.GroupLabelsMaxObjectDistance _
                   AndAlso proSet.IgnoreWarningsWithoutResolutions = win.ProjectSettings.IgnoreWarningsWithoutResolutions _
                   AndAlso proSet.XrayDatabase.ToLower = win.ProjectSettings.XrayDatabase.ToLower) = False _
                    OrElse proSet.ReloadLinkedDrawingsAfterSolve <> win.ProjectSettings.ReloadLinkedDrawingsAfterSolve Then
                    LotSpecXml.SaveProjectSettings(lspecFile, win.ProjectSettings)
                End If


            End If

            ' The panels are refreshed whether the dialog was accepted or cancelled; the server
            ' panel is refreshed only if it has been created.
            ExtApp.thisApp.EditOptionsPanel.RefreshAll()

            If Not ExtApp.thisApp.ServerPanel Is Nothing Then
                ExtApp.thisApp.ServerPanel.RefreshAll()
            End If

            Return Result.Succeeded

        End Function
    End Class
End Namespace
