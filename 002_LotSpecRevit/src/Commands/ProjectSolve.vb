' Two Revit commands let the user pick options in a shared solve dialog and then hand a solve job
' to the add-in's progress routines. The single-project command works out the active model's
' project name and registers it in the settings if it is missing. It then saves the model and
' copies it, or its cloud local cache, into the solved folder under a name chosen by the matching
' project-file record, and solves that copy. The multi-project command lists every project file
' from the settings, disables entries that cannot be solved, restores the user's last checked
' files, and saves the selected open documents before starting a batch. Both read and write
' per-user settings in a sibling XML named after the Windows user, and clear the dialog's
' DataContext once it has been shown.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB

Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Collections.ObjectModel
Imports System.Windows.Interop

Imports LotSpec.Common

Imports LotSpec.Common.Models
Imports LotSpec.Common.LotSpecXml
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports System.Windows.Controls
Imports LotSpec.Common.Views

Namespace Commands
''' <summary>
''' Manual transaction mode means Revit opens no transaction around the command, so the Save and
''' SaveCloudModel calls below can run.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual),
   Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
Public Class SolveProject
    Implements IExternalCommand

    ''' <summary>
    ''' Every path returns Result.Succeeded, including cancel and error paths; problems are reported
    ''' in message boxes and the message parameter is never set.
    ''' </summary>
    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData,
                            ByRef message As String,
                            ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim uiapp As UIApplication = commandData.Application
        Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application()
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document()
        '# Get LotSpec file
        Dim sLSpecFile = LotSpecDefaults.GetLotSpecXML(doc)
        ' The result is indexed as a pair: element 0 is the availability flag and element 1 is the
        ' text shown to the user when solving is not available.
        Dim solveAvailableResult = SettingTools.IsSolveAvailable(doc, sLSpecFile)
        If solveAvailableResult(0) = False Then
            MessageBox.Show(CStr(solveAvailableResult(1)), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            Return Result.Succeeded
        End If
        ' The per-user settings file sits beside lotspec.xml with the user name inserted, for
        ' example lotspec.xml becomes lotspec-<user>.xml.
        Dim sUserSpecFile = sLSpecFile.Replace("lotspec.xml", "lotspec-" & Environment.UserName & ".xml")
        '# Get current file
        Dim sRvtName As String = ""
        ' The name chosen here is the key for the project-file lookup. A cloud model uses its
        ' title. A workshared local uses the central file's name without extension, so every local
        ' of one central shares one record. A non-workshared file uses its own name.
        If doc.IsModelInCloud Then
            sRvtName = doc.Title
        Else
            If doc.IsWorkshared Then
                Dim sCentralModelName = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath)
                ' The paths are compared case-insensitively; a match means the open document is
                ' the central itself, which this command refuses to solve.
                If Not doc.PathName.ToLower = sCentralModelName.ToLower Then
                    sRvtName = IO.Path.GetFileNameWithoutExtension(sCentralModelName)
                Else
                    MessageBox.Show("Cannot solve direclty from a Central file. Please open a Local copy or use Solve Multi-Project.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return Result.Succeeded
                End If
            Else
                sRvtName = IO.Path.GetFileNameWithoutExtension(doc.pathname)
            End If
        End If
        '# Get list of project file
        Dim lProjFiles = SettingTools.GetProjectFiles(sLSpecFile)
        '# get project file with rule that matches current file
        Dim qryProjFile = From pf In lProjFiles
                     Where pf.FileName.ToLower = sRvtName.ToLower
        ' If no record matches the name case-insensitively, one is added with a new GUID, so later
        ' runs and the multi-project list include this model.
        If qryProjFile.Count < 1 Then
            '# No file found. Add this file.
            SettingTools.AddProjectFile(sLSpecFile, New ProjectFile("", sRvtName, "", "", Guid.NewGuid.ToString))
        End If


        ' The dialog receives the model's option-rule error count at construction; the
        ' multi-project command passes 0 instead.
        Dim vSolve = New LotSpec.Revit.Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, sLSpecFile))
        vSolve.lspecFile = sLSpecFile
        vSolve.OptSets = LotSpec.Common.LotSpecXml.GetOptSets(sLSpecFile)
        vSolve.OptGroups = LotSpec.Common.LotSpecXml.GetOptGroups(sLSpecFile, Nothing, Nothing, True)
        EvalSelections.LoadUserOptSels(sUserSpecFile, vSolve.OptGroups)
        vSolve.ExportFBX = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportFBX")
        vSolve.ExportIFC = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportIFC")
        vSolve.ExportXray = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportXRAY")
        vSolve.Mirror = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "Mirror")
        ' The saved routine choice is restored only when the checkbox is enabled; otherwise
        ' ExecuteRoutines keeps whatever value the dialog set.
        If vSolve.cbSolveRoutines.IsEnabled Then
            vSolve.ExecuteRoutines = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExecuteSolveRoutines")
        End If

        ' Giving the WPF window Revit's main window as owner keeps the modal dialog above Revit.
        Dim hwnd = New WindowInteropHelper(vSolve)
        hwnd.Owner = uiapp.MainWindowHandle

        ' ShowDialog returns a nullable Boolean, and only True continues; a cancel or close falls
        ' through to the DataContext cleanup at the end.
        If vSolve.ShowDialog() = True Then


            '# list of selected options
            Dim lSels As New List(Of OptSel)

            For Each og In vSolve.OptGroups
                For Each os In og.GetSelOpts
                    lSels.Add(os)
                Next
            Next
            ' ALWAYS is appended to every selection list, and MIRROR only when mirroring is
            ' chosen, so rules that mention them can be evaluated. Both are also saved with the
            ' user's selections below.
            lSels.Add(New OptSel("ALWAYS", "Always"))
            If vSolve.Mirror Then
                lSels.Add(New OptSel("MIRROR", ""))
            End If

            ' The model is saved first so that the copy taken below contains the current edits; a
            ' read-only file is copied as it last was on disk.
            If doc.IsModelInCloud AndAlso Not doc.IsWorkshared Then
                doc.SaveCloudModel()
            Else
                If Not doc.IsReadOnlyFile Then
                    doc.Save()
                End If
            End If
            Dim sRvtFile As String = ""
            ' A cloud model is copied from its local cache file. If no cache path is found, the
            ' model is saved once more and the lookup retried, and if it is still empty the
            ' command warns the user and stops.
            If doc.IsModelInCloud Then
                sRvtFile = ProjectTools.GetLocalCacheFile(app)
                If String.IsNullOrEmpty(sRvtFile) Then
                    If doc.IsModelInCloud AndAlso Not doc.IsWorkshared Then
                        doc.SaveCloudModel()
                    Else
                        If Not doc.IsReadOnlyFile Then
                            doc.Save()
                        End If
                    End If
                    sRvtFile = ProjectTools.GetLocalCacheFile(app)
                    If String.IsNullOrEmpty(sRvtFile) Then
                        Dim td As New TaskDialog("Local Revit project file not found.") With {
                                .MainInstruction = "Unable to locate local Revit project file. Please try manually saving project before solving.",
                                .MainContent = "This may occur when solving a Cloud Model immediately after opening.",
                                .MainIcon = TaskDialogIcon.TaskDialogIconWarning,
                                .CommonButtons = TaskDialogCommonButtons.Ok
                            }
                        td.Show()
                        vSolve.DataContext = Nothing
                        Return Result.Succeeded
                    End If
                End If
            Else
                sRvtFile = doc.PathName()
            End If

            '# Export to .solved folder.
            Dim finfo As New IO.FileInfo(sLSpecFile)
            ' The solved folder sits beside lotspec.xml; DirectoryInfo.Create does nothing if it
            ' already exists.
            Dim dinfo As New IO.DirectoryInfo(finfo.DirectoryName & "\" & LotSpec.Common.LotSpecDefaults.SolvedCategory)
            dinfo.Create()
            Dim sTargetName As String = ""
            If doc.IsModelInCloud Then
                sTargetName = doc.Title
            Else
                ' The first record that matches the name wins, provided it has no rule or its rule
                ' evaluates true against lSels. SolvedFileName overrides FileName. For example,
                ' with two records for the same file whose rules are A and B, choosing options
                ' that satisfy only B makes B's record supply the target name.
                For Each pfTmp As ProjectFile In SettingTools.GetProjectFiles(sLSpecFile)
                    If pfTmp.FileName.ToLower = sRvtName.ToLower Then
                        If String.IsNullOrEmpty(pfTmp.Rule) Then
                            If String.IsNullOrEmpty(pfTmp.SolvedFileName) Then
                                sTargetName = pfTmp.FileName
                            Else
                                sTargetName = pfTmp.SolvedFileName
                            End If
                            Exit For
                        Else
                            If LotSpec.Common.OptionRule.SolveRule(lSels, pfTmp.Rule) = True Then
                                If String.IsNullOrEmpty(pfTmp.SolvedFileName) Then
                                    sTargetName = pfTmp.FileName
                                Else
                                    sTargetName = pfTmp.SolvedFileName
                                End If
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' This message appears when every record for the name has a rule and none of those
                ' rules is satisfied by the current selections.
                If String.IsNullOrEmpty(sTargetName) Then
                    MessageBox.Show("No project file record found for '" & sRvtName & "' with selected options.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                    vSolve.DataContext = Nothing
                    Return Result.Succeeded
                End If
            End If

            ' The target path is the solved folder joined with the target name, SolvedExtension
            ' and ".rvt".
            Dim finfoTmp = New IO.FileInfo(dinfo.FullName & "\" & sTargetName & LotSpec.Common.LotSpecDefaults.SolvedExtension & ".rvt")

            Try
                Dim finfoSource = New IO.FileInfo(sRvtFile)
                ' Passing True overwrites an earlier solved copy. If the copy throws, for instance
                ' because the destination is locked, an error is shown and nothing is solved.
                finfoSource.CopyTo(finfoTmp.FullName, True)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                vSolve.DataContext = Nothing
                Return Result.Succeeded
            End Try
            ' User settings are persisted only after a successful copy. The progress routine is
            ' then given the copied file's path, so the solve works on that copy rather than on
            ' the open document.
            Try
                '#Save User options/ file selection
                LotSpec.Common.LotSpecXml.SaveUserOptSels(sUserSpecFile, lSels)

                LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportFBX", vSolve.ExportFBX)
                LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportIFC", vSolve.ExportIFC)
                LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportXRAY", vSolve.ExportXray)
                LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "Mirror", vSolve.Mirror)
                LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExecuteSolveRoutines", vSolve.ExecuteRoutines)

                ExtApp.thisApp.ShowSolveProjectProgress(commandData.Application, sLSpecFile, finfoTmp.FullName, lSels, vSolve.ExportFBX, vSolve.ExportIFC, vSolve.ExportXray, vSolve.Mirror, vSolve.ExecuteRoutines)

            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                vSolve.DataContext = Nothing
                Return Result.Succeeded
            End Try
        End If
        vSolve.DataContext = Nothing

        Return Result.Succeeded
    End Function

End Class

''' <summary>
''' Solves a batch of project files chosen from the settings list, using one set of option
''' selections for all of them.
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual),
    Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
