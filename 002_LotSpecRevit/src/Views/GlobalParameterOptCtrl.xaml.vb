' Code-behind for a control that edits a condition's rule string through the shared rule builder
' dialog, exposed as RuleBuilderCommand. The command takes the lspec file path from the window
' that hosts the control, so the control only works inside an EditGlobalParameterOpt window.
Imports QuaveVex.Revit.XRAY
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Views
Public Class GlobalParameterOptCtrl
    Public ReadOnly Property RuleBuilderCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub RuleBuilderCommand_Execute(cond As GlobalParameterOptCond)
        Dim lspecFile As String = TryCast(System.Windows.Window.GetWindow(Me), EditGlobalParameterOpt).lspecFile
        Dim rb As New LotSpec.Common.Views.RuleBuilder(lspecFile)
        rb.Rule = New OptRule(lspecFile, cond.Rule)
        rb.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If rb.ShowDialog Then
            ' The rule is written back only when the dialog is accepted; a cancelled dialog leaves
            ' cond.Rule unchanged, and focus returns to tbRule either way.
            cond.Rule = rb.Rule.GetRuleString
        End If
        tbRule.Focus()
    End Sub
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class

End Namespace
