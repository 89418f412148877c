' A progress window that launches a solve of option sets over selected project files and exposes
' its progress for binding. The constructor stores the solve settings and sets MaxValue to the
' number of option set and project file pairs whose rule applies, then records the start time. On
' Loaded, the settings and a SolveOptionSets request are copied onto m_Handler, together with a
' reference to this window, and the external event is raised so Revit performs the solve. Cancel
' only sets AbortSolve, and the window refuses to close until that flag is True. Closing then
' disposes the event and clears the app's reference. The caller must assign m_Handler and
' m_ExEvent before the window loads.
Imports System.ComponentModel
Imports System.Windows
Imports LotSpec.Common
Imports LotSpec.Common.Models

Namespace Views
Public Class SolveOptionSetsProgress

    ''' <summary>
    ''' Not set by the constructor, so it must be assigned before Loaded, which dereferences both it
    ''' and m_ExEvent.
    ''' </summary>
    Public m_Handler As SolveHandler
    Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent
    Public lspecfile As String
    Public OptSets As List(Of OptSet)
    Public SelProjectFiles As List(Of Models.ProjectFile)
    Public ExportViews As List(Of Models.ViewModel)
    Public ExportFBX As Boolean
    Public ExportIFC As Boolean
    Public ExportXray As Boolean
    Public Mirror As Boolean
    Public ExecRoutines As Boolean

    ''' <summary>
    ''' The progress values are dependency properties, so bindings in the window update whenever
    ''' they are set.
    ''' </summary>
    Public Shared ReadOnly IsSolvingProperty As DependencyProperty = DependencyProperty.Register(
                            "IsSolving", GetType(Boolean), GetType(SolveOptionSetsProgress))
    Public Property IsSolving() As Boolean
        Get
            Return GetValue(IsSolvingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSolvingProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register(
                    "Message", GetType(String), GetType(SolveOptionSetsProgress))
    Public Property Message() As String
        Get
            Return GetValue(MessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register(
                "MaxValue", GetType(Integer), GetType(SolveOptionSetsProgress))
    Public Property MaxValue() As Integer
        Get
            Return GetValue(MaxValueProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CurrentValueProperty As DependencyProperty = DependencyProperty.Register(
            "CurrentValue", GetType(Integer), GetType(SolveOptionSetsProgress))
    Public Property CurrentValue() As Integer
        Get
            Return GetValue(CurrentValueProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(CurrentValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The property is registered as nullable, so its stored default is Nothing, while the wrapper
    ''' is non-nullable. Reading it before it is set converts Nothing to the type's default value.
    ''' </summary>
    Public Shared ReadOnly StartTimeProperty As DependencyProperty = DependencyProperty.Register(
            "StartTime", GetType(Date?), GetType(SolveOptionSetsProgress))
    Public Property StartTime() As Date
        Get
            Return GetValue(StartTimeProperty)
        End Get
        Set(ByVal value As Date)
            SetValue(StartTimeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ElapsedTimeProperty As DependencyProperty = DependencyProperty.Register(
        "ElapsedTime", GetType(TimeSpan?), GetType(SolveOptionSetsProgress))
    Public Property ElapsedTime() As TimeSpan
        Get
            Return GetValue(ElapsedTimeProperty)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(ElapsedTimeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly EstimatedTimeRemainingProperty As DependencyProperty = DependencyProperty.Register(
    "EstimatedTimeRemaining", GetType(TimeSpan?), GetType(SolveOptionSetsProgress))
    Public Property EstimatedTimeRemaining() As TimeSpan
        Get
            Return GetValue(EstimatedTimeRemainingProperty)
        End Get
        Set(ByVal value As TimeSpan)
            SetValue(EstimatedTimeRemainingProperty, value)
        End Set
    End Property
    Public Shared ReadOnly FinishTimeProperty As DependencyProperty = DependencyProperty.Register(
        "FinishTime", GetType(Date?), GetType(SolveOptionSetsProgress))
    Public Property FinishTime() As Date
        Get
            Return GetValue(FinishTimeProperty)
        End Get
        Set(ByVal value As Date)
            SetValue(FinishTimeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AbortSolve serves as both the cancel flag and the permission to close, and nothing in this
    ''' class sets it back to False.
    ''' </summary>
    Public Shared ReadOnly AbortSolveProperty As DependencyProperty = DependencyProperty.Register(
                "AbortSolve", GetType(Boolean), GetType(SolveOptionSetsProgress))
    Public Property AbortSolve() As Boolean
        Get
            Return GetValue(AbortSolveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AbortSolveProperty, value)

        End Set
    End Property
    ''' <summary>
    ''' Every setting and the request are put on the handler before Raise, because Revit runs the
    ''' handler later and works from whatever the handler holds at that time.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        m_Handler.SolveOptionSetsProgress = Me

        m_Handler.lspecfile = lspecfile
        m_Handler.ExportViews = ExportViews
        m_Handler.ExportFBX = ExportFBX
        m_Handler.ExportIFC = ExportIFC
        m_Handler.ExportXray = ExportXray
        m_Handler.Mirror = Mirror
        m_Handler.ExecRoutines = ExecRoutines
        m_Handler.request = SolveRequest.SolveOptionSets
        m_Handler.OptSets = OptSets
        m_Handler.SelProjectFiles = SelProjectFiles
        m_ExEvent.Raise()
    End Sub

    ''' <summary>
    ''' Closing is refused until AbortSolve is True, so Cancel has to be pressed, or AbortSolve set
    ''' elsewhere, before the window can close.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        If Not AbortSolve Then
            MsgBox("Please cancel or allow solve to finish before closing")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Disposing the external event and dropping the handler and the app reference cut this window
    ''' off from Revit.
    ''' </summary>
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ExtApp.thisApp.SolveOptionSetsProgress = Nothing
        DataContext = Nothing
        m_ExEvent.Dispose()
        m_ExEvent = Nothing
        m_Handler = Nothing
    End Sub

    Private Delegate Sub WakeUpDelegate()
    Private Sub WakeUpInvoke()
        Me.Focus()
    End Sub
    ''' <summary>
    ''' Dispatcher.Invoke runs Focus on the window's UI thread at Background priority and blocks the
    ''' caller until it finishes, so this can be called from another thread.
    ''' </summary>
    Public Sub WakeUp()
        Me.pbar.Dispatcher.Invoke(New WakeUpDelegate(AddressOf WakeUpInvoke),
                                System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Public ReadOnly Property CancelCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Cancel is disabled once AbortSolve is set, so it can take effect only once.
    ''' </summary>
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        If AbortSolve Then
            Return False
        End If
        Return True
    End Function
    Private Sub CancelCommand_Execute(obj As Object)
        AbortSolve = True
    End Sub

    ''' <summary>
    ''' A file counts toward MaxValue for a set when its rule is empty or solves True against that
    ''' set's selections. Example: 2 sets and 3 files, where one file has no rule and one of the two
    ''' ruled files passes for the first set and none for the second. MaxValue is (1+1) + (1+0) = 3.
    ''' </summary>
    Public Sub New(_lspecfile As String, _OptSets As List(Of OptSet), _SelProjectFiles As List(Of Models.ProjectFile),
                   _ExportViews As List(Of Models.ViewModel),
                   _ExportFBX As Boolean, _ExportIFC As Boolean, _ExportXray As Boolean, _Mirror As Boolean, _ExecRoutines As Boolean)
        InitializeComponent()

        lspecfile = _lspecfile
        ExportFBX = _ExportFBX
        ExportIFC = _ExportIFC
        ExportXray = _ExportXray
        Mirror = _Mirror
        ExecRoutines = _ExecRoutines
        OptSets = _OptSets
        SelProjectFiles = _SelProjectFiles
        ExportViews = _ExportViews

        For Each os In OptSets
            ' The selection list starts from the lspec file's defaults, fetched again for each
            ' set, and then gains that set's own selections.
            Dim ossels As List(Of OptSel) = Common.LotSpecXml.GetDefaultOptSetOptSels(lspecfile, True)
            For Each oss In os.OptSels.ToList
                ossels.Add(oss)
                ' Each selection's group code is added as a selection only once, carrying the
                ' group's name. For two selections in group KIT, the first adds a KIT entry and
                ' the second finds it already present.
                If Not String.IsNullOrEmpty(oss.OptGroup.Code) Then
                    ' add a default optgroup if not already in list
                    If ossels.Where(Function(osTmp) osTmp.Code = oss.OptGroup.Code).ToList.Count() < 1 Then
                        ossels.Add(New OptSel(oss.OptGroup.Code, oss.OptGroup.Name))
                    End If
                End If
            Next
            ' ALWAYS is added to every set's list, and MIRROR only when mirroring, so rules can
            ' test for those codes.
            ossels.Add(New OptSel("ALWAYS", ""))
            If Mirror Then
                ossels.Add(New OptSel("MIRROR", ""))
            End If
            For Each sd In SelProjectFiles
                ' A file with no rule counts for every set.
                If String.IsNullOrEmpty(sd.Rule) Then
                    MaxValue += 1
                Else
                    If LotSpec.Common.OptionRule.SolveRule(ossels, sd.Rule) Then
                        MaxValue += 1
                    End If
                End If
            Next
        Next

        ' DataContext is set last, once MaxValue and StartTime are final, so the first binding
        ' reads see the computed values.
        StartTime = Now
        IsSolving = True
        DataContext = Me
    End Sub
End Class
End Namespace
