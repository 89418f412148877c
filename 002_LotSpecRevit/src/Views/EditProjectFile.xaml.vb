Imports System.IO
Imports System.Windows
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Windows.Input
Imports System.Windows.Controls

Namespace Views
Partial Public Class EditProjectFile
    Inherits Window
    ''' <summary>
    ''' Edits a project-file entry through the tmpProjectFile object. The file picker accepts an
    ''' .rvt only from the lotspec file's own folder and stores only its base name. The rule builder
    ''' edits the rule string, and Ok normalises that rule before closing with DialogResult True.
    ''' The Ok command's CanExecute also acts as validation and writes the reason into ErrorMessage.
    ''' lspecFile and tmpProjectFile are read but never assigned in this class, so they must be set
    ''' before any handler runs.
    ''' </summary>
    Public lspecFile As String
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditProjectFile))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OriginalProjectFileProperty As DependencyProperty = DependencyProperty.Register("OriginalProjectFile", GetType(ProjectFile), GetType(EditProjectFile))
    Public Property OriginalProjectFile As ProjectFile
        Get
            Return GetValue(OriginalProjectFileProperty)
        End Get
        Set(value As ProjectFile)
            SetValue(OriginalProjectFileProperty, value)
        End Set
    End Property
    Public Shared ReadOnly tmpProjectFileProperty As DependencyProperty = DependencyProperty.Register("tmpProjectFile", GetType(ProjectFile), GetType(EditProjectFile))
    Public Property tmpProjectFile As ProjectFile
        Get
            Return GetValue(tmpProjectFileProperty)
        End Get
        Set(value As ProjectFile)
            SetValue(tmpProjectFileProperty, value)
        End Set
    End Property

    Private Sub FileName_Click(sender As Object, e As RoutedEventArgs)
        Dim fi As New FileInfo(lspecFile)
        Dim f As New Forms.OpenFileDialog
        f.Filter = "Project Files (*.rvt)|*.rvt"
        ' The dialog opens in the folder that holds the lotspec file, which is the only folder the
        ' check below accepts.
        f.InitialDirectory = fi.DirectoryName
        If f.ShowDialog = Forms.DialogResult.OK Then
            Dim rvtFi As New FileInfo(f.FileName)
            ' The folders are compared case-insensitively, so "C:\Lots" matches "c:\lots". A file
            ' in a subfolder of that directory still fails the check.
            If rvtFi.DirectoryName.ToLower = fi.DirectoryName.ToLower Then
                ' Only the base name is kept, so "Plan A.rvt" is stored as "Plan A".
                tmpProjectFile.FileName = Path.GetFileNameWithoutExtension(f.FileName)
            Else
                MessageBox.Show("Project files must be in same direcotry as lotspec.xml file.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
                ' Clearing the name makes OkCommand_CanExecute fail, so OK stays disabled until a
                ' valid file is chosen.
                tmpProjectFile.FileName = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' The builder is seeded with an OptRule parsed from the current rule string and with option
    ''' groups read from the lotspec file. The rule is written back only when the builder returns
    ''' True, so cancelling leaves the rule as it was.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim rb As New Common.Views.RuleBuilder(lspecFile)
        rb.Rule = New OptRule(lspecFile, tmpProjectFile.Rule)
        rb.OptGroups = Common.LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)


        If rb.ShowDialog Then
            tmpProjectFile.Rule = rb.Rule.GetRuleString
        End If
    End Sub
    Private Sub Ok()
        ' Parsing the rule and writing it back stores whatever GetRuleString produces from the
        ' parsed form, not the raw typed text.
        Dim r As New OptRule(lspecFile, tmpProjectFile.Rule)
        tmpProjectFile.Rule = r.GetRuleString
        Me.DialogResult = True
        Me.Close()
    End Sub
    ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The checks run in order: an empty FileName is reported first, then the rule. ValidRule
    ''' returns the offending RulePart, or Nothing when the rule is valid. ErrorMessage is cleared
    ''' only when both checks pass.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        If String.IsNullOrEmpty(tmpProjectFile.FileName) Then
            ErrorMessage = "File Name cannot be empty."
            Return False
        End If

        Dim r As New OptRule(lspecFile, tmpProjectFile.Rule)
        Dim p As RulePart = r.ValidRule(lspecFile)
        If p IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & p.DisplayText & " '"
            Return False
        End If
        ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute(sel As OptSel)
        Ok()
    End Sub
    ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closing without setting DialogResult makes ShowDialog return False to the caller.
    ''' </summary>
    Private Sub CancelCommand_Execute(sel As OptSel)
        Me.Close()
    End Sub
    Sub New()
        InitializeComponent()
        ' ErrorMessage starts empty so the bound message area shows nothing until validation runs.
        ErrorMessage = ""
        DataContext = Me
    End Sub
End Class
End Namespace
