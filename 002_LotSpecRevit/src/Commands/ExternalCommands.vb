' Holds three standalone ribbon commands: one shows and refreshes a dockable server pane, one
' selects elements whose host or work plane reads "<not associated>", and one opens the download
' address for the latest product version. Two of them reach shared add-in state through
' ExtApp.thisApp. Every path of each command returns Succeeded.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Diagnostics
Imports System.Windows.Controls
Imports QlmLicenseLib
Imports System.Windows
Imports System.Windows.Forms
Namespace Commands

    ''' <summary>
    ''' ReadOnly mode fits a command that only changes the UI and never the model.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class Server
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

            ' The pane is found by the GUID held in LotSpecDefaults.ServerPaletteId, so it must
            ' match the id the pane was registered under.
            Dim serverPaneId As DockablePaneId = New DockablePaneId(New System.Guid(LotSpecDefaults.ServerPaletteId))
            Dim serverPane As DockablePane = commandData.Application.GetDockablePane(serverPaneId)

            ' make it visible
            serverPane.Show()

            ' The panel is refreshed every time the command runs, not only when the pane first
            ' opens.
            ExtApp.thisApp.ServerPanel.RefreshAll()

            Return Result.Succeeded
        End Function

    End Class

    <Regeneration(RegenerationOption.Manual), Transaction(TransactionMode.Manual)>
    Public Class SelectNotAssociated
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

            Dim activeUiDoc = commandData.Application.ActiveUIDocument
            Dim doc = activeUiDoc.Document

            ' A new UIDocument wraps the active document so its selection can be replaced below.
            Dim uiDoc = New UIDocument(doc)

            Dim elemTblIdExcludes As New List(Of ElementId)

            ' The OR filter gathers family instances and curve elements; of the curves, only model
            ' lines are examined.
            Dim famInstFilter As ElementClassFilter = New ElementClassFilter(GetType(FamilyInstance))
            Dim curveFilter As ElementClassFilter = New ElementClassFilter(GetType(CurveElement))
            Dim or_filter As LogicalOrFilter = New LogicalOrFilter(famInstFilter, curveFilter)

            Dim fecComponents As FilteredElementCollector = New FilteredElementCollector(doc)
            Dim ol_comp As List(Of Element) = fecComponents.WherePasses(or_filter).ToList

            For Each elemTmp As Element In ol_comp

                ' Any exception while checking an element, such as a missing parameter, skips that
                ' element silently.
                Try
                    If Not elemTmp.IsValidObject Then Continue For

                    If TypeOf elemTmp Is FamilyInstance Then
                        Dim fi_tmp As FamilyInstance = TryCast(elemTmp, FamilyInstance)
                        ' Only work-plane-based families are checked for a free host.
                        If fi_tmp.Symbol.Family.FamilyPlacementType <> FamilyPlacementType.WorkPlaneBased Then Continue For

                        ' Lower-casing makes the match case-insensitive, so "<Not Associated>"
                        ' also counts.
                        If fi_tmp.get_Parameter(BuiltInParameter.INSTANCE_FREE_HOST_PARAM).AsString.ToLower = "<not associated>" Then
                            elemTblIdExcludes.Add(elemTmp.Id)
                        End If
                    ElseIf TypeOf elemTmp Is ModelLine Then
                        Dim mline_tmp As ModelLine = TryCast(elemTmp, ModelLine)
                        If mline_tmp.get_Geometry(New Options) Is Nothing Then Continue For

                        If mline_tmp.SketchPlane Is Nothing Then Continue For
                        If mline_tmp.SketchPlane.Name.ToLower = "<not associated>" Then
                            elemTblIdExcludes.Add(elemTmp.Id)
                        End If
                    End If
                Catch ex As Exception
                End Try

            Next

            ' Replaces the current selection with the found ids; an empty list clears the
            ' selection.
            uiDoc.Selection.SetElementIds(elemTblIdExcludes)
            uiDoc.RefreshActiveView()

            Return Result.Succeeded
        End Function

    End Class

    <Regeneration(RegenerationOption.Manual), Transaction(TransactionMode.Manual)>
    Public Class GetLatestVersion
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Try
                Dim lic As QlmLicense = ExtApp.thisApp.lv.QlmLicenseObject

                Dim currentVersionDownloadUrl As String = ""
                Dim versionNotes As String = ""
                Dim response As String = ""
                lic.GetLatestVersion(String.Empty,
                             lic.ProductID,
                             lic.MajorVersion,
                             lic.MinorVersion,
                             currentVersionDownloadUrl,
                             versionNotes,
                             response)

                ' The download address is opened through the shell; a failure here or in the
                ' license query is caught and shown as a message box.
                Process.Start(New ProcessStartInfo(currentVersionDownloadUrl))
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message, "LotSpec", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            End Try

            Return Result.Succeeded
        End Function

    End Class

End Namespace
