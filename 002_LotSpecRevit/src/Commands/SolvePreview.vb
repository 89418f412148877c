' Runs a preview solve over the whole project from the same option dialog used by the partial
' solve. It checks solve availability and loads the option sets and groups from the project's
' LotSpec XML. It then restores both the user's previous option selections and the Mirror setting
' from a per-user XML file. On OK, it saves the selections and Mirror back to that file and starts
' the preview-solve progress runner with no scope box list.
Imports System.Windows
Imports System.Windows.Interop
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes
Imports LotSpec.Common
Imports LotSpec.Revit.Views

Namespace Commands

<TransactionAttribute(TransactionMode.Manual),
RegenerationAttribute(RegenerationOption.Manual)>
Public Class SolvePreview
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData,
                            ByRef message As String,
                            ByVal elements As Autodesk.Revit.DB.ElementSet
                            ) As Autodesk.Revit.UI.Result _
                            Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim app As Autodesk.Revit.ApplicationServices.Application =
            commandData.Application.Application
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document

        Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)

        'Check for solve availability
        Dim solveAvail = SettingTools.IsSolveAvailable(doc, lspecFile)
        If solveAvail(0) = False Then
            MessageBox.Show(solveAvail(1), "LotSpec", MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Execute = Result.Succeeded
            Exit Function
        End If

        ' The user name is inserted before .xml; if the path has no exact, case-matching
        ' "lotspec.xml", the user file path equals the shared one.
        Dim userlspecFile As String = lspecFile.Replace(
            "lotspec.xml", "lotspec-" & Environment.UserName & ".xml")

        Dim slvProj As New Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile))
        slvProj.lspecFile = lspecFile
        slvProj.OptSets = LotSpecXml.GetOptSets(lspecFile)
        slvProj.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        'Load user selectable options, if file exists
        EvalSelections.LoadUserOptSels(userlspecFile, slvProj.OptGroups)
        ' Unlike the partial solve, Mirror is restored here from the user file, so the dialog
        ' opens with the last saved choice.
        slvProj.Mirror = LotSpecXml.GetUserSolveSetting(userlspecFile, "Mirror")
        slvProj.IsPreviewSolve = True

        Dim helper = New WindowInteropHelper(slvProj)
        ' Owning the dialog by Revit's main window keeps it modal to and in front of Revit.
        helper.Owner = uiapp.MainWindowHandle
        Dim r = slvProj.ShowDialog()
        If r = True Then
            Try
                'Save user option selections
                Dim userOptSels As New List(Of LotSpec.Common.Models.OptSel)
                For Each optGroup In slvProj.OptGroups
                    For Each optSel In optGroup.GetSelOpts
                        userOptSels.Add(optSel)
                    Next
                Next
                ' Both saves happen before the solve, so a failed solve still keeps the user's
                ' choices.
                LotSpecXml.SaveUserOptSels(userlspecFile, userOptSels)

                'Save solve setting
                LotSpecXml.SaveUserSolveSetting(userlspecFile,
                                                "Mirror", slvProj.Mirror)

                'Transact changes and solve rules
                ExtApp.thisApp.ShowPreviewSolveProgress(commandData.Application,
                                                        lspecFile,
                                                        userOptSels,
                                                        slvProj.Mirror,
                                                        Nothing)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try
        End If
        ' Clearing the data context detaches the closed window from the option data whether or not
        ' the solve ran.
        slvProj.DataContext = Nothing
        Execute = Result.Succeeded
    End Function
End Class

End Namespace
