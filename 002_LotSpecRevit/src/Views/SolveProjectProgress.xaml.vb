' Modeless WPF progress window that carries solve options into a Revit external-event handler and
' starts it once the window is shown. The constructor stores the options, stamps StartTime, sets
' IsSolving and binds the window to itself. The caller must assign m_Handler and m_ExEvent before
' the window loads, because Window_Loaded copies the options into the handler and raises the
' event. The close command stays disabled while IsSolving is True, and closing releases the event
' and the application's reference to the window.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Helpers

Namespace Views

Public Class SolveProjectProgress

#Region "Dependency Properties"

    ''' <summary>
    ''' Registered without metadata, so the default is False; the constructor sets it to True and
    ''' CloseCommand_CanExecute reads it.
    ''' </summary>
    Public Shared ReadOnly IsSolvingProperty As DependencyProperty = DependencyProperty.Register("IsSolving", GetType(Boolean), GetType(SolveProjectProgress))
    Public Property IsSolving As Boolean
        Get
            Return GetValue(IsSolvingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSolvingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as a nullable Date and set once in the constructor to the local time the window was
    ''' created.
    ''' </summary>
    Public Shared ReadOnly StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(Date?), GetType(SolveProjectProgress))
    Public Property StartTime As Date
        Get
            Return GetValue(StartTimeProperty)
        End Get
        Set(ByVal value As Date)
            SetValue(StartTimeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ElapsedTimeProperty As DependencyProperty = DependencyProperty.Register("ElapsedTime", GetType(TimeSpan?), GetType(SolveProjectProgress))
    Public Property ElapsedTime As TimeSpan
        Get
            ' Read as nullable because the property is registered as TimeSpan?; an unset value
            ' becomes a zero TimeSpan, so a binding shows 00:00:00 before anything assigns it.
            Dim timeSpan As TimeSpan? = GetValue(ElapsedTimeProperty)
            If timeSpan Is Nothing Then timeSpan = New TimeSpan(0)
            Return timeSpan
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(ElapsedTimeProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The constructor sets neither the handler nor the external event; both must be assigned
    ''' before Loaded fires, because Window_Loaded dereferences them.
    ''' </summary>
    Public m_Handler As SolveHandler
    Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent
    Public lspecfile As String
    Public SolveFilePath As String
    Public OptSels As List(Of Common.Models.OptSel)
    Public ExportFBX As Boolean
    Public ExportIFC As Boolean
    Public ExportXray As Boolean
    Public Mirror As Boolean
    Public ExecRoutines As Boolean
    Public ScopeBoxOpts As List(Of Models.ScopeBoxOpt)

    Public Sub New(ByVal _lspecfile As String, ByVal _SolveFilePath As String, ByVal _OptSels As List(Of Common.Models.OptSel), ByVal _ExportFBX As Boolean, ByVal _ExportIFC As Boolean, ByVal _ExportXray As Boolean, ByVal _Mirror As Boolean, ByVal _ExecRoutines As Boolean, Optional ByVal _ScopeBoxOpts As List(Of Models.ScopeBoxOpt) = Nothing)

        InitializeComponent()
        lspecfile = _lspecfile
        SolveFilePath = _SolveFilePath
        OptSels = _OptSels
        ExportFBX = _ExportFBX
        ExportIFC = _ExportIFC
        ExportXray = _ExportXray
        Mirror = _Mirror
        ExecRoutines = _ExecRoutines
        ScopeBoxOpts = _ScopeBoxOpts

        StartTime = Now
        IsSolving = True
        Me.DataContext = Me

    End Sub

    ''' <summary>
    ''' Handles the modeless Dialog Loaded Event
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' An empty or missing path selects a preview that sends the spec file, selections, mirror,
        ' routine and scope-box settings. A path selects an active-project solve that also sends
        ' the path and export flags, but not ScopeBoxOpts.
        If String.IsNullOrEmpty(SolveFilePath) Then
            ' The handler is given this window, so it holds a reference to it while the request
            ' runs.
            m_Handler.SolveProjectProgress = Me
            m_Handler.request = SolveRequest.PreviewSolve
            m_Handler.lspecfile = lspecfile
            m_Handler.OptSels = OptSels
            m_Handler.Mirror = Mirror
            m_Handler.ExecRoutines = ExecRoutines
            m_Handler.ScopeBoxOpts = ScopeBoxOpts
            ' Raise only queues the request; Revit calls the handler later in its own API context,
            ' so this method returns before the solve runs.
            m_ExEvent.Raise()
        Else
            m_Handler.SolveProjectProgress = Me
            m_Handler.request = SolveRequest.SolveActiveProject
            m_Handler.lspecfile = lspecfile
            m_Handler.SolveFilePath = SolveFilePath
            m_Handler.OptSels = OptSels
            m_Handler.ExportFBX = ExportFBX
            m_Handler.ExportIFC = ExportIFC
            m_Handler.ExportXray = ExportXray
            m_Handler.Mirror = Mirror
            m_Handler.ExecRoutines = ExecRoutines
            m_ExEvent.Raise()
        End If

    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)

        ' Clears the application's reference so it no longer points at a closed window.
        ExtApp.thisApp.SolveProjectProgress = Nothing

        Me.DataContext = Nothing
        ' The external event is disposed, and the fields are cleared so the closed window holds no
        ' handler or event.
        m_ExEvent.Dispose() 'added 4.11.2017
        m_ExEvent = Nothing
        m_Handler = Nothing

    End Sub

#Region "close command"

    ''' <summary>
    ''' Each read builds a new RelayCommand bound to the execute and can-execute methods below.
    ''' </summary>
    Public ReadOnly Property CloseCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
        End Get
    End Property

    Private Function CloseCommand_CanExecute() As Boolean
        ' Closing through the command is blocked while a solve is marked as running.
        If IsSolving Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub CloseCommand_Execute()
        Me.Close()
    End Sub

#End Region

End Class

End Namespace
