' Supports the text option condition editor by pre-filling the replacement text from the selected
' text notes and opening the rule builder for a condition's rule. Both rely on the DataContext or
' command parameter being a TextOptCond whose TextOpt carries the notes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Autodesk.Revit.DB

Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports LotSpec.Common.LotSpecXml


Namespace Views
Public Class TextOptCtrl
    ''' <summary>
    ''' When ReplaceText is on and no text is set, fills in the trimmed note text only if every note
    ''' in TextOpt.Elems has the same trimmed text. With notes "Hall " and "Hall" it becomes "Hall";
    ''' with "Hall" and "Bed" it stays empty. When ReplaceText is off, the text is cleared. Elems(0)
    ''' is read first, so TextOpt.Elems must not be empty.
    ''' </summary>
    Private Sub ReplaceText_Checked(sender As Object, e As RoutedEventArgs)
        If Me.DataContext Is Nothing Then Exit Sub

        Dim cond As Models.TextOptCond = Me.DataContext
        If cond.ReplaceText Then
            If String.IsNullOrEmpty(cond.Text) Then
                Dim firstNote As TextNote = TryCast(cond.TextOpt.Elems(0), TextNote)
                Dim text As String = firstNote.Text.Trim
                For Each note As TextNote In cond.TextOpt.Elems
                    If note.Text.Trim <> text Then
                        cond.Text = ""
                        Exit Sub
                    End If
                Next
                cond.Text = text
            End If
        Else
            cond.Text = ""
        End If
    End Sub

    ReadOnly Property RuleBuilderCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The rules file path comes only from an EditTextOpt host; cancelling the builder leaves
    ''' cond.Rule as it was.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(ByVal cond As Models.TextOptCond)
        Dim editWin As EditTextOpt = TryCast(Window.GetWindow(Me), EditTextOpt)
        Dim lspecFile As String = editWin.lspecFile

        Dim win As New RuleBuilder(lspecFile)
        win.Rule = New OptRule(lspecFile, cond.Rule)
        win.OptGroups = GetOptGroups(lspecFile, Nothing, Nothing, True)
        If win.ShowDialog = True Then
            cond.Rule = win.Rule.GetRuleString
        End If
        tbRule.Focus()
    End Sub


End Class
End Namespace
