Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models

Public Module EvalSelections

    ''' <summary>
    ''' Brings the option tree up to date after a checkbox click: a clicked group passes its state
    ''' to its selections, and every group is then checked when any of its selections is. sender
    ''' is the clicked control (its DataContext is the group or selection), or Nothing.
    ''' </summary>
    Public Sub EvalOptions(sender As Object, groups As ObservableCollection(Of OptGroup), mirror As Boolean)
        If groups Is Nothing Then Exit Sub
        Dim clicked As Object = Nothing
        If sender IsNot Nothing Then
            Try
                clicked = sender.DataContext
            Catch ex As MissingMemberException
            End Try
        End If
        If TypeOf clicked Is OptGroup Then
            Dim grp As OptGroup = clicked
            grp.SelAllOpts(grp.IsSelected)
        End If
        For Each grp In groups
            grp.IsSelected = grp.OptSels.Any(Function(os) os.IsSelected)
        Next
    End Sub

    ''' <summary>
    ''' Selects in the groups the selections saved in the user file (LotSpecXml.SaveUserOptSels).
    ''' </summary>
    Public Sub LoadUserOptSels(userFile As String, groups As ObservableCollection(Of OptGroup))
        Dim codes As New HashSet(Of String)(LotSpecXml.GetUserOptSels(userFile), StringComparer.OrdinalIgnoreCase)
        For Each grp In groups
            For Each os In grp.OptSels
                os.IsSelected = codes.Contains(os.Code)
            Next
            grp.IsSelected = grp.OptSels.Any(Function(os) os.IsSelected)
        Next
    End Sub

End Module
