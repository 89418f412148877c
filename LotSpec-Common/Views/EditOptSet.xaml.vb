Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models

Namespace Views

    ''' <summary>
    ''' Edits tmpOptSet: its code, name and description, and its selections ticked in OptGroups.
    ''' The caller writes it to the spec file when ShowDialog returns True.
    ''' </summary>
    Public Class EditOptSet

        Public Property lspecFile As String
        ''' <summary>The set being edited, or a new empty set; its code may be kept.</summary>
        Public Property OriginalOptSet As OptSet

        Public Shared ReadOnly tmpOptSetProperty As DependencyProperty =
            DependencyProperty.Register("tmpOptSet", GetType(OptSet), GetType(EditOptSet))
        Public Property tmpOptSet As OptSet
            Get
                Return CType(GetValue(tmpOptSetProperty), OptSet)
            End Get
            Set(value As OptSet)
                SetValue(tmpOptSetProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
            DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptSet))
        Public Property OptGroups As ObservableCollection(Of OptGroup)
            Get
                Return CType(GetValue(OptGroupsProperty), ObservableCollection(Of OptGroup))
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property

        Public Sub New()
            InitializeComponent()
            DataContext = Me
        End Sub

        Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
            ' Each tick only re-evaluates the groups' selection state. Nothing is copied into
            ' tmpOptSet until OK.
            EvalSelections.EvalOptions(sender, OptGroups, False)
        End Sub

        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            ' A Nothing code becomes "", and spaces are trimmed before both checks and before
            ' saving.
            Dim code As String = If(tmpOptSet.Code, "").Trim
            If code = "" Then
                tbError.Text = "Enter a code."
                Exit Sub
            End If
            ' With no original set, ownCode is "", which never equals the non-empty code, so the
            ' duplicate check always runs.
            Dim ownCode As String = If(OriginalOptSet?.Code, "")
            ' Keeping the set's own code, ignoring case, skips the lookup, so renaming "a1" to
            ' "A1" passes. Any other code must not match a set already in the spec file.
            If Not code.Equals(ownCode, StringComparison.OrdinalIgnoreCase) AndAlso
                    LotSpecXml.GetOptSets(lspecFile).Any(Function(os) code.Equals(os.Code, StringComparison.OrdinalIgnoreCase)) Then
                tbError.Text = "Option set '" & code & "' already exists."
                Exit Sub
            End If
            tmpOptSet.Code = code
            ' The selections are replaced by the ticked options of all groups. Both these and the
            ' trimmed code are written only after the checks pass.
            tmpOptSet.OptSels = New ObservableCollection(Of OptSel)(OptGroups.SelectMany(Function(g) g.GetSelOpts))
            DialogResult = True
        End Sub
    End Class

End Namespace
