Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models

Namespace Views

    ''' <summary>
    ''' Builds an option rule from the codes of the option groups and AND, OR, NOT and parentheses.
    ''' OK keeps the window open while OptRule.ValidRule finds an invalid part.
    ''' </summary>
    Public Class RuleBuilder
        Private ReadOnly lspecFile As String
        ''' <summary>
        ''' This changes only through the Rule setter or after a rule passes OK. Closing the dialog
        ''' any other way leaves the rule it was given.
        ''' </summary>
        Private _rule As OptRule
        Private _optGroups As ObservableCollection(Of OptGroup)

        Public Sub New(lspecFile As String)
            InitializeComponent()
            Me.lspecFile = lspecFile
        End Sub

        Public Property Rule As OptRule
            Get
                Return _rule
            End Get
            Set(value As OptRule)
                _rule = value
                ' The setter shows the rule's text in the editor; Nothing clears the editor.
                tbRule.Text = If(value Is Nothing, "", value.GetRuleString)
            End Set
        End Property

        Public Property OptGroups As ObservableCollection(Of OptGroup)
            Get
                Return _optGroups
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                _optGroups = value
                ' The tree shows whatever collection is assigned here.
                tvOptions.ItemsSource = value
            End Set
        End Property

        ''' <summary>
        ''' Inserts the text as a separate word at the caret.
        ''' </summary>
        Private Sub AddPart(text As String)
            ' Trace: for text "A AND" with the caret at 5, before becomes "A AND " and after
            ' becomes "". Adding "B" then gives "A AND B" with the caret at 7.
            Dim i As Integer = tbRule.CaretIndex
            Dim before As String = tbRule.Text.Substring(0, i).TrimEnd
            Dim after As String = tbRule.Text.Substring(i).TrimStart
            If before <> "" Then before &= " "
            tbRule.Text = before & text & If(after = "", "", " " & after)
            ' The caret lands just after the inserted word, so repeated clicks insert words in
            ' click order.
            tbRule.CaretIndex = before.Length + text.Length
            tbRule.Focus()
        End Sub

        Private Sub Part_Click(sender As Object, e As RoutedEventArgs)
            ' The button's caption is the inserted word, so the operator and parenthesis buttons
            ' must carry captions in rule syntax.
            AddPart(CType(sender, Button).Content.ToString)
        End Sub

        Private Sub InsertCode_Click(sender As Object, e As RoutedEventArgs)
            InsertSelectedCode()
        End Sub

        Private Sub tvOptions_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            InsertSelectedCode()
        End Sub

        Private Sub InsertSelectedCode()
            Dim item = tvOptions.SelectedItem
            ' An option inserts its code and a group inserts the group code. Any other tree item,
            ' or no selection, inserts nothing.
            If TypeOf item Is OptSel Then
                AddPart(CType(item, OptSel).Code)
            ElseIf TypeOf item Is OptGroup Then
                AddPart(CType(item, OptGroup).Code)
            End If
        End Sub

        Private Sub Clear_Click(sender As Object, e As RoutedEventArgs)
            tbRule.Clear()
            tbError.Text = ""
        End Sub

        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            ' The text is parsed into a new rule. ValidRule returns the part it rejects, or
            ' Nothing when the rule is valid.
            Dim r As New OptRule(lspecFile, tbRule.Text)
            Dim rp As RulePart = r.ValidRule(lspecFile)
            If rp IsNot Nothing Then
                ' The window stays open with the error shown, and _rule is left unchanged.
                tbError.Text = "Rule error near ' " & rp.DisplayText & " '"
                Exit Sub
            End If
            _rule = r
            DialogResult = True
        End Sub
    End Class

End Namespace
