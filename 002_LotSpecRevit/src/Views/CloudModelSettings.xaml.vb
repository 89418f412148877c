' A WPF dialog that collects a workspace folder and a project folder stored relative to it. The
' window is its own DataContext, so the XAML binds straight to its dependency properties and its
' two commands. The folder-browser handlers fill WorkspaceLocation and ProjectFolder. OkCommand is
' enabled only while validation passes, and that validation also writes the reason into
' ErrorMessage. OK and Cancel set DialogResult and close the window.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports LotSpec.Revit.Helpers

Namespace Views
Public Class CloudModelSettings
    Inherits Window
    ''' <summary>
    ''' These are dependency properties, not plain fields, so bound controls are notified when the
    ''' handlers or the validation change them.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(CloudModelSettings))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WorkspaceLocationProperty As DependencyProperty = DependencyProperty.Register("WorkspaceLocation", GetType(String), GetType(CloudModelSettings))
    Public Property WorkspaceLocation As String
        Get
            Return GetValue(WorkspaceLocationProperty)
        End Get
        Set(value As String)
            SetValue(WorkspaceLocationProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProjectFolderProperty As DependencyProperty = DependencyProperty.Register("ProjectFolder", GetType(String), GetType(CloudModelSettings))
    Public Property ProjectFolder As String
        Get
            Return GetValue(ProjectFolderProperty)
        End Get
        Set(value As String)
            SetValue(ProjectFolderProperty, value)
        End Set
    End Property

    Private Sub WorkspaceLocation_Click(sender As Object, e As RoutedEventArgs)
        Dim fbd As New FolderBrowserDialog

        Try
            ' The dialog is only shown here, so a cancelled browse leaves WorkspaceLocation
            ' unchanged.
            If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                WorkspaceLocation = fbd.SelectedPath
            End If
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ProjectFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim fbd As New FolderBrowserDialog

        Try
            ' GetFullPath resolves the joined string; an empty or invalid combination throws
            ' before the browser opens, and the Catch reports it.
            fbd.SelectedPath = IO.Path.GetFullPath(WorkspaceLocation & ProjectFolder)
            If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' A backslash is appended to the base so the path is computed from inside the
                ' workspace directory. Validation then expects the stored value to start with
                ' ".\".
                ProjectFolder = Common.Tools.GetRelativePath(fbd.SelectedPath, WorkspaceLocation & "\")
            End If
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each read creates a new RelayCommand, and its CanExecute reruns the full validation.
    ''' </summary>
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, with the message left in
    ''' ErrorMessage. For example, "Proj" is rejected by the prefix check. A one-character value
    ''' skips that check and goes straight to the existence test.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        Try
            If String.IsNullOrEmpty(WorkspaceLocation) OrElse String.IsNullOrEmpty(ProjectFolder) Then
                ErrorMessage = "Workspace Location and Project Folder must be set."
                Return False
            End If

            Dim workspaceDirectory As New IO.DirectoryInfo(WorkspaceLocation)
            If Not workspaceDirectory.Exists Then
                ErrorMessage = "Workspace Location '" & workspaceDirectory.FullName & "' does not exist."
                Return False
            End If

            If ProjectFolder.Length >= 2 AndAlso ProjectFolder.Substring(0, 2) <> ".\" Then
                ErrorMessage = "Project folder must begin with '.\' and be a subdirectory of workspace location."
                Return False
            End If

            Dim projectDirectory As New IO.DirectoryInfo(IO.Path.GetFullPath(WorkspaceLocation & ProjectFolder))
            If Not projectDirectory.Exists Then
                ErrorMessage = "Project folder '" & projectDirectory.FullName & "' does not exist."
                Return False
            End If

            ' Clearing the message on success removes any earlier error from the bound display.
            ErrorMessage = ""
            Return True
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Sub OkCommand_Execute()
        ' Setting DialogResult requires the window to have been opened with ShowDialog, and it is
        ' what the caller of ShowDialog receives.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Cancel is always available, even while the entries are invalid.
    ''' </summary>
    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute()
        Me.DialogResult = False
        Me.Close()
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Binding to itself lets the XAML reach ErrorMessage, the paths and both commands without
        ' a separate view model.
        Me.DataContext = Me
    End Sub
End Class
End Namespace
