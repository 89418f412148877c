' Runs a rule solve on only part of the project, chosen by picking scope boxes in the active view.
' Each picked element's bounding box in that view becomes an outline, and every scope box lying
' inside it is collected once. A scope box is kept only if OptionTools returns an option for it
' that has at least one condition. The kept boxes are then selected in the UI, and the option
' dialog opens with previous per-user selections loaded. On OK, the selections are saved to a
' per-user XML file and passed, with the kept scope box options, to the preview-solve progress
' runner.
Imports System.Windows
Imports System.Windows.Interop
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.Attributes
Imports LotSpec.Common
Imports LotSpec.Revit.Views

Namespace Commands

<TransactionAttribute(TransactionMode.Manual),
RegenerationAttribute(RegenerationOption.Manual)>
Public Class SolvePartial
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
        Dim uidoc As UIDocument = uiapp.ActiveUIDocument

        Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)

        'Check for solve availability
        Dim solveAvail = SettingTools.IsSolveAvailable(doc, lspecFile)
        ' Element 0 of the result is the availability flag and element 1 is the text shown;
        ' returning Succeeded here means Revit reports no error.
        If solveAvail(0) = False Then
            MessageBox.Show(solveAvail(1), "LotSpec", MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Execute = Result.Succeeded
            Exit Function
        End If

        'Get partial solve elements
        Dim sbos As New List(Of Models.ScopeBoxOpt)
        Try
            'User selection of scope boxes
            Dim selFilt As ISelectionFilter = New SelScopeBoxFilter()
            ' Cancelling the pick throws OperationCanceledException, which is caught below and
            ' leaves sbos empty.
            Dim selFiltRefs As List(Of Reference) = uidoc.Selection _
                .PickObjects(ObjectType.Element, selFilt,
                 "Select Scope Box Options (or Cancel for All)")

            'Get elements in scope boxes
            Dim selFiltElemIds As New List(Of ElementId)
            For Each selFiltRef In selFiltRefs
                'Get bounding box outline
                Dim selFiltElem = doc.GetElement(selFiltRef)
                ' The picked element's extent in the active view becomes the outline that a scope
                ' box must lie inside to be collected.
                Dim bb As BoundingBoxXYZ = selFiltElem.BoundingBox(doc.ActiveView)
                Dim ol As New Outline(bb.Min, bb.Max)

                'Get scope boxes in outline
                Dim bbFilter As New BoundingBoxIsInsideFilter(ol)
                Dim colFilter As New FilteredElementCollector(doc)
                Dim bbElems As IList(Of Element) =
                    colFilter.OfCategory(BuiltInCategory.OST_VolumeOfInterest) _
                        .WherePasses(bbFilter).ToElements

                'Add option scope boxes for partial solve, if conditions
                For Each bbElem In bbElems
                    ' Nested or overlapping picks can find the same scope box more than once; for
                    ' example, if picks A and B both enclose box C, C is added on A's pass and
                    ' skipped on B's, because its integer id is already in sbos.
                    Dim sboTmp = sbos.Where(Function(sbo)
                                                Return sbo.ScopeBox.Id.IntegerValue _
                                                    = bbElem.Id.IntegerValue
                                            End Function)
                    If sboTmp.Count < 1 Then
                        Dim sbo = OptionTools.GetScopeBoxOptionForEdit(doc, bbElem)
                        If Not sbo Is Nothing Then
                            ' Only boxes whose option has conditions are both selected and passed
                            ' on, so a box with no option or no conditions is neither highlighted
                            ' nor solved.
                            If sbo.Conditions.Count > 0 Then
                                selFiltElemIds.Add(bbElem.Id)
                                sbos.Add(sbo)
                            End If
                        End If
                    End If
                Next
            Next

            'Select elements
            uidoc.Selection.SetElementIds(selFiltElemIds)
        Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
            'do nothing if picking no elements
        Catch ex As Exception
            ' Any other failure is reported to Revit through message with Failed, before any
            ' dialog opens.
            message = ex.Message
            Execute = Result.Failed
            Exit Function
        End Try

        'Check if any scope box options for partial solve
        If sbos.Count < 1 Then
            ' An empty list, including the cancelled-pick case, ends the command quietly without
            ' opening the dialog.
            Execute = Result.Succeeded
            Exit Function
        End If

        ' The per-user file sits beside the shared one, with the user name added before .xml.
        ' Replace is case-sensitive, so a path without an exact "lotspec.xml" comes back
        ' unchanged.
        Dim userlspecFile As String = lspecFile.Replace(
            "lotspec.xml", "lotspec-" & Environment.UserName & ".xml")

        Dim slvProj As New Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile))
        ' The settings group is hidden, and Mirror is neither loaded from nor saved to the user
        ' file here; whatever value the dialog holds is passed on.
        slvProj.gbSettings.Visibility = Visibility.Collapsed
        slvProj.lspecFile = lspecFile
        slvProj.OptSets = LotSpecXml.GetOptSets(lspecFile)
        ' The groups must be loaded before LoadUserOptSels, which writes earlier user selections
        ' into them.
        slvProj.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        'Load user selectable options, if file exists
        EvalSelections.LoadUserOptSels(userlspecFile, slvProj.OptGroups)
        slvProj.IsPreviewSolve = True

        Dim helper = New WindowInteropHelper(slvProj)
        helper.Owner = uiapp.MainWindowHandle
        ' ShowDialog returns a nullable Boolean, so only an explicit True runs the solve; closing
        ' or cancelling skips it.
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
                ' Selections are saved before the solve starts, so they persist even if the solve
                ' throws.
                LotSpecXml.SaveUserOptSels(userlspecFile, userOptSels)

                'Transact changes and solve rules
                ExtApp.thisApp.ShowPreviewSolveProgress(commandData.Application,
                                                        lspecFile,
                                                        userOptSels,
                                                        slvProj.Mirror,
                                                        sbos)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK,
                                MessageBoxImage.Error)
            End Try
        End If
        ' Clearing the data context detaches the closed window from the option data it was bound
        ' to.
        slvProj.DataContext = Nothing
        Execute = Result.Succeeded
    End Function
End Class

End Namespace
