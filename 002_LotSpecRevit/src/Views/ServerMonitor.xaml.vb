' Shows the jobs in the dispatch queue folder, whose path comes from the DispatchQueueFolder app
' setting, as four lists of DispatchNote items: pending, in process, complete and failed.
' RefreshAll rebuilds all four collections from DispatchTools. Every delete and retry action calls
' it afterwards, so the lists are re-read from disk after each change instead of being edited in
' place. Deleting removes each selected note's file, and retrying moves a failed note's file back
' into the queue folder. The window binds to itself, and when it closes it clears
' ExtApp.thisApp.ServerMonitor.
Imports System.ComponentModel
Imports System.Windows
Imports System.IO
Imports System.Collections.ObjectModel
Imports LotSpec.Common
Imports LotSpec.Common.Models

Namespace Views
Public Class ServerMonitor

    '=============================================================================================================
    Public Shared ReadOnly DispatchQueueProperty As DependencyProperty =
       DependencyProperty.Register("DispatchQueue", GetType(String), GetType(ServerMonitor))
    ''' <summary>
    ''' Holds the queue folder path that RefreshAll reads. OpenFolder_Click opens this path, and
    ''' RetryFailed builds destination paths from it by appending a backslash and the file name.
    ''' </summary>
    Public Property DispatchQueue As String
        Get
            Return GetValue(DispatchQueueProperty)
        End Get
        Set(value As String)
            SetValue(DispatchQueueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PendingJobsProperty As DependencyProperty =
       DependencyProperty.Register("PendingJobs", GetType(ObservableCollection(Of DispatchNote)), GetType(ServerMonitor))
    ''' <summary>
    ''' Each job list is replaced with a new collection on refresh, not cleared, so bindings see the
    ''' change through this dependency property.
    ''' </summary>
    Public Property PendingJobs As ObservableCollection(Of DispatchNote)
        Get
            Return GetValue(PendingJobsProperty)
        End Get
        Set(value As ObservableCollection(Of DispatchNote))
            SetValue(PendingJobsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly InProcessJobsProperty As DependencyProperty =
       DependencyProperty.Register("InProcessJobs", GetType(ObservableCollection(Of DispatchNote)), GetType(ServerMonitor))
    Public Property InProcessJobs As ObservableCollection(Of DispatchNote)
        Get
            Return GetValue(InProcessJobsProperty)
        End Get
        Set(value As ObservableCollection(Of DispatchNote))
            SetValue(InProcessJobsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CompleteJobsProperty As DependencyProperty =
       DependencyProperty.Register("CompleteJobs", GetType(ObservableCollection(Of DispatchNote)), GetType(ServerMonitor))
    Public Property CompleteJobs As ObservableCollection(Of DispatchNote)
        Get
            Return GetValue(CompleteJobsProperty)
        End Get
        Set(value As ObservableCollection(Of DispatchNote))
            SetValue(CompleteJobsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FailedJobsProperty As DependencyProperty =
       DependencyProperty.Register("FailedJobs", GetType(ObservableCollection(Of DispatchNote)), GetType(ServerMonitor))
    Public Property FailedJobs As ObservableCollection(Of DispatchNote)
        Get
            Return GetValue(FailedJobsProperty)
        End Get
        Set(value As ObservableCollection(Of DispatchNote))
            SetValue(FailedJobsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelFailedJobProperty As DependencyProperty =
   DependencyProperty.Register("SelFailedJob", GetType(DispatchNote), GetType(ServerMonitor))
    Public Property SelFailedJob As DispatchNote
        Get
            Return GetValue(SelFailedJobProperty)
        End Get
        Set(value As DispatchNote)
            SetValue(SelFailedJobProperty, value)
        End Set
    End Property

    '=============================================================================================================
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Drops the application's reference to this window once it is closing.
        ExtApp.thisApp.ServerMonitor = Nothing
    End Sub

    '=============================================================================================================
    Public Sub RefreshAll()
        DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder")
        ' All four lists are reset to empty first, so any early exit below leaves empty lists
        ' instead of the previous refresh's results.
        PendingJobs = New ObservableCollection(Of DispatchNote)
        InProcessJobs = New ObservableCollection(Of DispatchNote)
        CompleteJobs = New ObservableCollection(Of DispatchNote)
        FailedJobs = New ObservableCollection(Of DispatchNote)

        ' If no queue folder is configured, the method stops here and the lists stay empty.
        If String.IsNullOrEmpty(DispatchQueue) Then
            Exit Sub
        End If

        Dim folder As DirectoryInfo
        ' An invalid path makes the DirectoryInfo constructor throw. That case and a folder that
        ' does not exist are both treated silently, the same as having no folder.
        Try
            folder = New DirectoryInfo(DispatchQueue)
            If Not folder.Exists Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try

        ' One Try covers all four reads. If GetCompleteJobs throws, for example, Pending and
        ' InProcess keep their new contents, Complete and Failed stay empty, and a single message
        ' is shown.
        Try
            PendingJobs = New ObservableCollection(Of DispatchNote)(DispatchTools.GetPendingJobs(folder))
            InProcessJobs = New ObservableCollection(Of DispatchNote)(DispatchTools.GetInProcessJobs(folder))
            CompleteJobs = New ObservableCollection(Of DispatchNote)(DispatchTools.GetCompleteJobs(folder))
            FailedJobs = New ObservableCollection(Of DispatchNote)(DispatchTools.GetFailedJobs(folder))
        Catch ex As Exception
            MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    '=============================================================================================================
    Private Sub OpenFolder_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' A blank or missing path makes this call throw, and the error text is shown instead.
            Process.Start(DispatchQueue)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub DeletePending_Click(sender As Object, e As RoutedEventArgs)
        ' SelectedItems is untyped, so it is cast and copied into the List that
        ' DeleteDispatchNoteFiles takes. The refresh afterwards reloads every grid from disk.
        DeleteDispatchNoteFiles(dgPending.SelectedItems.Cast(Of DispatchNote).ToList)
        RefreshAll()
    End Sub

    Private Sub DeleteComplete_Click(sender As Object, e As RoutedEventArgs)
        DeleteDispatchNoteFiles(dgComplete.SelectedItems.Cast(Of DispatchNote).ToList)
        RefreshAll()
    End Sub

    Private Sub DeleteFailed_Click(sender As Object, e As RoutedEventArgs)
        DeleteDispatchNoteFiles(dgFailed.SelectedItems.Cast(Of DispatchNote).ToList)
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Each file is deleted on its own. A failure shows a message for that note and the loop goes
    ''' on, so three selected notes with one undeletable file produce one message and two deletions.
    ''' </summary>
    Public Sub DeleteDispatchNoteFiles(DispatchNotes As List(Of DispatchNote))
        For Each note As DispatchNote In DispatchNotes
            Try
                File.Delete(note.DispatchNoteFile.FullName)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        Next
    End Sub

    Private Sub RetryFailed_Click(sender As Object, e As RoutedEventArgs)
        RetryFailed()
    End Sub

    ''' <summary>
    ''' Each selected failed note's file is moved to the queue folder root under the same name. With
    ''' queue Q and file job1 the target is Q\job1. If that name already exists there, MoveTo throws
    ''' and only that note is reported.
    ''' </summary>
    Private Sub RetryFailed()
        ' The refresh runs only after the loop, so SelectedItems does not change while the files
        ' are being moved.
        For Each note As DispatchNote In dgFailed.SelectedItems
            Try
                note.DispatchNoteFile.MoveTo(DispatchQueue & "\" & note.DispatchNoteFile.Name)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
        Next
        RefreshAll()
    End Sub

    '=============================================================================================================
    Public ReadOnly Property DeleteCommand() As System.Windows.Input.ICommand
        Get
            ' Each read of this property builds a new RelayCommand that is tied to the two methods
            ' below.
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property
    Private Function DeleteCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Tab index decides which grid is checked: 0 is pending, 2 is complete and 3 is failed.
        ' Index 1, the in-process tab, never allows delete. The other tabs allow it only when that
        ' tab's grid has a selection.
        If tcJobs.SelectedIndex = 0 Then
            If dgPending.SelectedItems.Count > 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf tcJobs.SelectedIndex = 1 Then
            Return False
        ElseIf tcJobs.SelectedIndex = 2 Then
            If dgComplete.SelectedItems.Count > 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf tcJobs.SelectedIndex = 3 Then
            If dgFailed.SelectedItems.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Private Sub DeleteCommand_Execute()
        ' Index 1 and any other index delete nothing, but the refresh below still runs.
        If tcJobs.SelectedIndex = 0 Then
            DeleteDispatchNoteFiles(dgPending.SelectedItems.Cast(Of DispatchNote).ToList)
        ElseIf tcJobs.SelectedIndex = 2 Then
            DeleteDispatchNoteFiles(dgComplete.SelectedItems.Cast(Of DispatchNote).ToList)
        ElseIf tcJobs.SelectedIndex = 3 Then
            DeleteDispatchNoteFiles(dgFailed.SelectedItems.Cast(Of DispatchNote).ToList)
        End If
        RefreshAll()
    End Sub

    '=============================================================================================================
    Public ReadOnly Property RetryCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf RetryCommand_Execute, AddressOf RetryCommand_CanExecute)
        End Get
    End Property
    Private Function RetryCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Retry is allowed only on tab index 3, and only when at least one failed row is selected.
        If tcJobs.SelectedIndex = 3 Then
            If dgFailed.SelectedItems.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Private Sub RetryCommand_Execute()
        RetryFailed()
    End Sub

    '=============================================================================================================
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me

    End Sub
End Class
End Namespace
