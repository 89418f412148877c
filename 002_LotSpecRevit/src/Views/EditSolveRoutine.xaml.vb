Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB.Macros
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB

Namespace Views
Partial Public Class EditSolveRoutine
    Inherits Window
    ''' <summary>
    ''' Edits a solve routine through the tmpSolveRoutine object. Its RoutinePath points at a Dynamo
    ''' .dyn file and is stored either absolute or relative to the lotspec file. The rule is edited
    ''' with the rule builder. The constructor fills lists of Revit macros from the application and
    ''' from the given document before setting DataContext. Ok normalises the rule through OptRule
    ''' and closes with DialogResult True. The Ok command's CanExecute checks the path and the rule
    ''' and puts the reason in ErrorMessage. lspecFile and tmpSolveRoutine are read but never
    ''' assigned here, so they must be set before use.
    ''' </summary>
    Public lspecFile As String
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditSolveRoutine))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OriginalSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("OriginalSolveRoutine", GetType(RevitSolveRoutine), GetType(EditSolveRoutine))
    Public Property OriginalSolveRoutine As RevitSolveRoutine
        Get
            Return GetValue(OriginalSolveRoutineProperty)
        End Get
        Set(value As RevitSolveRoutine)
            SetValue(OriginalSolveRoutineProperty, value)
        End Set
    End Property
    Public Shared ReadOnly tmpSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("tmpSolveRoutine", GetType(RevitSolveRoutine), GetType(EditSolveRoutine))
    Public Property tmpSolveRoutine As RevitSolveRoutine
        Get
            Return GetValue(tmpSolveRoutineProperty)
        End Get
        Set(value As RevitSolveRoutine)
            SetValue(tmpSolveRoutineProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Each entry has the form "ModuleName/MacroName", with one entry per macro in every
    ''' application-level module. DocumentMacros uses the same form for the constructor's document.
    ''' </summary>
    Public Shared ReadOnly ApplicationMacrosProperty As DependencyProperty = DependencyProperty.Register("ApplicationMacros", GetType(ObservableCollection(Of String)), GetType(EditSolveRoutine))
    Public Property ApplicationMacros As ObservableCollection(Of String)
        Get
            Return GetValue(ApplicationMacrosProperty)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(ApplicationMacrosProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DocumentMacrosProperty As DependencyProperty = DependencyProperty.Register("DocumentMacros", GetType(ObservableCollection(Of String)), GetType(EditSolveRoutine))
    Public Property DocumentMacros As ObservableCollection(Of String)
        Get
            Return GetValue(DocumentMacrosProperty)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(DocumentMacrosProperty, value)
        End Set
    End Property


    Private Sub FilePath_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New Forms.OpenFileDialog
        f.Filter = "Dynamo files (*.dyn)|*.dyn"
        ' The picked path is stored relative to the lotspec file when IsRelativePath is already
        ' true, and absolute otherwise. The flag therefore decides the stored form at the moment
        ' of picking.
        If f.ShowDialog = Forms.DialogResult.OK Then
            Dim fi As New FileInfo(lspecFile)
            If tmpSolveRoutine.IsRelativePath Then
                tmpSolveRoutine.RoutinePath = Common.Tools.GetRelativePath(f.FileName, lspecFile)
            Else
                tmpSolveRoutine.RoutinePath = f.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' The rule is written back only when the builder returns True, so cancelling keeps the
    ''' existing rule.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim rb As New Common.Views.RuleBuilder(lspecFile)
        rb.Rule = New OptRule(lspecFile, tmpSolveRoutine.Rule)
        rb.OptGroups = Common.LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        If rb.ShowDialog Then
            tmpSolveRoutine.Rule = rb.Rule.GetRuleString
        End If
    End Sub
    Private Sub Ok()
        Dim r As New OptRule(lspecFile, tmpSolveRoutine.Rule)
        ' Parsing the rule and writing it back makes the stored rule the normalised text from
        ' GetRuleString.
        tmpSolveRoutine.Rule = r.GetRuleString
        Me.DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Converts the stored path to match the current IsRelativePath value. When false, the path is
    ''' combined with the lotspec file's directory and then normalised. For example, lotspec
    ''' C:\Lots\spec.xml with "..\dyn\solve.dyn" gives C:\Lots\..\dyn\solve.dyn, which becomes
    ''' C:\dyn\solve.dyn. A path that is already absolute passes through Path.Combine unchanged.
    ''' </summary>
    Private Sub Relative_Click(sender As Object, e As RoutedEventArgs)
        Dim fi As New FileInfo(lspecFile)
        If tmpSolveRoutine.IsRelativePath Then
            tmpSolveRoutine.RoutinePath = Common.Tools.GetRelativePath(tmpSolveRoutine.RoutinePath, lspecFile)
        Else
            tmpSolveRoutine.RoutinePath = Path.GetFullPath(Path.Combine(fi.Directory.FullName, tmpSolveRoutine.RoutinePath))
        End If
    End Sub
    ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' An empty path is reported before the rule is checked. The file's existence is not checked
    ''' here.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        If String.IsNullOrEmpty(tmpSolveRoutine.RoutinePath) Then
            ErrorMessage = "Routine Path cannot be empty."
            Return False
        End If

        Dim r As New OptRule(lspecFile, tmpSolveRoutine.Rule)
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
    ''' Closing without setting DialogResult makes ShowDialog return False.
    ''' </summary>
    Private Sub CancelCommand_Execute(sel As OptSel)
        Me.Close()
    End Sub
    Sub New(doc As Document)
        InitializeComponent()
        ErrorMessage = ""
        ' Both collections are created before any macros are added, so the bindings always see a
        ' list, even if Revit reports no macros.
        ApplicationMacros = New ObservableCollection(Of String)
        DocumentMacros = New ObservableCollection(Of String)

        ' The manager obtained from doc.Application lists application-wide modules. The one
        ' obtained from doc itself, below, lists macros stored in that document.
        Dim mm As MacroManager = MacroManager.GetMacroManager(doc.Application)
        For Each mdl As MacroModule In mm
            For Each m In mdl
                ApplicationMacros.Add(mdl.Name & "/" & m.Name)
            Next
        Next
        mm = MacroManager.GetMacroManager(doc)
        For Each mdl As MacroModule In mm
            For Each m In mdl
                DocumentMacros.Add(mdl.Name & "/" & m.Name)
            Next
        Next

        DataContext = Me
    End Sub
End Class
End Namespace
