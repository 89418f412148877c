' Shows progress while several Revit project files are solved in one run, and hands the work to
' Revit through an external event. The constructor captures the run settings and sets up the
' progress values. When the window loads, it copies those settings onto the SolveHandler, along
' with a reference to itself, marks the request as SolveMultipleProjects and raises the
' ExternalEvent. The handler then runs later in Revit's API context and holds this window to read
' or set its dependency properties. Closing the window clears the application's reference to it
' and disposes the event.
Imports System.Windows
Imports System.Windows.Threading
Imports Autodesk.Revit.UI

Namespace Views

    Partial Class SolveMultipleProjectsProgress

        ''' <summary>
        ''' The constructor does not set m_Handler or m_ExEvent. Both must be assigned before the
        ''' window loads, because Window_Loaded dereferences them.
        ''' </summary>
        Public m_Handler As SolveHandler
        Public m_ExEvent As ExternalEvent
        ''' <summary>
        ''' These run settings are held only until Window_Loaded copies them onto the handler.
        ''' </summary>
        Public lspecfile As String
        Public OptSels As List(Of Common.Models.OptSel)
        Public SelProjectFiles As List(Of Models.ProjectFile)
        Public ExportFBX As Boolean
        Public ExportIFC As Boolean
        Public ExportXray As Boolean
        Public Mirror As Boolean
        Public ExecRoutines As Boolean

        Private Sub Window_Loaded(sender As Object, e As Windows.RoutedEventArgs)
            ' Every setting is copied before the request kind is set and the event raised, so the
            ' handler has its full set of inputs when Revit calls it.
            m_Handler.SolveMultipleProjectsProgress = Me
            m_Handler.lspecfile = lspecfile
            m_Handler.OptSels = OptSels
            m_Handler.SelProjectFiles = SelProjectFiles
            m_Handler.ExportFBX = ExportFBX
            m_Handler.ExportIFC = ExportIFC
            m_Handler.ExportXray = ExportXray
            m_Handler.Mirror = Mirror
            m_Handler.ExecRoutines = ExecRoutines
            m_Handler.request = SolveRequest.SolveMultipleProjects
            ' Raise only queues the request and returns. Revit runs the handler later in its own
            ' API context, not inside this call.
            m_ExEvent.Raise()
        End Sub

        Private Sub Window_Closed(sender As Object, e As EventArgs)
            ' Drops the application-wide reference to this window, then disposes the event and
            ' clears the handler, so a closed window cannot raise another run.
            ExtApp.thisApp.SolveMultipleProjectsProgress = Nothing
            DataContext = Nothing
            m_ExEvent.Dispose()
            m_ExEvent = Nothing
            m_Handler = Nothing
        End Sub

        Public Shared ReadOnly IsSolvingProperty As DependencyProperty =
            DependencyProperty.Register("IsSolving", GetType(Boolean),
            GetType(SolveMultipleProjectsProgress))

        Public Shared ReadOnly MessageProperty As DependencyProperty =
            DependencyProperty.Register("Message", GetType(String),
            GetType(SolveMultipleProjectsProgress))

        ''' <summary>
        ''' MaxValue is the number of selected project files, so with five files the progress range
        ''' ends at 5.
        ''' </summary>
        Public Shared ReadOnly MaxValueProperty As DependencyProperty =
            DependencyProperty.Register("MaxValue", GetType(Integer),
            GetType(SolveMultipleProjectsProgress))

        Public Shared ReadOnly CurrentValueProperty As DependencyProperty =
            DependencyProperty.Register("CurrentValue", GetType(Integer),
            GetType(SolveMultipleProjectsProgress))

        Public Shared ReadOnly StartTimeProperty As DependencyProperty =
            DependencyProperty.Register("StartTime", GetType(DateTime?),
            GetType(SolveMultipleProjectsProgress))

        Public Shared ReadOnly ElapsedTimeProperty As DependencyProperty =
            DependencyProperty.Register("ElapsedTime", GetType(TimeSpan?),
            GetType(SolveMultipleProjectsProgress))

        Public Property IsSolving As Boolean
            Get
                Return CBool(GetValue(IsSolvingProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsSolvingProperty, value)
            End Set
        End Property

        Public Property Message As String
            Get
                Return CStr(GetValue(MessageProperty))
            End Get
            Set(value As String)
                SetValue(MessageProperty, value)
            End Set
        End Property

        Public Property MaxValue As Integer
            Get
                Return CInt(GetValue(MaxValueProperty))
            End Get
            Set(value As Integer)
                SetValue(MaxValueProperty, value)
            End Set
        End Property

        Public Property CurrentValue As Integer
            Get
                Return CInt(GetValue(CurrentValueProperty))
            End Get
            Set(value As Integer)
                SetValue(CurrentValueProperty, value)
            End Set
        End Property

        Public Property StartTime As DateTime
            Get
                Return CDate(GetValue(StartTimeProperty))
            End Get
            Set(value As DateTime)
                SetValue(StartTimeProperty, value)
            End Set
        End Property

        Public Property ElapsedTime As TimeSpan
            Get
                Return CType(GetValue(ElapsedTimeProperty), TimeSpan)
            End Get
            Set(value As TimeSpan)
                SetValue(ElapsedTimeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The delegate lets WakeUp queue WakeUpInvoke on the dispatcher.
        ''' </summary>
        Private Delegate Sub WakeUpDelegate()

        Private Sub WakeUpInvoke()
            Focus()
        End Sub

        Public Sub WakeUp()
            ' Invoke blocks the caller until Focus has run on the progress bar's dispatcher
            ' thread. Background priority places the call behind pending layout and render work,
            ' so the window can repaint before it runs.
            pbar.Dispatcher.Invoke(New WakeUpDelegate(AddressOf WakeUpInvoke),
            DispatcherPriority.Background)
        End Sub

        Public Sub New(_lspecfile As String, _OptSels As List(Of Common.Models.OptSel), _SelProjectFiles As List(Of Models.ProjectFile), _ExportFBX As Boolean, _ExportIFC As Boolean, _ExportXray As Boolean, _Mirror As Boolean, _ExecRoutines As Boolean)

            InitializeComponent()

            lspecfile = _lspecfile
            OptSels = _OptSels
            SelProjectFiles = _SelProjectFiles
            ExportFBX = _ExportFBX
            ExportIFC = _ExportIFC
            ExportXray = _ExportXray
            Mirror = _Mirror
            ExecRoutines = _ExecRoutines

            ' The window opens already showing an active run with a start time and its full range.
            StartTime = Now
            MaxValue = _SelProjectFiles.Count
            IsSolving = True

            ' allow window to update
            DataContext = Me
        End Sub

    End Class

End Namespace
