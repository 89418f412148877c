' Runs a Revit dockable pane that edits the server's app settings (the dispatch queue folder and
' the email account) and starts or stops the server. The pane does not start or stop the server
' itself. It writes a request onto m_Handler and raises m_ExEvent, and ServerPanelHandler then
' acts when Revit processes the external event. RefreshAll reloads the displayed settings; it runs
' when the page loads and after each settings dialog. Starting prepares a server session folder
' from the queue folder, and stopping moves that folder's files back into the queue root and then
' removes the folder.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports LotSpec.Common

Namespace Views
Partial Public Class ServerPanel
    Implements Autodesk.Revit.UI.IDockablePaneProvider

    ''' <summary>
    ''' StopServer and StartServerCommand_Execute write a request here just before raising
    ''' m_ExEvent. That request value is the only thing this class passes to the handler.
    ''' </summary>
    Public m_Handler As ServerPanelHandler
    Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent

    ''' <summary>
    ''' Revit calls this to set up the pane. The panel itself becomes the pane content, and the pane
    ''' opens docked as a tab.
    ''' </summary>
    Public Sub SetupDockablePane(ByVal data As Autodesk.Revit.UI.DockablePaneProviderData) Implements Autodesk.Revit.UI.IDockablePaneProvider.SetupDockablePane
        data.FrameworkElement = Me
        data.InitialState = New Autodesk.Revit.UI.DockablePaneState
        data.InitialState.DockPosition = Autodesk.Revit.UI.DockPosition.Tabbed
    End Sub

    '=============================================================================================================
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty =
       DependencyProperty.Register("DispatchQueue", GetType(String), GetType(ServerPanel))
    Public Property DispatchQueue As String
        Get
            Return GetValue(DispatchQueueProperty)
        End Get
        Set(value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property


    Public Shared ReadOnly EmailSettingsProperty As DependencyProperty =
       DependencyProperty.Register("EmailSettings", GetType(String), GetType(ServerPanel))
    ''' <summary>
    ''' Used for display only: server name, port, address and SSL flag joined with ", ". The
    ''' password is left out of the text.
    ''' </summary>
    Public Property EmailSettings As String
        Get
            Return GetValue(EmailSettingsProperty)
        End Get
        Set(value As String)
            SetValue(EmailSettingsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsOnProperty As DependencyProperty =
      DependencyProperty.Register("IsOn", GetType(Boolean), GetType(ServerPanel))
    ''' <summary>
    ''' StopServer sets this to False. While it is True the start command stays disabled.
    ''' </summary>
    Public Property IsOn As Boolean
        Get
            Return GetValue(IsOnProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsOnProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsProcessingProperty As DependencyProperty =
      DependencyProperty.Register("IsProcessing", GetType(Boolean), GetType(ServerPanel))
    Public Property IsProcessing As Boolean
        Get
            Return GetValue(IsProcessingProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsProcessingProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DispatchQueueMessageProperty As DependencyProperty =
      DependencyProperty.Register("DispatchQueueMessage", GetType(String), GetType(ServerPanel))
    ''' <summary>
    ''' StartServerCommand_CanExecute fills this in, so the text changes whenever WPF re-queries the
    ''' start command.
    ''' </summary>
    Public Property DispatchQueueMessage As String
        Get
            Return GetValue(DispatchQueueMessageProperty)
        End Get
        Set(value As String)
            SetValue(DispatchQueueMessageProperty, value)
        End Set
    End Property

    '=============================================================================================================
    Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        RefreshAll()
    End Sub

    '=============================================================================================================
    Public Sub RefreshAll()
        DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder")
        ' Each setting is read again on every call; no value is kept between refreshes.
        EmailSettings = SettingTools.GetAppSetting("EmailServerName") & ", " & SettingTools.GetAppSetting("EmailPort") & ", " & SettingTools.GetAppSetting("EmailAddress") & ", " & SettingTools.GetAppSetting("EmailUseSSL")
    End Sub

    '=============================================================================================================
    Private Sub DispatchQueue_Click(sender As Object, e As RoutedEventArgs)
        Dim d As New FolderBrowserDialog
        Dim result As DialogResult = d.ShowDialog()
        ' If the dialog is cancelled nothing is saved, but the refresh below still runs.
        If result = Forms.DialogResult.OK Then
            Try
                SettingTools.SaveAppSetting("DispatchQueueFolder", d.SelectedPath)
            Catch ex As Exception
                Forms.MessageBox.Show(ex.Message & vbCrLf & vbCrLf &
                    "Try opening Revit using 'Run as administrator'.",
                    "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        RefreshAll()
    End Sub

    '=============================================================================================================
    Private Sub EmailSettings_Click(sender As Object, e As RoutedEventArgs)
        ' An EmailUseSSL value that CBool cannot parse throws, and the exception is swallowed. The
        ' dialog then opens with SSL off, which is also the result when the value is empty.
        Dim useSSL As Boolean = False
        Try
            Dim tempUseSSL As String = SettingTools.GetAppSetting("EmailUseSSL")
            If Not String.IsNullOrEmpty(tempUseSSL) Then
                useSSL = CBool(tempUseSSL)
            End If
        Catch ex As Exception

        End Try
        ' The stored password is unprotected to show it in the dialog and protected again before
        ' saving, so only the protected form is written to the settings.
        Dim settings As Common.Views.EmailSettings = New Common.Views.EmailSettings(
            SettingTools.GetAppSetting("EmailServerName"),
            SettingTools.GetAppSetting("EmailPort"),
            SettingTools.GetAppSetting("EmailAddress"),
            Tools.UnprotectSetting(SettingTools.GetAppSetting("EmailPassword")),
            useSSL)
        Dim dr As Nullable(Of Boolean) = settings.ShowDialog()
        ' This is a nullable comparison: only an explicit True result saves. False or Nothing skip
        ' the saving step.
        If dr = True Then
            Try
                ' The saves run in order inside one Try. A failure partway through leaves the
                ' earlier values saved and the later ones unchanged.
                SettingTools.SaveAppSetting("EmailServerName", settings.ServerName)
                SettingTools.SaveAppSetting("EmailPort", settings.Port)
                SettingTools.SaveAppSetting("EmailAddress", settings.EmailAddress)
                SettingTools.SaveAppSetting("EmailPassword", Tools.ProtectSetting(settings.EmailPassword))
                SettingTools.SaveAppSetting("EmailUseSSL", settings.UseSSL.ToString)
            Catch ex As Exception
                Forms.MessageBox.Show(ex.Message & vbCrLf & vbCrLf &
                    "Try opening Revit using 'Run as administrator'.",
                    "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        RefreshAll()
    End Sub

    '=============================================================================================================
    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        StopServer()
    End Sub

    Public Sub StopServer()
        Try
            ' IsOn is cleared before the request is raised, so the start command becomes available
            ' even if the rest of this method fails.
            IsOn = False
            m_Handler.request = ServerPanelRequest.StopServer
            m_ExEvent.Raise()
            ' With a blank DispatchQueue this line throws. The outer catch then shows the error,
            ' after the stop request has already been raised.
            Dim folder As New DirectoryInfo(DispatchQueue)
            Dim serverSessionFolder As DirectoryInfo = DispatchTools.GetServerSessionDispatchDir(folder, False)
            If serverSessionFolder.Exists Then
                Dim allMoved As Boolean = True
                ' Each file is moved back to the queue root under its own name. A failure on one
                ' file only sets allMoved to False, and the loop continues with the rest.
                For Each file As FileInfo In serverSessionFolder.GetFiles()
                    Try
                        file.MoveTo(folder.FullName & "\" & file.Name)
                    Catch ex As Exception
                        allMoved = False
                    End Try
                Next
                ' The session folder is deleted recursively only when every file moved. If two of
                ' three files moved, the folder is kept and its path is shown.
                If allMoved Then
                    serverSessionFolder.Delete(True)
                Else
                    Forms.MessageBox.Show("Some jobs could not be moved back to the Dispatch Queue and remain in:" & vbCrLf & serverSessionFolder.FullName,
                        "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Catch ex As Exception
            Forms.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    '=============================================================================================================
    Public ReadOnly Property StartServerCommand As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf StartServerCommand_Execute, AddressOf StartServerCommand_CanExecute)
        End Get
    End Property

    Private Function StartServerCommand_CanExecute(ByVal obj As Object) As Boolean
        ' The order of checks matters for the message: while the server is on,
        ' DispatchQueueMessage keeps whatever value it already had.
        If IsOn Then
            Return False
        ElseIf String.IsNullOrEmpty(DispatchQueue) Then
            DispatchQueueMessage = "Please specify Dispatch Queue."
            Return False
        ElseIf Not Directory.Exists(DispatchQueue) Then
            DispatchQueueMessage = "Dispatch Queue folder does not exist."
            Return False
        Else
            DispatchQueueMessage = ""
            Return True
        End If
    End Function

    Private Sub StartServerCommand_Execute(ByVal obj As Object)
        Try
            Dim folder As New DirectoryInfo(DispatchQueue)
            ' The session folder is prepared before the start request is raised. Any exception
            ' here skips the request entirely and the error is shown.
            DispatchTools.GetServerSessionDispatchDir(folder, True)
            ' The request is written before Raise so the handler sees StartServer when the event
            ' runs.
            m_Handler.request = ServerPanelRequest.StartServer
            m_ExEvent.Raise()
        Catch ex As Exception
            Forms.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    '=============================================================================================================
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DispatchQueueMessage = ""
        ' Binding to itself lets the XAML reach the dependency properties and StartServerCommand
        ' directly.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
