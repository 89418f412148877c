' Code-behind for a control that edits the rule of an exterior-opening auto-dimension condition.
' The rule-builder command opens a RuleBuilder dialog seeded with the condition's current rule and
' the option groups of the host EditExtOpeningAutoDim window's lspecFile. RefreshLabels queues a
' label refresh on the condition's owner through its external event, and only when the host window
' is not shown modally.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Public Class ExtOpeningAutoDimCtrl
    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub
    Private Sub RefreshLabels(cond As ExtOpeningAutoDimCond)
        If Not TryCast(Window.GetWindow(Me), EditExtOpeningAutoDim).IsModalDialog Then
            cond.ExtOpeningAutoDim.m_Handler.cond = Nothing
            cond.ExtOpeningAutoDim.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels
            cond.ExtOpeningAutoDim.m_ExEvent.Raise()
        End If
    End Sub

    Public ReadOnly Property RuleBuilderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub RuleBuilderCommand_Execute(cond As ExtOpeningAutoDimCond)

        Dim lspecFile = TryCast(Window.GetWindow(Me), EditExtOpeningAutoDim).lspecFile
        Dim win As New RuleBuilder(lspecFile)
        win.Rule = New OptRule(lspecFile, cond.Rule)
        win.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        ' Only a True dialog result writes the rebuilt rule string back, so cancelling keeps the
        ' old rule; focus returns to tbRule either way.
        If win.ShowDialog Then
            cond.Rule = win.Rule.GetRuleString
        End If

        tbRule.Focus()

    End Sub

    Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
