Imports System.IO
Imports System.IO.Ports
Imports System.Windows
Imports System.Reflection
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports QlmLicenseLib
Imports LotSpec.Revit.Server.Views
Imports LotSpec.Common.QLM

''' <summary>
''' Revit add-in entry point. Startup stops before any handler, pane or ribbon button is registered
''' when the licence check fails.
''' </summary>
Public Class ExtApp 
    Implements Autodesk.Revit.UI.IExternalApplication
    Public dpServer As ServerPanel = Nothing
    Public lv As LicenseValidator = Nothing
    Public QlmSettingsFileName As String = "LotSpec Server for Revit 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""
    Public ReleaseNotesURL As String = "https://docs.example/lotspec/release-notes/"


    ''' <summary>
    ''' Retrieves an icon from a bitmap handle
    ''' </summary>
    ''' <param name="bm"></param>
    ''' <returns></returns>
    Private Function GetImage(bm As IntPtr) As System.Windows.Media.Imaging.BitmapSource
        Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bm, IntPtr.Zero, System.Windows.Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions)
    End Function

    ''' <summary>
    ''' The name is the full manifest resource name, default namespace plus file name, as in
    ''' "LotSpec.Revit.Server.LotSpec_16.png". Returns Nothing when the resource is missing or
    ''' cannot be read, so the button is left without that image.
    ''' </summary>
    Private Shared Function GetEmbeddedImage(name As String) As Media.Imaging.BitmapSource
        Try
            Dim a As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim s As Stream = a.GetManifestResourceStream(name)
            Return Media.Imaging.BitmapFrame.Create(s)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Set in OnStartup only after the licence passes. Commands and the server handler reach
    ''' dpServer and lv through it.
    ''' </summary>
    Friend Shared thisApp As ExtApp = Nothing

    ''' <summary>
    ''' Ensures relevant failures are handled
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckWarnings(ByVal sender As Object, ByVal e As Autodesk.Revit.DB.Events.FailuresProcessingEventArgs)
        Dim fa As Autodesk.Revit.DB.FailuresAccessor = e.GetFailuresAccessor

        ' Warnings are deleted first, so the list below holds only the failures that remain.
        fa.DeleteAllWarnings()

        Dim fmas As IList(Of FailureMessageAccessor) = fa.GetFailureMessages

        Dim i As Integer = 0
        For Each fma As Autodesk.Revit.DB.FailureMessageAccessor In fmas
            If fma.HasResolutions AndAlso fa.IsFailureResolutionPermitted(fma) Then
                fa.ResolveFailure(fma)
                i += 1
            End If
        Next

        ' The result is changed only when at least one failure was resolved. With none, Revit's
        ' default processing result stands.
        If (i > 0) Then
            ' one or more failures were found
            e.SetProcessingResult(Autodesk.Revit.DB.FailureProcessingResult.ProceedWithCommit)
        End If



    End Sub

    Private Sub DialogBoxShowing(ByVal Sender As Object, ByVal e As Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs)
        ' Dialogs are overridden only while the palette is processing. At all other times the user
        ' sees them as normal.
        If dpServer.IsProcessing = False Then Return 'don't do anything
        'hide dialog
        'OK button
        '1002
        e.OverrideResult(1002)
    End Sub


    ''' <summary>
    ''' Initialize the addin in this event
    ''' </summary>
    ''' <param name="ui"></param>
    ''' <returns></returns>
    Public Function OnStartup(ByVal ui As Autodesk.Revit.UI.UIControlledApplication) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalApplication.OnStartup
        Dim assemblyPath As String
        Dim assemblyDirectory As String

        Dim assemblyExecutingAssembly As Assembly = Assembly.GetExecutingAssembly()
        assemblyPath = assemblyExecutingAssembly.Location
        assemblyDirectory = System.IO.Path.GetDirectoryName(assemblyPath)
        ' The licence settings file is expected in the same folder as the add-in assembly.
        QlmSettingsFilePath = System.IO.Path.Combine(assemblyDirectory, QlmSettingsFileName)
        lv = New LicenseValidator(QlmSettingsFilePath)
        If LotSpec.Common.QLM.LicenseTools.IsValid(lv, QlmSettingsFilePath, ui.MainWindowHandle) = False Then
            Return Autodesk.Revit.UI.Result.Failed
        End If

        'Subscribe to the FailureProcessing (there are multiple handlers)
        'this one gives the ability to delete failures (warnings) quietly
        AddHandler ui.ControlledApplication.FailuresProcessing, AddressOf CheckWarnings
        'to suppress dialogs from revit.  I think hack, we should review.
        AddHandler ui.DialogBoxShowing, AddressOf DialogBoxShowing

        ' Set only after the licence check succeeds.
        thisApp = Me

        'forces static constructor to execute to ensure it is ready
        'to accept auto image resize warnings
        Dim Force_Static_constructor = WpfAnimatedGif.ImageBehavior.AutoStartProperty.GetType()

        dpServer = New ServerPanel
        'The dockable panels are constantly listening for events, and if application has no window. It will cause issues with the cleanup of the panel
        ' Additionally we can't create small controls that close automatically as the palette expands and resizes, as revit bugs on the idle event and
        'we can't control when the palette is active IIRC

        'ExternalEvents for changing the LotSpec object state in revit
        Dim sph As New ServerPanelHandler
        ' The handler's request field decides, when Execute later runs, whether the server is
        ' started or stopped.
        Dim seh As ExternalEvent = ExternalEvent.Create(sph)
        'Needs access to both the EE and the Handler.
        dpServer.m_Handler = sph
        dpServer.m_ExEvent = seh


        ' This GUID must match the one in the Server and AboutLotSpec commands, or they will look
        ' up a different pane.
        Dim pid As New Autodesk.Revit.UI.DockablePaneId(New System.Guid("{51D82FE2-B8C6-4A47-9B89-A12770BB093F}"))
        ' Revit accepts dockable pane registration only during OnStartup.
        ui.RegisterDockablePane(pid, "LotSpec Server", dpServer)


        Dim assemblyPath1 As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim fileInfo As New IO.FileInfo(assemblyPath1)
        'matches output dir setting in lotspec.revit.server prebuild commands.
        Dim DirectoryInfo As IO.DirectoryInfo = IO.Directory.GetParent(fileInfo.Directory.FullName)

        Dim chelp As ContextualHelp = New ContextualHelp(ContextualHelpType.Url, "https://docs.example/lotspec/")


        ' AboutLotSpec finds this panel by the name "LotSpec Server" to disable it, so both names
        ' must stay the same.
        Dim PanelTab As Autodesk.Revit.UI.RibbonPanel = ui.CreateRibbonPanel("LotSpec Server")

        ' --------------

        Dim Object1PushButton As PushButtonData
        ' The last argument must be the full type name of a command class in Commands.vb.
        Object1PushButton = New PushButtonData("LotSpec Server", "LotSpec Server", assemblyPath1, "LotSpec.Revit.Server.Commands.Server")
        Object1PushButton.Image = GetEmbeddedImage("LotSpec.Revit.Server.LotSpec_16.png")
        Object1PushButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.Server.LotSpec_32.png")
        Object1PushButton.ToolTip = "Opens the LotSpec Server palette."
        'need to be absolute
        Object1PushButton.SetContextualHelp(chelp)


        Dim Object3PushButton As PushButtonData
        Object3PushButton = New PushButtonData("About LotSpec", "About", assemblyPath1, "LotSpec.Revit.Server.Commands.AboutLotSpec")
        Object3PushButton.Image = GetEmbeddedImage("LotSpec.Revit.Server.Info_16.png")
        Object3PushButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.Server.Info_32.png")
        Object3PushButton.ToolTip = "Opens the about dialog."
        'need to be absolute
        Object3PushButton.SetContextualHelp(chelp)

        ' ----------------

        PanelTab.AddItem(Object1PushButton)
        PanelTab.AddItem(Object3PushButton)

        ' IsBeta is a user-scoped setting. Beta builds show a version button and skip the update
        ' check.
        If My.Settings.IsBeta Then
            Dim thisAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(thisAssembly.Location)
            Dim object4PushButton = New PushButtonData("Beta", fvi.FileVersion, assemblyPath1, "LotSpec.Revit.Server.Commands.Beta")
            object4PushButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.Server.beta-32.png")
            object4PushButton.Image = GetEmbeddedImage("LotSpec.Revit.Server.beta-16.png")
            object4PushButton.ToolTip = "You are using LotSpec Server Beta Version: " & fvi.FileVersion
            object4PushButton.SetContextualHelp(chelp)
            PanelTab.AddItem(object4PushButton)
        Else
            Try
                Dim lotSpecVersion As String = ""
                lotSpecVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                lotSpecVersion = lotSpecVersion.Substring(0, lotSpecVersion.LastIndexOf("."))

                Dim lowlic As QlmLicense = lv.QlmLicenseObject
                Dim latestVersion As String = ""
                Dim dl1 As String = ""
                Dim dl2 As String = ""
                Dim s1 As String = lowlic.GetLatestVersion(String.Empty, lowlic.ProductID, lowlic.MajorVersion, lowlic.MinorVersion, latestVersion, dl1, dl2)

                Dim thisVersion() As String = lotSpecVersion.Split("."c)

                ' The reply is read as versions separated by "/", each with at least three
                ' dot-separated numbers, for example "2.0.0 / 1.0.5".
                Dim releases() As String = s1.Split("/"c)
                ' Only the first release with the same major version is compared, and the loop
                ' ends there whether or not it is newer. Example: this is 1.0.3 and the reply is
                ' "2.0.0/1.0.5". 2.0.0 is skipped and 1.0.5 is newer by build, so the button reads
                ' "1.0.5 Available".
                For Each release As String In releases
                    release = release.Trim()
                    Dim updateVersion() As String = release.Split("."c)
                    ' CInt or an index throws on a non-numeric or short version. The empty Catch
                    ' then ends the check with no update button.
                    Dim thisMajor As Integer = CInt(thisVersion(0))
                    Dim thisMinor As Integer = CInt(thisVersion(1))
                    Dim thisBuild As Integer = CInt(thisVersion(2))
                    Dim updateMajor As Integer = CInt(updateVersion(0))
                    Dim updateMinor As Integer = CInt(updateVersion(1))
                    Dim updateBuild As Integer = CInt(updateVersion(2))


                    If thisMajor = updateMajor Then
                        If (updateMinor > thisMinor OrElse (updateMinor = thisMinor AndAlso updateBuild > thisBuild)) Then


                            ' The internal button name is built from the whole reply, while the
                            ' visible text uses the matched release.
                            Dim object5PushButton = New PushButtonData(s1 & " Available", release & " Available", assemblyPath1, "LotSpec.Revit.Server.Commands.GetLatestVersion")
                            object5PushButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.Server.new-32.png")
                            object5PushButton.Image = GetEmbeddedImage("LotSpec.Revit.Server.new-16.png")
                            object5PushButton.ToolTip = "New version available. Please refer to release notes in the About dialog for more information."
                            object5PushButton.SetContextualHelp(chelp)
                            PanelTab.AddItem(object5PushButton)

                        End If
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End If

        Return Result.Succeeded

    End Function

    Public Function OnShutdown(ByVal a As Autodesk.Revit.UI.UIControlledApplication) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalApplication.OnShutdown

        Return Result.Succeeded
    End Function

    Private m_IdleSolverEvent As ExternalEvent = Nothing
    ''' <summary>
    ''' Creates the handler and event on the first call and reuses them afterwards. Raise only queues the request, and Revit runs
    ''' IdleSolveHandler when it can.
    ''' </summary>
    Sub ExecuteIdleSolve()
        If m_IdleSolverEvent Is Nothing Then
            Dim m_IdleSolver As New IdleSolveHandler 'create handler instance
            m_IdleSolverEvent = ExternalEvent.Create(m_IdleSolver) 'external event that uses the handler
        End If
        m_IdleSolverEvent.Raise()

    End Sub

End Class

''' <summary>
''' Called by Revit through the ExternalEvent created in OnStartup, so Execute runs where API calls
''' are allowed.
''' </summary>
Public Class ServerPanelHandler
    Implements IExternalEventHandler

    Public request As ServerPanelRequest

    Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        If request = ServerPanelRequest.StartServer Then

            ' PathName is empty for a project that has never been saved.
            If app.ActiveUIDocument Is Nothing OrElse String.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName) Then
                MessageBox.Show("Active project must be a saved file in order to start server.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                ' The panel is marked on before the Idling subscription, so OnIdle runs with IsOn
                ' already set.
                ExtApp.thisApp.dpServer.IsOn = True
                'Here we listen to the idle event
                AddHandler app.Idling, AddressOf ServerTools.OnIdle
            End If
        ElseIf request = ServerPanelRequest.StopServer Then
            ' Here we no longer listen to the idle event after a cycle, or the server being shut off by the user
            RemoveHandler app.Idling, AddressOf ServerTools.OnIdle

        End If


    End Sub

    Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function
End Class
