Imports Autodesk.Revit.UI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Imports System
Imports System.Collections.Generic
Imports System.IO

Imports LotSpec.Revit
Imports LotSpec.Common
Imports LotSpec.Revit.Server.Helpers
Imports System.Windows.Forms

Namespace Views
    ''' <summary>
    ''' Page hosted as a Revit dockable pane and used as its own DataContext; Revit API work is
    ''' queued through m_ExEvent for m_Handler.
    ''' </summary>
    Public Class ServerPanel
    Inherits Page
    Implements IDockablePaneProvider

    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register("DispatchQueue", GetType(String), GetType(ServerPanel))
    Public Shared ReadOnly EmailSettingsProperty As DependencyProperty = DependencyProperty.Register("EmailSettings", GetType(String), GetType(ServerPanel))
    Public Shared ReadOnly IsOnProperty As DependencyProperty = DependencyProperty.Register("IsOn", GetType(Boolean), GetType(ServerPanel))
    Public Shared ReadOnly IsProcessingProperty As DependencyProperty = DependencyProperty.Register("IsProcessing", GetType(Boolean), GetType(ServerPanel))

    ''' <summary>
    ''' Must be assigned before Start or Stop is used; both dereference them inside catch-all
    ''' blocks, so an unset handler fails without a message.
    ''' </summary>
    Public m_Handler As ServerPanelHandler
    Public m_ExEvent As ExternalEvent

#Region "IDockablePaneProvider Members"
    Public Sub SetupDockablePane(ByVal data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        data.FrameworkElement = Me
        data.InitialState = New DockablePaneState
        data.InitialState.DockPosition = DockPosition.Right
    End Sub
#End Region

    ''' <summary>
    ''' Expose DispatchQueue as a dependency property
    ''' </summary>
    Public Property DispatchQueue As String
        Get
            Return GetValue(DispatchQueueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Expose EmailSettings as a dependency property
    ''' </summary>
    Public Property EmailSettings As String
        Get
            Return GetValue(EmailSettingsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(EmailSettingsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Expose IsOn as a dependency property
    ''' </summary>
    Public Property IsOn As Boolean
        Get
            Return GetValue(IsOnProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsOnProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Expose IsProcessing as a dependency property
    ''' </summary>
    Public Property IsProcessing As Boolean
        Get
            Return GetValue(IsProcessingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsProcessingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Refresh Page on Load.
    ''' </summary>
    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Refresh (reload) all configuration items.
    ''' </summary>
    Public Sub RefreshAll()
        DispatchQueue = GetSetting("DispatchQueueFolder")
        ' Shown as server, port, address and SSL joined by commas; the password is not displayed.
        ' A missing key makes GetSetting throw.
        EmailSettings = GetSetting("EmailServerName") & ", " & GetSetting("EmailPort") & ", " & GetSetting("EmailAddress") & ", " & GetSetting("EmailUseSSL")
    End Sub

    ''' <summary>
    ''' Select folder to monitor for dispatch queue.
    ''' </summary>
    Private Sub DispatchQueue_Click(sender As Object, e As RoutedEventArgs)
        Dim folderDialog As New FolderBrowserDialog
        ' Saving rewrites the assembly's .config file, which can fail without write access to its
        ' folder; hence the administrator hint.
        If folderDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Try
                SaveSetting("DispatchQueueFolder", folderDialog.SelectedPath)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message & vbCrLf & vbCrLf & "Try opening Revit using 'Run as administrator'.", "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        'Update ui
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Show email dialog to set SMTP values to send messages.
    ''' </summary>
    Private Sub EmailSettings_Click(sender As Object, e As RoutedEventArgs)
        'Get current SSL setting
        Dim ssl As Boolean = False
        ' An empty or unparsable SSL value leaves ssl False; CBool throws on text such as "yes",
        ' and that is swallowed.
        Try
            Dim tempSsl = GetSetting("EmailUseSSL")
            If Not String.IsNullOrEmpty(tempSsl) Then
                ssl = CBool(tempSsl)
            End If
        Catch ex As System.Exception
        End Try

        'Init the dialog
        Dim emailDialog As New Global.LotSpec.Common.Views.EmailSettings(GetSetting("EmailServerName"),
                                           GetSetting("EmailPort"),
                                           GetSetting("EmailAddress"),
                                           Tools.UnprotectSetting(GetSetting("EmailPassword")),
                                           ssl)
        ' ShowDialog returns a nullable Boolean; only an explicit True saves.
        If emailDialog.ShowDialog = True Then
            ' Each SaveSetting writes the file separately, so a failure partway leaves earlier
            ' keys saved and later ones unchanged.
            Try
                SaveSetting("EmailServerName", emailDialog.ServerName)
                SaveSetting("EmailPort", emailDialog.Port)
                SaveSetting("EmailAddress", emailDialog.EmailAddress)
                SaveSetting("EmailPassword", Tools.ProtectSetting(emailDialog.EmailPassword))
                ' Writes "True" or "False", the form CBool reads back above.
                SaveSetting("EmailUseSSL", emailDialog.UseSSL.ToString)
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message & vbCrLf & vbCrLf & "Try opening Revit using 'Run as administrator'.", "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        'Update ui
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Stop the server.
    ''' </summary>
    Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
        StopServer()
    End Sub

    ''' <summary>
    ''' Stop the server.
    ''' </summary>
    Public Sub StopServer()
        ' Any exception ends the stop silently; an empty DispatchQueue makes DirectoryInfo throw
        ' after the stop request is already queued.
        Try
            'Cancel any existing task
            IsOn = False
            m_Handler.request = ServerPanelRequest.StopServer
            ' Raise only queues the request; the handler runs later in Revit's API context, so the
            ' file moves below happen before the stop is handled.
            m_ExEvent.Raise()

            'Cleanup dispatch folder before exit
            Dim dispatchQueueDir = New DirectoryInfo(DispatchQueue)
            Dim serverSessionDispatchDir = DispatchTools.GetServerSessionDispatchDir(dispatchQueueDir, False)
            If serverSessionDispatchDir.Exists Then
                ' Files go back to the queue root so the next session retries them; a move throws
                ' if that name already exists there.
                Dim allMoved As Boolean = True
                For Each fileInfo As FileInfo In serverSessionDispatchDir.GetFiles()
                    Try
                        'Move the file back to the root of tthe dispatch q so that it retries any pending request if we bail.
                        fileInfo.MoveTo(dispatchQueueDir.FullName & "\" & fileInfo.Name)
                    Catch ex As System.Exception
                        allMoved = False
                    End Try
                Next
                ' Recursive; skipped when any file could not be moved back, so it is kept.
                If allMoved Then
                    serverSessionDispatchDir.Delete(True)
                End If
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Initiate server to listen for dispatch.
    ''' </summary>
    Public ReadOnly Property StartServerCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf StartServerCommand_Execute,
                                    AddressOf StartServerCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Test if command can execute.
    ''' </summary>
    Private Function StartServerCommand_CanExecute(obj As Object) As Boolean
        If IsOn Then
            Return False
        End If

        If String.IsNullOrEmpty(DispatchQueue) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Execute Start Server command.
    ''' </summary>
    Private Sub StartServerCommand_Execute(obj As Object)
        Try
            Dim dispatchQueueDir = New DirectoryInfo(DispatchQueue)
            ' Called before Raise, so if it throws no start request is queued.
            DispatchTools.GetServerSessionDispatchDir(dispatchQueueDir, True)
            m_Handler.request = ServerPanelRequest.StartServer
            m_ExEvent.Raise()

        Catch ex As System.Exception
            System.Windows.Forms.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
    End Sub

End Class
End Namespace
