' Edits the front, back, left and right overall-dimension settings of the AutoDimSpacing object
' held in DataContext. Each side has a hide flag and a rule string. Turning a flag off clears that
' side's rule. A builder button opens a modal rule dialog seeded with the current rule and writes
' its result back. Every handler casts DataContext directly, so the control must be bound to an
' AutoDimSpacing before any handler runs.
Imports LotSpec.Revit
Imports System.Windows
Imports System.Windows.Controls
Imports LotSpec.Revit.Models

Namespace Global.LotSpec.Revit.Views
Partial Public Class AutoDimCtrl
    Inherits UserControl

    ''' <summary>
    ''' Selecting all text on focus lets typed input replace the old value instead of being inserted
    ''' into it.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    ''' <summary>
    ''' The flag is read after the click, so unchecking drops the side's rule, while checking leaves
    ''' any existing rule untouched.
    ''' </summary>
    Private Sub HideFrontOverall_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        If Not aspacing.HideFrontOverall Then
            aspacing.HideFrontOverallRule = ""
        End If
    End Sub

    Private Sub HideBackOverall_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        If Not aspacing.HideBackOverall Then
            aspacing.HideBackOverallRule = ""
        End If
    End Sub

    Private Sub HideLeftOverall_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        If Not aspacing.HideLeftOverall Then
            aspacing.HideLeftOverallRule = ""
        End If
    End Sub

    Private Sub HideRightOverall_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        If Not aspacing.HideRightOverall Then
            aspacing.HideRightOverallRule = ""
        End If
    End Sub

    ''' <summary>
    ''' The built rule replaces the stored one, then focus returns to this side's rule box.
    ''' </summary>
    Private Sub HideFrontOverallRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        aspacing.HideFrontOverallRule = RuleBuilder(aspacing.lspecfile, aspacing.HideFrontOverallRule)
        tbHideFrontOverallRule.Focus()
    End Sub

    Private Sub HideBackOverallRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        aspacing.HideBackOverallRule = RuleBuilder(aspacing.lspecfile, aspacing.HideBackOverallRule)
        tbHideBackOverallRule.Focus()
    End Sub

    Private Sub HideLeftOverallRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        aspacing.HideLeftOverallRule = RuleBuilder(aspacing.lspecfile, aspacing.HideLeftOverallRule)
        tbHideLeftOverallRule.Focus()
    End Sub

    Private Sub HideRightOverallRuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        Dim aspacing = DirectCast(Me.DataContext, AutoDimSpacing)
        aspacing.HideRightOverallRule = RuleBuilder(aspacing.lspecfile, aspacing.HideRightOverallRule)
        tbHideRightOverallRule.Focus()
    End Sub

    ''' <summary>
    ''' Returns the dialog's rule string only when ShowDialog is true; otherwise the original rule
    ''' comes back unchanged, so callers can assign the result unconditionally.
    ''' </summary>
    Private Function RuleBuilder(lspecfile As String, rule As String) As String
        Dim dlg As New LotSpec.Common.Views.RuleBuilder(lspecfile)
        dlg.Rule = New Common.Models.OptRule(lspecfile, rule)
        ' Option groups come from the same spec file the rule was parsed against.
        dlg.OptGroups = Common.LotSpecXml.GetOptGroups(lspecfile, Nothing, Nothing, True)
        If dlg.ShowDialog() Then
            Return dlg.Rule.GetRuleString
        End If
        Return rule
    End Function

End Class
End Namespace
