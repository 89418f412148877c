' Defines the add-in's external commands and the availability classes Revit queries to enable or
' grey out their buttons. Every availability class except IntAutoDimAvailability first calls the
' shared LotSpecAvailable.IsAvailable gate. That gate checks the QlmValid flag, requires a saved
' non-family project and checks the folder the project sits in. Each class then adds its own test
' on cloud storage, the active view type, or the edit and solve objects held on ExtApp.thisApp, so
' a command is disabled while a related editor or solve is in progress. The commands open WPF
' dialogs owned by the Revit main window or show dockable panes, read and save settings through
' SettingTools, and reload or re-path Revit links.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel
Imports System.Windows

Namespace Commands

#Region "Availability"
    Public Module LotSpecAvailable
        ''' <summary>
        ''' Shared gate for nearly every command, so a change here enables or disables all of them
        ''' at once; it returns False as soon as any precondition fails.
        ''' </summary>
        Public Function IsAvailable(ui As UIApplication) As Boolean
            ' QlmValid is also rewritten by AboutLotSpec after its dialog closes, so availability
            ' can change without reopening the document.
            If Not ExtApp.thisApp.QlmValid Then Return False

            Dim uidoc As UIDocument = ui.ActiveUIDocument
            If uidoc Is Nothing Then Return False

            Dim doc = uidoc.Document
            ' Family documents have an OwnerFamily, so the family editor never enables these
            ' commands.
            If Not doc.OwnerFamily Is Nothing Then Return False
            ' A document that has never been saved has an empty PathName, and the folder test
            ' below needs a real file location.
            If String.IsNullOrEmpty(doc.PathName) Then Return False
            ' A workshared document is accepted only when it reports a non-empty central model
            ' path.
            If doc.IsWorkshared AndAlso doc.GetWorksharingCentralModelPath.Empty Then Return False

            ' Cloud models have no local folder, so only local files go through the directory-name
            ' test.
            If Not doc.IsModelInCloud Then
                Dim docFile As New FileInfo(doc.PathName)
                Dim docDir As DirectoryInfo = docFile.Directory
                ' DirectoryInfo resolves the "..\" segment, so parentDir.Name is the folder above
                ' the document's own folder. The test that follows amounts to rejecting the
                ' document when the folder or its parent, compared case-insensitively, is the
                ' solved category, or when either is the option sets category. For example, a file
                ' whose own folder is named after SolvedCategory is rejected, and so is one whose
                ' parent folder is named after OptionSetsCategory.
                Dim parentDir As New DirectoryInfo(Path.Combine(docDir.FullName, "..\"))
                ' return false if LotSpec Option Sets Category is current directory

                If Not (docDir.Name.ToLower <> LotSpec.Common.LotSpecDefaults.SolvedCategory.ToLower AndAlso parentDir.Name.ToLower <> LotSpec.Common.LotSpecDefaults.SolvedCategory.ToLower AndAlso docDir.Name.ToLower <> LotSpec.Common.LotSpecDefaults.OptionSetsCategory.ToLower) OrElse parentDir.Name.ToLower = LotSpec.Common.LotSpecDefaults.OptionSetsCategory.ToLower Then Return False
            End If
            ' Reached by cloud models that passed the earlier checks, or by local files outside
            ' the solved and option sets folders.
            Return True
        End Function
    End Module
    ''' <summary>
    ''' Adds nothing to the shared gate; used for commands that need only the general preconditions.
    ''' </summary>
    Public Class LotSpecAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            Return True
        End Function
    End Class
    Public Class CloudModelSettingsAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False

            Dim uidoc As UIDocument = ui.ActiveUIDocument
            If uidoc Is Nothing Then Return False

            Dim doc = uidoc.Document
            ' Enabled only for cloud-hosted models, because the settings it guards replace the
            ' local folder layout those models lack.
            If Not doc.IsModelInCloud Then Return False
            Return True
        End Function
    End Class
    Public Class ManageLinkPathsAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False

            Dim uidoc As UIDocument = ui.ActiveUIDocument
            If uidoc Is Nothing Then Return False

            Dim doc = uidoc.Document
            ' The mirror of the cloud check: link path management works on local files only.
            If doc.IsModelInCloud Then Return False
            Return True
        End Function
    End Class
    Public Class SettingsAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            Return True
        End Function
    End Class
    Public Class IntAutoDimAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            ' Returns False for every document and view, so the command bound to this class stays
            ' disabled.
            Return False
        End Function
    End Class
    Public Class ExtOpeningAutoDimAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' While ExtApp.thisApp holds an EditExtOpeningAutoDim object, the command is disabled
            ' so a second session cannot start; the following classes use the same pattern for
            ' their own edit objects.
            If Not ExtApp.thisApp.EditExtOpeningAutoDim Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class ObjectOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            If Not ExtApp.thisApp.EditObjectOpt Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class TransformOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            If Not ExtApp.thisApp.EditTransformOpt Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class PropertyOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            If Not ExtApp.thisApp.EditPropertyOpt Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class TextOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            If Not ExtApp.thisApp.EditTextOpt Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class InPlaceOptionLabelsAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' ActiveUIDocument is non-null here because IsAvailable has already returned False
            ' when it is missing.
            Dim view = ui.ActiveUIDocument.ActiveView

            Dim viewPlan = TryCast(view, Autodesk.Revit.DB.ViewPlan)
            Dim viewSection = TryCast(view, Autodesk.Revit.DB.ViewSection)
            Dim viewSheet = TryCast(view, Autodesk.Revit.DB.ViewSheet)
            Dim viewDrafting = TryCast(view, Autodesk.Revit.DB.ViewDrafting)
            Dim view3D = TryCast(view, Autodesk.Revit.DB.View3D)

            ' True when the active view is a plan, section, drafting, 3D or sheet view; other view
            ' types, such as schedules or legends, fall through to False.
            If Not (viewPlan Is Nothing AndAlso viewSection Is Nothing AndAlso viewDrafting Is Nothing AndAlso view3D Is Nothing) OrElse Not viewSheet Is Nothing Then Return True

            Return False
        End Function
    End Class
    Public Class LocationOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' ViewPlan covers the plan-type views, so the command is enabled only when one of them
            ' is active.
            Dim view = TryCast(ui.ActiveUIDocument.ActiveView, Autodesk.Revit.DB.ViewPlan)
            If Not view Is Nothing Then Return True
            Return False
        End Function
    End Class
    Public Class ScopeBoxOptionAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' Disabled while a scope box option is being edited; otherwise enabled only in plan
            ' views.
            If Not ExtApp.thisApp.EditScopeBoxOpt Is Nothing Then Return False
            Dim view = TryCast(ui.ActiveUIDocument.ActiveView, Autodesk.Revit.DB.ViewPlan)
            If Not view Is Nothing Then Return True
            Return False
        End Function
    End Class
    Public Class DisplaceOptionLabelsAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            Dim view = TryCast(ui.ActiveUIDocument.ActiveView, Autodesk.Revit.DB.ViewPlan)
            If Not view Is Nothing Then Return True
            Return False
        End Function
    End Class
    Public Class SolveViewAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' Disabled while a scope box edit, a project solve or an option set solve is in
            ' progress, so solves never overlap those operations.
            If Not (ExtApp.thisApp.EditScopeBoxOpt Is Nothing AndAlso ExtApp.thisApp.SolveProjectProgress Is Nothing) OrElse Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False
            Dim view = TryCast(ui.ActiveUIDocument.ActiveView, Autodesk.Revit.DB.ViewPlan)
            If view Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class SolveProjectAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            ' The project browser and system browser can be reported as the active view, and
            ' solving from them is refused.
            If ui.ActiveUIDocument.ActiveView.ViewType = ViewType.ProjectBrowser OrElse ui.ActiveUIDocument.ActiveView.ViewType = ViewType.SystemBrowser Then Return False
            ' Unlike SolveView, this also blocks while a multiple-project solve is running.
            If Not (ExtApp.thisApp.EditScopeBoxOpt Is Nothing AndAlso ExtApp.thisApp.SolveProjectProgress Is Nothing AndAlso ExtApp.thisApp.SolveMultipleProjectsProgress Is Nothing) OrElse Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False
            Return True
        End Function
    End Class
    Public Class SolvePreviewAvailability
        Implements IExternalCommandAvailability

        Public Function IsCommandAvailable(ui As UIApplication, cs As Autodesk.Revit.DB.CategorySet) As Boolean _
                            Implements IExternalCommandAvailability.IsCommandAvailable
            If Not LotSpecAvailable.IsAvailable(ui) Then Return False
            Dim uidoc As UIDocument = ui.ActiveUIDocument
            If uidoc Is Nothing Then Return False

            Dim doc = uidoc.Document
            ' Workshared documents never get a preview, even when every other condition holds.
            If doc.IsWorkshared Then Return False
            If ui.ActiveUIDocument.ActiveView.ViewType = ViewType.ProjectBrowser OrElse ui.ActiveUIDocument.ActiveView.ViewType = ViewType.SystemBrowser Then Return False
            ' Same exclusions as SolveView, but any view type except the browsers is allowed.
            If Not (ExtApp.thisApp.EditScopeBoxOpt Is Nothing AndAlso ExtApp.thisApp.SolveProjectProgress Is Nothing) OrElse Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False
            Return True
        End Function
    End Class
#End Region

#Region "General"

    ''' <summary>
    ''' ReadOnly mode means this command cannot open transactions or change the model.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class AboutLotSpec
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' Get application object
            Dim uiApp As UIApplication = commandData.Application
            Dim strVersion As String = ""

            ' Beta builds show the full file version; release builds show the assembly version.
            If My.Settings.IsBeta Then
                Dim myAsm As System.Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
                Dim myInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAsm.Location)
                strVersion = myInfo.FileVersion
            Else
                strVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
                ' The last dot-separated part is dropped, so an assembly version of the form
                ' A.B.C.D is shown as A.B.C.
                strVersion = strVersion.Substring(0, strVersion.LastIndexOf("."))
            End If

            Dim wdAbout As New Common.Views.About(ExtApp.thisApp.lv, strVersion, ExtApp.thisApp.QlmSettingsFilePath, ExtApp.thisApp.ReleaseNotesURL, True)
            wdAbout.ShowDialog()
            ' The dialog's validity result replaces the shared flag, which every availability
            ' class above reads.
            ExtApp.thisApp.QlmValid = wdAbout.IsValid
            ' When the flag has just become invalid, the add-in panels are hidden right away
            ' rather than only greyed out.
            If Not ExtApp.thisApp.QlmValid Then ExtApp.thisApp.HideLotSpecPanels(uiApp)
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    Public Class EditCloudModelSettings
        Implements IExternalCommand

        ''' <summary>
        ''' Manual transaction mode leaves starting any transaction to the code this command calls.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            Dim wd As New Views.CloudModelSettings
            ' The workspace location is an application-wide setting, while the project folder is
            ' stored in the document through a schema.
            wd.WorkspaceLocation = SettingTools.GetAppSetting("WorkspaceLocation")
            wd.ProjectFolder = SettingTools.GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema, False)

            Dim helper As New System.Windows.Interop.WindowInteropHelper(wd)
            ' Setting the owner to Revit's main window keeps the modal dialog tied to and above
            ' Revit.
            helper.Owner = uiApp.MainWindowHandle
            If wd.ShowDialog Then
                Try
                    ' Both values are saved only when the dialog returns True; a failed save is
                    ' reported, but the palette is still refreshed afterwards.
                    SettingTools.SaveAppSetting("WorkspaceLocation", wd.WorkspaceLocation)
                    SettingTools.SaveGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema, wd.ProjectFolder)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                ' Refreshes the options palette so it picks up the new locations.
                ExtApp.thisApp.EditOptionsPanel.RefreshAll()
            End If

            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.ReadOnly)>
    Public Class EditOptions
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Try
                Dim uiApp As UIApplication = commandData.Application
                ' The pane is looked up by the GUID in LotSpecDefaults, which must match the id
                ' the pane was registered under.
                Dim dpId As New DockablePaneId(New System.Guid(LotSpecDefaults.EditOptionsPaletteId))
                Dim dp As DockablePane = uiApp.GetDockablePane(dpId)
                dp.Show()

                ' RefreshAll runs inside the same Try, so any exception from it also produces the
                ' "not registered" message below.
                ExtApp.thisApp.EditOptionsPanel.RefreshAll()

            Catch ex As Exception
                ' Revit throws when the pane id has not been registered, which is the case this
                ' message covers.
                System.Windows.MessageBox.Show("The Options Palette has not been registered. Please close all open projects or restart Revit.", "LotSpec", MessageBoxButton.OK,
                                               MessageBoxImage.Exclamation)
            End Try

            Return Result.Succeeded

        End Function
    End Class
    '  End of Edit Option Sets and Options

    '  Start of Set up and Purge Master Options Command
    <Transaction(TransactionMode.Manual)>
    Public Class PurgeMasterSet
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim thisApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
            Dim uiDoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim uiApp As UIApplication = uiDoc.Application
            Dim doc As Document = uiDoc.Document

            ' Element 0 of the result is the pass or fail flag and element 1 is the message shown
            ' on failure.
            Dim lbr = SettingTools.IsLotSpecAvailable(doc)
            If lbr(0) = False Then
                MessageBox.Show(CStr(lbr(1)), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                ' The command returns Succeeded even when it is refused, after explaining why in
                ' the message box.
                Return Result.Succeeded
            End If

            Dim diWorking As DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)

            ' The dialog receives the document and does its own work; this command only shows it
            ' modally over Revit.
            Dim wdPurgeMasterSet As New Views.PurgeMasterSet(doc)

            Dim helper As New System.Windows.Interop.WindowInteropHelper(wdPurgeMasterSet)
            helper.Owner = uiApp.MainWindowHandle

            wdPurgeMasterSet.ShowDialog()
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.ReadOnly)>
    Public Class QuickSheets
        Implements IExternalCommand

        ''' <summary>
        ''' Follows the same show-and-refresh pattern as EditOptions, for the Quick Sheets pane.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Try
                Dim uiApp As UIApplication = commandData.Application
                Dim dpId As New DockablePaneId(New System.Guid(LotSpecDefaults.QuickSheetsPaletteId))
                Dim dp As DockablePane = uiApp.GetDockablePane(dpId)
                dp.Show()

                ExtApp.thisApp.QuickSheetsPanel.RefreshAll()

            Catch ex As Exception
                System.Windows.MessageBox.Show("The Quick Sheets Palette has not been registered. Please close all open projects or restart Revit.", "LotSpec", MessageBoxButton.OK,
                                               MessageBoxImage.Exclamation)
            End Try

            Return Result.Succeeded

        End Function
    End Class

#End Region

#Region "Link Paths"

    <Transaction(TransactionMode.Manual)>
    Public Class ReloadProjectFileLinks
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' The project file list comes from the LotSpec XML, not from the links found in the
            ' model.
            Dim xmlPath As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim lsFileList As List(Of Models.ProjectFile) = SettingTools.GetProjectFiles(xmlPath)
            For Each pf In lsFileList
                ' Entries without a solved name fall back to FileName, so the solved-name
                ' comparison below still has a value to match.
                If String.IsNullOrEmpty(pf.SolvedFileName) Then pf.SolvedFileName = pf.FileName
            Next

            Dim collector As New FilteredElementCollector(doc)
            collector.OfClass(GetType(Autodesk.Revit.DB.RevitLinkType))

            For Each rlt As RevitLinkType In collector.ToElements()
                ' Only top-level external links are considered; nested links are skipped.
                If rlt.IsExternalFileReference AndAlso Not rlt.IsNestedLink Then
                    Dim pathName = ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference.GetAbsolutePath)
                    ' The comparison is case-insensitive and uses the link file name without its
                    ' extension. A link matches either the entry's FileName or its SolvedFileName
                    ' followed by SolvedExtension. For example, with SolvedFileName "Lot1", a link
                    ' file named "Lot1" plus SolvedExtension plus ".rvt" matches.
                    Dim results = From pfTmp As Models.ProjectFile In lsFileList Where pfTmp.FileName.ToLower = Path.GetFileNameWithoutExtension(pathName).ToLower OrElse (pfTmp.SolvedFileName & Common.LotSpecDefaults.SolvedExtension).ToLower = Path.GetFileNameWithoutExtension(pathName).ToLower
                    ' Count runs the query; links that match no listed project file are left
                    ' untouched.
                    If results.Count > 0 Then
                        Try
                            Dim loadResult As LinkLoadResult = rlt.Reload()
                            ' A reload that runs but does not reach LinkLoaded is reported with
                            ' its result type, and the loop continues with the next link.
                            If loadResult.LoadResult <> LinkLoadResultType.LinkLoaded Then
                                MessageBox.Show("Unable to reload " & pathName & "." & vbCrLf & vbCrLf & loadResult.LoadResult.ToString, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                        Catch ex As Exception
                            ' An exception on one link is reported and does not stop the others
                            ' from reloading.
                            MessageBox.Show("Unable to reload " & pathName & ".", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)

                        End Try
                    End If
                End If
            Next
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    Public Class UpdateRealtiveLinkPaths
        Implements IExternalCommand

        ''' <summary>
        ''' Works on a .rvt file picked from disk rather than on the active document.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim uiDoc As UIDocument = uiApp.ActiveUIDocument
            Dim app As Autodesk.Revit.ApplicationServices.Application = uiApp.Application
            Dim doc As Document = uiDoc.Document

            Dim ofd As New OpenFileDialog
            ofd.Filter = "Project Files (*.rvt)|*.rvt"
            ' The dialog returns a nullable Boolean; only an explicit True proceeds.
            If ofd.ShowDialog Then
                Dim mp As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(ofd.FileName)
                ' Transmission data is read from the file on disk and is Nothing when the file has
                ' none, which is handled by the Else branch.
                Dim td As TransmissionData = TransmissionData.ReadTransmissionData(mp)
                Dim sb As String = ""

                Try
                    If Not td Is Nothing Then
                        For Each l In td.GetAllExternalFileReferenceIds
                            Dim er As ExternalFileReference = td.GetLastSavedReferenceData(l)
                            If er.ExternalFileReferenceType = ExternalFileReferenceType.RevitLink Then
                                ' Only Revit links already stored with relative paths are
                                ' rewritten; absolute paths and other reference types keep their
                                ' saved data.
                                If er.PathType = PathType.Relative Then
                                    Dim pathName As String = ModelPathUtils.ConvertModelPathToUserVisiblePath(er.GetAbsolutePath)
                                    ' The link's absolute path is turned into a path relative to
                                    ' the chosen file's location.
                                    Dim newPath As String = Common.Tools.GetRelativePath(pathName, ofd.FileName)
                                    ' The new path goes into the desired reference data with the
                                    ' load flag set to True.
                                    td.SetDesiredReferenceData(l, New FilePath(newPath), PathType.Relative, True)
                                End If
                            End If
                        Next

                        ' Marking the data as transmitted makes Revit apply the desired reference
                        ' data when the file is next opened.
                        td.IsTransmitted = True
                        ' The data is written back into the chosen file; any exception raised here
                        ' or in the loop is shown by the Catch below.
                        TransmissionData.WriteTransmissionData(mp, td)
                    Else
                        MessageBox.Show("The document does not have any transmission data.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End Try
            End If

            Return Result.Succeeded
        End Function
    End Class

#End Region

#Region "Option Browser"
    <Transaction(TransactionMode.ReadOnly)>
    Public Class OptionBrowser
        Implements IExternalCommand

        ''' <summary>
        ''' Showing the browser is left entirely to ExtApp, and this command always reports success.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ExtApp.thisApp.ShowOptionBrowser(commandData.Application)
            Return Result.Succeeded
        End Function
    End Class
#End Region

End Namespace
