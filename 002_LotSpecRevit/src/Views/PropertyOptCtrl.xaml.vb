' Backs the rule field of a property option condition: it opens the rule builder for the condition
' passed as the command parameter and writes the built rule string back into it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports LotSpec.Common.LotSpecXml


Namespace Views
Public Class PropertyOptCtrl

    ReadOnly Property RuleBuilderCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The rules file path comes from whichever host window holds the control, EditPropertyOpt or
    ''' EditBatchPropertyOpt; in any other window it stays an empty string. Cancelling the builder
    ''' leaves cond.Rule unchanged, and focus returns to tbRule either way.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(ByVal cond As Models.PropertyOptCond)
        Dim lspecFile As String = ""
        If TypeOf (Window.GetWindow(Me)) Is EditPropertyOpt Then
            lspecFile = TryCast(Window.GetWindow(Me), EditPropertyOpt).lspecFile
        ElseIf TypeOf (Window.GetWindow(Me)) Is EditBatchPropertyOpt Then
            lspecFile = TryCast(Window.GetWindow(Me), EditBatchPropertyOpt).lspecFile
        End If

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