Public Class SolveMultipleProjects
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData,
                              ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result _
                                                                              Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application()
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document()
        '# Get LotSpec file
        Dim sLSpecFile = LotSpecDefaults.GetLotSpecXML(doc)

        ' This command checks only that lotspec.xml exists; the single-project command relies on
        ' SettingTools.IsSolveAvailable instead.
        If Not IO.File.Exists(sLSpecFile) Then
            MessageBox.Show("Unable to locate lotspec.xml file.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            Return Result.Succeeded
        End If

        '# Get LotSpec user file
        Dim sUserSpecFile = sLSpecFile.Replace("lotspec.xml", "lotspec-" & Environment.UserName & ".xml")

        Dim vSolveMulti = New LotSpec.Revit.Views.SolveProject(doc, 0)
        vSolveMulti.lspecFile = sLSpecFile
        vSolveMulti.OptSets = LotSpec.Common.LotSpecXml.GetOptSets(sLSpecFile)
        vSolveMulti.OptGroups = LotSpec.Common.LotSpecXml.GetOptGroups(sLSpecFile, Nothing, Nothing, True)
        vSolveMulti.ShowProjectFiles = True
        '# Get list of already opened revit documents
        Dim lOpenedRvtFiles As New List(Of String)
        ' The paths of all open, non-linked documents are gathered so that an entry whose solved
        ' output is already open can be disabled below.
        For Each doc_tmp As Autodesk.Revit.DB.Document In app.Documents
            If Not doc_tmp.IsValidObject OrElse doc_tmp.IsLinked Then Continue For
            lOpenedRvtFiles.Add(doc_tmp.PathName)
        Next

        '# Get list of project file
        Dim lProjFiles = SettingTools.GetProjectFiles(sLSpecFile)

        '# If current file is cloud model, update cache file
        Dim sCacheFileCloud As String = ""
        ' For an active cloud model the local cache is refreshed and looked up, with one retry. If
        ' it still cannot be found, the user is warned but the command continues, and that model's
        ' record falls back to the default project path.
        If doc.IsModelInCloud Then
            '#Save cloud file to refresh local cache
            If Not doc.IsWorkshared Then
                doc.SaveCloudModel()
            Else
                If Not doc.IsReadOnlyFile Then
                    doc.Save()
                End If
            End If
            sCacheFileCloud = ProjectTools.GetLocalCacheFile(app)
            If String.IsNullOrEmpty(sCacheFileCloud) Then
                If Not doc.IsWorkshared Then
                    doc.SaveCloudModel()
                Else
                    If Not doc.IsReadOnlyFile Then
                        doc.Save()
                    End If
                End If
                sCacheFileCloud = ProjectTools.GetLocalCacheFile(app)
                If String.IsNullOrEmpty(sCacheFileCloud) Then
                    Dim td As New TaskDialog("Local Revit project file not found.") With {
                         .MainInstruction = "Unable to locate local Revit project file for active Cloud Model.",
                         .MainContent = "This may occur when solving a Cloud Model immediately after opening. Try manually saving project before solving.",
                         .MainIcon = TaskDialogIcon.TaskDialogIconWarning,
                         .CommonButtons = TaskDialogCommonButtons.Ok
                     }
                    td.Show()
                End If
            End If
        End If
        ' Here the solved folder sits under the project directory taken from the settings, not
        ' beside lotspec.xml as in the single-project command.
        Dim dinfoDefaultProjDir = LotSpecDefaults.GetProjectDir(sLSpecFile)
        Dim dinfoSolveDir As New IO.DirectoryInfo(dinfoDefaultProjDir.FullName & "\" & LotSpec.Common.LotSpecDefaults.SolvedCategory)

        For Each pf As ProjectFile In lProjFiles
            ' Only the record matching the active cloud model's title, compared
            ' case-insensitively, points at the cache file. Every other record is expected at
            ' <project dir>\<FileName>.rvt.
            If doc.IsModelInCloud AndAlso doc.Title.ToLower = pf.FileName.ToLower AndAlso Not String.IsNullOrEmpty(sCacheFileCloud) Then
                pf.SourceFilePath = sCacheFileCloud
                pf.IsCloudModel = True
            Else
                pf.SourceFilePath = dinfoDefaultProjDir.FullName & "\" & pf.FileName & ".rvt"
            End If

            '# check that file exists
            pf.FileExists = IO.File.Exists(pf.SourceFilePath)
            ' A missing source disables the entry, and the tooltip shows the path that was
            ' checked.
            If pf.FileExists = False Then
                pf.IsEnabled = False
                pf.ToolTip = "Missing File : " & pf.SourceFilePath
            End If
            '# Check if file opened
            For Each doc_tmp As Autodesk.Revit.DB.Document In app.Documents
                ' Only valid, workshared, non-linked, non-cloud documents are checked. An entry is
                ' disabled when the open document at its source path is the central model itself.
                If Not doc_tmp.IsValidObject OrElse Not doc_tmp.IsWorkshared OrElse doc_tmp.IsLinked OrElse doc_tmp.IsModelInCloud Then Continue For

                If doc_tmp.PathName.ToLower = pf.SourceFilePath.ToLower Then

                    '# check that central file not open
                    Dim sCentralModelName = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc_tmp.GetWorksharingCentralModelPath)
                    If doc_tmp.PathName.ToLower = sCentralModelName.ToLower Then
                        pf.IsEnabled = False
                        pf.IsCentralFileOpen = True
                        pf.ToolTip = "Central file is open : " & pf.SourceFilePath
                    End If

                End If
            Next

            ' The target name follows the single-project rule, SolvedFileName before FileName,
            ' except that rules are not evaluated here.
            Dim sTargetName As String = ""
            If String.IsNullOrEmpty(pf.SolvedFileName) Then
                sTargetName = pf.FileName
            Else
                sTargetName = pf.SolvedFileName
            End If
            Dim sSolveFile = dinfoSolveDir.FullName & "\" & sTargetName & LotSpec.Common.LotSpecDefaults.SolvedExtension & ".rvt"
            Dim lOpenedSolveFiles = From pathTmp In lOpenedRvtFiles
                                    Where pathTmp.ToLower = sSolveFile.ToLower
            ' If the solved output file is already open in this session, the entry is disabled,
            ' because that file would be overwritten.
            If lOpenedSolveFiles.Count > 0 Then
                pf.IsEnabled = False
                pf.IsSolvedFileOpen = True
                pf.ToolTip = "Solved file is open : " & sSolveFile
            End If
        Next

        ' An empty list is detected only after the loop, which runs no iterations in that case,
        ' and the command returns without showing the dialog.
        If lProjFiles.Count < 1 Then
            MessageBox.Show("Please define Project Files in LotSpec settings prior to using Multi-Project solve.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            Return Result.Succeeded
        End If

        '# Set project file list
        vSolveMulti.ProjectFiles = New ObservableCollection(Of ProjectFile)(lProjFiles)
        '# Load saved user options
        EvalSelections.LoadUserOptSels(sUserSpecFile, vSolveMulti.OptGroups)
        vSolveMulti.ExportFBX = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportFBX")
        vSolveMulti.ExportIFC = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportIFC")
        vSolveMulti.ExportXray = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExportXRAY")
        vSolveMulti.Mirror = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "Mirror")
        If vSolveMulti.cbSolveRoutines.IsEnabled Then
            vSolveMulti.ExecuteRoutines = LotSpec.Common.LotSpecXml.GetUserSolveSetting(sUserSpecFile, "ExecuteSolveRoutines")
        End If

        '# Load saved user file selections
        For Each sFileSel As String In LotSpec.Common.LotSpecXml.GetUserFileSels(sUserSpecFile)
            ' Saved selections are matched by GUID case-insensitively, and only enabled entries
            ' are re-checked, so an entry disabled during this run never starts out checked.
            Dim lProjFilesSels = From pfTmp In vSolveMulti.ProjectFiles
                                 Where pfTmp.GUID.ToLower = sFileSel.ToLower
            If lProjFilesSels.Count > 0 Then
                Dim pfTmp = lProjFilesSels(0)
                If pfTmp.IsEnabled Then
                    pfTmp.IsChecked = True
                End If
            End If
        Next

        Dim hwnd = New WindowInteropHelper(vSolveMulti)
        hwnd.Owner = uiapp.MainWindowHandle

        If vSolveMulti.ShowDialog = True Then

            Dim lFileSels As New List(Of ProjectFile)
            Dim lFileSelsGuid As New List(Of String)
            ' The checked entries and their GUIDs are collected; the GUIDs are what is saved, and
            ' the entries themselves are passed to the solve.
            For Each pf As ProjectFile In vSolveMulti.ProjectFiles
                If pf.IsChecked = True Then
                    lFileSels.Add(pf)
                    lFileSelsGuid.Add(pf.GUID)
                End If
            Next

            '# save user file selection
            '# get option selections
            Dim lSels As New List(Of OptSel)
            For Each og In vSolveMulti.OptGroups
                For Each os In og.GetSelOpts
                    lSels.Add(os)
                Next
            Next

            ' Options, file selections and export settings are saved before any document is saved,
            ' so they are kept even if a save fails.
            LotSpec.Common.LotSpecXml.SaveUserOptSels(sUserSpecFile, lSels)
            LotSpec.Common.LotSpecXml.SaveUserFileSels(sUserSpecFile, lFileSelsGuid)
            LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportFBX", vSolveMulti.ExportFBX)
            LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportIFC", vSolveMulti.ExportIFC)
            LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExportXRAY", vSolveMulti.ExportXray)
            LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "Mirror", vSolveMulti.Mirror)
            LotSpec.Common.LotSpecXml.SaveUserSolveSetting(sUserSpecFile, "ExecuteSolveRoutines", vSolveMulti.ExecuteRoutines)

            '# save all files to be solved
            For Each doc_tmp As Autodesk.Revit.DB.Document In app.Documents
                If Not doc_tmp.IsValidObject OrElse doc_tmp.IsLinked OrElse doc_tmp.IsReadOnlyFile Then Continue For
                Dim lFileSels2 = From pfTmp In lFileSels
                                 Where pfTmp.SourceFilePath.ToLower = doc_tmp.PathName.ToLower
                If lFileSels2.Count > 0 Then
                    Try
                        doc_tmp.Save()
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End Try
                End If
            Next

            ' The progress routine receives the selected ProjectFile entries with their resolved
            ' source paths, together with the shared option selections and export flags.
            ExtApp.thisApp.ShowSolveMultipleProjectsProgress(commandData.Application, sLSpecFile, lSels, lFileSels, vSolveMulti.ExportFBX, vSolveMulti.ExportIFC, vSolveMulti.ExportXray, vSolveMulti.Mirror, vSolveMulti.ExecuteRoutines)
        End If
        ' This line runs whether the dialog was accepted or cancelled.
        vSolveMulti.DataContext = Nothing
        Return Result.Succeeded
    End Function
End Class
End Namespace
