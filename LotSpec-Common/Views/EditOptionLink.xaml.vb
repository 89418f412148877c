Imports System.IO
Imports LotSpec.Common.Models

''' <summary>
''' Edits the option groups and options of a linked option file, directly in that file. A renamed
''' code is also renamed in the option sets and rules of the spec file that links it.
''' </summary>
Public Class EditOptionLink
    Private ReadOnly linkFile As String
    Private ReadOnly lspecFile As String

    ''' <summary>
    ''' linkFilePath is resolved from the spec file's folder, as the spec file's links are.
    ''' </summary>
    Public Sub New(linkFilePath As String, lspecFile As String)
        InitializeComponent()
        Me.lspecFile = lspecFile
        linkFile = Path.Combine(Path.GetDirectoryName(lspecFile), linkFilePath)
        tbFile.Text = linkFile
        Refresh()
    End Sub

    Private Sub Refresh()
        tvOptions.ItemsSource = LotSpecXml.GetOptGroups(linkFile, Nothing, Nothing, False)
    End Sub

    Private Sub AddGroup_Click(sender As Object, e As RoutedEventArgs)
        EditOptionTools.AddOptGroup(linkFile)
        Refresh()
    End Sub

    Private Sub AddOption_Click(sender As Object, e As RoutedEventArgs)
        Dim item = tvOptions.SelectedItem
        If TypeOf item Is OptSel Then item = CType(item, OptSel).OptGroup
        EditOptionTools.AddOptSel(item, linkFile)
        Refresh()
    End Sub

    Private Sub Edit_Click(sender As Object, e As RoutedEventArgs)
        Dim item = tvOptions.SelectedItem
        If TypeOf item Is OptGroup Then
            Dim grp As OptGroup = item
            Dim edited = EditOptionTools.EditOptGroup(grp, linkFile)
            If Not String.Equals(grp.Code, edited.Code, StringComparison.OrdinalIgnoreCase) Then
                LotSpecXml.FindReplaceOptSelRules(lspecFile, New OptSel(grp.Code, ""), New OptSel(edited.Code, ""))
            End If
        ElseIf TypeOf item Is OptSel Then
            Dim sel As OptSel = item
            Dim edited = EditOptionTools.EditOptSel(sel, linkFile)
            If Not String.Equals(sel.Code, edited.Code, StringComparison.OrdinalIgnoreCase) Then
                LotSpecXml.FindReplaceOptSet(lspecFile, sel, edited)
                LotSpecXml.FindReplaceOptSelRules(lspecFile, sel, edited)
            End If
        Else
            Exit Sub
        End If
        Refresh()
    End Sub

    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs)
        Dim item = tvOptions.SelectedItem
        If TypeOf item Is OptGroup Then
            EditOptionTools.DelOptGroup(item, linkFile)
        ElseIf TypeOf item Is OptSel Then
            EditOptionTools.DelOptSel(item, linkFile)
        End If
        Refresh()
    End Sub
End Class
