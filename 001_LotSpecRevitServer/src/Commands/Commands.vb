Imports System.Windows
Imports System.Reflection
Imports LotSpec.Common.Views
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Attributes

#Region "Commands"
Namespace Commands
    ''' <summary>
    ''' Opens the About dialog and disables the add-in if the licence it reports is no longer valid.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class AboutLotSpec
        Implements Autodesk.Revit.UI.IExternalCommand

        Public Function Execute(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String,
        elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result _
        Implements Autodesk.Revit.UI.IExternalCommand.Execute

            Dim revitVersion As String = ""
            revitVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            revitVersion = revitVersion.Substring(0, revitVersion.LastIndexOf("."))
            Dim aboutDialog As About = New About(ExtApp.thisApp.lv, revitVersion, ExtApp.thisApp.QlmSettingsFilePath, ExtApp.thisApp.ReleaseNotesURL, True)
            ' ShowDialog blocks until the user closes the dialog, so IsValid is read only after
            ' the About window has done its licence check.
            aboutDialog.ShowDialog()
            ' The panel name and pane GUID below must match the ones registered in
            ' ExtApp.OnStartup.
            If Not aboutDialog.IsValid Then
                Dim app = commandData.Application
                ' Every ribbon panel with the matching name is disabled, which greys out all the
                ' buttons it holds, including this About button.
                For Each panels In app.GetRibbonPanels()
                    If panels.Name = "LotSpec Server" Then
                        panels.Enabled = False
                    End If
                Next
                ' This is the same pane GUID the Server command uses, so hiding the pane here also
                ' hides the palette that Server shows.
                Dim dPaneID As New Autodesk.Revit.UI.DockablePaneId(New System.Guid("{51D82FE2-B8C6-4A47-9B89-A12770BB093F}"))
                Dim dPane As Autodesk.Revit.UI.DockablePane
                dPane = commandData.Application.GetDockablePane(dPaneID)
                dPane.Hide()
            End If
            ' Succeeded is returned even when the licence is invalid, so Revit reports no failure
            ' and the disabling above is the only visible effect.
            Return Autodesk.Revit.UI.Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Shows the server palette and refreshes its contents.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class Server
        Implements Autodesk.Revit.UI.IExternalCommand
        ''' <summary>
        ''' Shows the palette before refreshing it, so the refresh runs on a pane that is already
        ''' visible.
        ''' </summary>
        Public Function Execute(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String,
        elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result _
        Implements Autodesk.Revit.UI.IExternalCommand.Execute


            Dim dPaneID As New Autodesk.Revit.UI.DockablePaneId(New System.Guid("{51D82FE2-B8C6-4A47-9B89-A12770BB093F}"))
            Dim dPane As Autodesk.Revit.UI.DockablePane
            dPane = commandData.Application.GetDockablePane(dPaneID)
            ' Show works on the pane that is registered under the GUID above, so that GUID must
            ' stay in step with the one used at startup and in AboutLotSpec.
            dPane.Show()

            ' Relies on ExtApp.thisApp having been set during a successful startup.
            ExtApp.thisApp.dpServer.RefreshAll()

            Return Autodesk.Revit.UI.Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' The attribute requests manual transactions, but this command never opens a transaction and
    ''' changes nothing in the model.
    ''' </summary>
    <Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
    Public Class GetLatestVersion
        Implements Autodesk.Revit.UI.IExternalCommand

        Public Function Execute(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String,
        elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result _
        Implements Autodesk.Revit.UI.IExternalCommand.Execute


            Try
                Dim lv = ExtApp.thisApp.lv
                Dim lowlic As QlmLicenseLib.QlmLicense = lv.QlmLicenseObject
                Dim latestVersion As String = ""
                Dim dl1 As String = ""
                Dim dl2 As String = ""
                ' The licence's product ID and major and minor version are passed in, and the
                ' results come back through the ByRef strings latestVersion, dl1 and dl2.
                Dim s1 As String = lowlic.GetLatestVersion(String.Empty, lowlic.ProductID, lowlic.MajorVersion, lowlic.MinorVersion, latestVersion, dl1, dl2)
                ' latestVersion is the out value filled by GetLatestVersion and is opened with the
                ' shell. Any error appears in a message box, and the command still returns
                ' Succeeded.
                Process.Start(New ProcessStartInfo(latestVersion))
            Catch ee As Exception
                ' This catches errors from the licence object and from Process.Start alike, for
                ' example when latestVersion comes back empty.
                MessageBox.Show(ee.Message, "LotSpec Server", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try


            Return Autodesk.Revit.UI.Result.Succeeded
        End Function
    End Class


    <Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)>
    Public Class Beta
        Implements Autodesk.Revit.UI.IExternalCommand

        ''' <summary>
        ''' Reads only version data and shows a message, so the active document is never touched.
        ''' </summary>
        Public Function Execute(commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String,
        elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result _
        Implements Autodesk.Revit.UI.IExternalCommand.Execute

            ' GetExecutingAssembly returns this add-in's assembly, so Location is the path of the
            ' add-in's own DLL rather than of Revit.
            Dim thisAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            ' This reports the file version, while the ribbon update check compares the assembly
            ' version.
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(thisAssembly.Location)
            ' Only the message box reports the version, and the command always returns Succeeded.
            MessageBox.Show("You are using LotSpec Server Beta Version: " & fvi.FileVersion, "LotSpec Server", MessageBoxButton.OK, MessageBoxImage.Information)
            Return Autodesk.Revit.UI.Result.Succeeded
        End Function
    End Class
End Namespace
#End Region
