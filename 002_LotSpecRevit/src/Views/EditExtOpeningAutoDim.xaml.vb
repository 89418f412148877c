' Provides a WPF window for editing the exterior opening auto-dimension conditions held in
' EditOpt, which are checked against the baseline in OriginalOpt. It runs either as a modal
' dialog, where Save and Close only set DialogResult, or modeless. In modeless use, each Revit
' action is sent by setting EditOpt.m_Handler.request and then raising EditOpt.m_ExEvent.
' WaitingForRevit is set before a request that expects a reply, and closing is blocked while it
' stays true. SaveCommand_CanExecute both enables Save and writes IsDirty, IsValid and
' ErrorMessage, and SaveAndClose later reads these values.
Imports System.Windows

Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports System.ComponentModel

Namespace Views

    Public Class EditExtOpeningAutoDim

        ''' <summary>
        ''' Passed to every Common.Models.OptRule built here, both for validating and for rewriting
        ''' each condition's rule.
        ''' </summary>
        Public lspecFile As String
        ''' <summary>
        ''' Stays true until SaveAndClose runs. Window_Closing intercepts any modeless close that
        ''' has not yet gone through SaveAndClose, and once this is false a later Close is let
        ''' through.
        ''' </summary>
        Public RedXClose As Boolean = True
        ''' <summary>
        ''' IsDirty and IsValid are written only by SaveCommand_CanExecute, and SaveAndClose offers
        ''' to save only when both are true.
        ''' </summary>
        Public IsDirty As Boolean = False
        Public IsValid As Boolean = False
        ''' <summary>
        ''' Baseline that SaveCommand_CanExecute compares against to decide whether anything
        ''' changed. The constructor only gives it a new default instance.
        ''' </summary>
        Public OriginalOpt As ExtOpeningAutoDim

#Region " Dependency Properties "

        Public Property IsModalDialog As Boolean
            Get
                Return GetValue(IsModalDialogProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsModalDialogProperty, value)
            End Set
        End Property
        Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
            DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditExtOpeningAutoDim))

        ''' <summary>
        ''' True while a request raised to Revit is outstanding. Window_Closing and
        ''' CloseCommand_Execute refuse to close while it is set.
        ''' </summary>
        Public Property WaitingForRevit As Boolean
            Get
                Return GetValue(WaitingForRevitProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WaitingForRevitProperty, value)
            End Set
        End Property
        Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
            DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditExtOpeningAutoDim))

        ''' <summary>
        ''' Holds the first validation failure found by SaveCommand_CanExecute, or an empty string
        ''' when the edits are valid or unchanged.
        ''' </summary>
        Public Property ErrorMessage As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditExtOpeningAutoDim))

        Public Property SelElemCount As Integer
            Get
                Return GetValue(SelElemCountProperty)
            End Get
            Set(ByVal value As Integer)
                SetValue(SelElemCountProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelElemCountProperty As DependencyProperty =
            DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditExtOpeningAutoDim))

        Public Property EditOpt As ExtOpeningAutoDim
            Get
                Return GetValue(EditOptProperty)
            End Get
            Set(ByVal value As ExtOpeningAutoDim)
                SetValue(EditOptProperty, value)
            End Set
        End Property
        Public Shared ReadOnly EditOptProperty As DependencyProperty =
            DependencyProperty.Register("EditOpt", GetType(ExtOpeningAutoDim), GetType(EditExtOpeningAutoDim))

        Public Property SelCond As ExtOpeningAutoDimCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(ByVal value As ExtOpeningAutoDimCond)
                SetValue(SelCondProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelCondProperty As DependencyProperty =
            DependencyProperty.Register("SelCond", GetType(ExtOpeningAutoDimCond), GetType(EditExtOpeningAutoDim))

#End Region

        ''' <summary>
        ''' ExternalEvent.Raise only queues the request, and the handler runs later when Revit is
        ''' ready, so WaitingForRevit is set first. The cond of Nothing means the refresh targets no
        ''' single condition.
        ''' </summary>
        Private Sub RefreshLabels()
            WaitingForRevit = True
            EditOpt.m_Handler.cond = Nothing
            EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels
            EditOpt.m_ExEvent.Raise()
        End Sub

        ''' <summary>
        ''' Only the modeless window uses the external event (Window_Closed disposes it only in that
        ''' mode), so only it requests the initial label refresh.
        ''' </summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            If Not IsModalDialog Then
                RefreshLabels()
            End If
        End Sub

        ''' <summary>
        ''' In modeless mode, a close is cancelled while a Revit request is pending. A close not yet
        ''' routed through SaveAndClose is cancelled and handed to it, so unsaved edits get the save
        ''' prompt first. Modal closes pass through untouched.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
            If Not IsModalDialog Then
                If WaitingForRevit Then
                    e.Cancel = True
                    Return
                Else
                    If RedXClose Then
                        e.Cancel = True
                        SaveAndClose()
                    End If
                End If
            End If
        End Sub

        Private Sub Window_Closed(sender As Object, e As EventArgs)

            ' Clearing DataContext detaches the XAML bindings from this window's properties.
            DataContext = Nothing

            ' dispose of modeless window objects referenced by events here
            If Not IsModalDialog Then
                ' Releases the external event, the handler and the application's reference to this
                ' modeless window.
                EditOpt.m_ExEvent.Dispose()
                EditOpt.m_ExEvent = Nothing
                EditOpt.m_Handler = Nothing
                ExtApp.thisApp.EditExtOpeningAutoDim = Nothing
            End If

        End Sub

        ''' <summary>
        ''' RedXClose is cleared first so the close that follows is not intercepted again. Saving is
        ''' offered only when the last SaveCommand_CanExecute found the edits both changed and
        ''' valid. Otherwise, or when the user declines, a plain Close request is sent.
        ''' </summary>
        Private Sub SaveAndClose()
            RedXClose = False
            If IsDirty AndAlso IsValid Then
                If MessageBox.Show("Save changes to Exterio Opening Auto Dim?", "Save?", MessageBoxButton.YesNo,
                                    MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    ' Each rule is rewritten through OptRule.GetRuleString before the save
                    ' request, the same step SaveCommand_Execute performs.
                    For Each cond In EditOpt.Conditions
                        Dim optRule As New Common.Models.OptRule(lspecFile, cond.Rule)
                        cond.Rule = optRule.GetRuleString
                    Next
                    WaitingForRevit = True
                    EditOpt.m_Handler.cond = Nothing
                    EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.SaveAndClose
                    EditOpt.m_ExEvent.Raise()
                Else
                    ' Close requests do not set WaitingForRevit, so nothing blocks the window from
                    ' closing afterwards.
                    EditOpt.m_Handler.cond = Nothing
                    EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Close
                    EditOpt.m_ExEvent.Raise()
                End If
            Else
                EditOpt.m_Handler.cond = Nothing
                EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Close
                EditOpt.m_ExEvent.Raise()
            End If
        End Sub

        '-------------------- Main Buttons

        Private Sub btnPickAnotherExtOpeningAutoDimOption_Click(sender As Object, e As RoutedEventArgs)

            ' WaitingForRevit blocks closing while the pick request is pending.
            WaitingForRevit = True
            EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt
            EditOpt.m_ExEvent.Raise()

        End Sub

#Region " UI Commands "

        '-------------------- Conditions

        Public ReadOnly Property AddCondCommand As System.Windows.Input.ICommand
            Get
                ' Each read builds a new RelayCommand, so the command's state lives in the bound
                ' methods rather than in the command object.
                Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
            End Get
        End Property
        Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        Private Sub AddCondCommand_Execute()
            ' A new condition starts with an empty rule and, when any views exist, the first view.
            ' It then becomes the selection.
            Dim cond As New ExtOpeningAutoDimCond(EditOpt, "")
            If EditOpt.Views.Count > 0 Then
                cond.SelView = EditOpt.Views(0)
            End If
            EditOpt.Conditions.Add(cond)
            SelCond = cond
        End Sub
        Public ReadOnly Property DelCondCommand As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
            End Get
        End Property
        Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
            ' Deletion is enabled while at least one condition exists. The condition to remove
            ' arrives as the command parameter.
            If EditOpt.Conditions.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Private Sub DelCondCommand_Execute(cond As ExtOpeningAutoDimCond)
            EditOpt.Conditions.Remove(cond)
        End Sub

        '-------------------- Save/Close

        Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Besides enabling Save, this sets IsDirty, IsValid and ErrorMessage as side effects.
        ''' Validation runs before change detection, so an invalid edit sets IsValid false but
        ''' leaves IsDirty at its previous value.
        ''' </summary>
        Private Function SaveCommand_CanExecute() As Boolean
            ' Removing every condition when the original held exactly one blank condition (no
            ' view, orientation, reference or rule) counts as no change: nothing to save and no
            ' error shown.
            If EditOpt.Conditions.Count < 1 AndAlso OriginalOpt.Conditions.Count = 1 AndAlso
                OriginalOpt.Conditions(0).ViewId Is Nothing AndAlso
                Not OriginalOpt.Conditions(0).IsFront AndAlso
                Not OriginalOpt.Conditions(0).IsBack AndAlso
                Not OriginalOpt.Conditions(0).IsLeft AndAlso
                Not OriginalOpt.Conditions(0).IsRight AndAlso
                Not OriginalOpt.Conditions(0).DimLeft AndAlso
                Not OriginalOpt.Conditions(0).DimRight AndAlso
                Not OriginalOpt.Conditions(0).DimCenter AndAlso
                String.IsNullOrEmpty(OriginalOpt.Conditions(0).Rule) Then

                IsDirty = False
                IsValid = True
                ErrorMessage = ""
                Return False
            End If
            ' Checks run per condition in list order and stop at the first failure: view, then
            ' orientation, then reference, then rule syntax. So ErrorMessage reports only one
            ' problem at a time.
            For Each cond In EditOpt.Conditions
                If cond.SelView Is Nothing Then
                    IsValid = False
                    ErrorMessage = "Please select a View."
                    Return False
                End If
                If Not cond.IsFront AndAlso
                    Not cond.IsBack AndAlso
                    Not cond.IsLeft AndAlso
                    Not cond.IsRight Then
                    IsValid = False
                    ErrorMessage = "Please select an Orientation."
                    Return False
                End If
                If Not cond.DimLeft AndAlso
                    Not cond.DimRight AndAlso
                    Not cond.DimCenter Then
                    IsValid = False
                    ErrorMessage = "Please select a Reference."
                    Return False
                End If
                Dim optRule As New Common.Models.OptRule(lspecFile, cond.Rule)
                ' ValidRule returns Nothing for a valid rule. Otherwise the error's DisplayText is
                ' quoted in the message.
                Dim err = optRule.ValidRule(lspecFile)
                If err IsNot Nothing Then
                    IsValid = False
                    ErrorMessage = "Rule error near ' " & err.DisplayText & " '"
                    Return False
                End If
            Next
            Dim IsChanged As Boolean = False
            ' Conditions are compared position by position, so reordering counts as a change, and
            ' a different count is always a change. edit.SelView is non-null here because the loop
            ' above rejected empty views. Rules compare lowercased and trimmed, so "A" against " a
            ' " is unchanged, and an original condition with no view always counts as changed.
            If EditOpt.Conditions.Count = OriginalOpt.Conditions.Count Then
                For i = 0 To EditOpt.Conditions.Count - 1
                    Dim edit = EditOpt.Conditions(i)
                    Dim orig = OriginalOpt.Conditions(i)
                    If orig.SelView Is Nothing OrElse
                            edit.SelView.Id.IntegerValue <> orig.SelView.Id.IntegerValue OrElse
                            edit.IsFront <> orig.IsFront OrElse
                            edit.IsBack <> orig.IsBack OrElse
                            edit.IsLeft <> orig.IsLeft OrElse
                            edit.IsRight <> orig.IsRight OrElse
                            edit.DimLeft <> orig.DimLeft OrElse
                            edit.DimRight <> orig.DimRight OrElse
                            edit.DimCenter <> orig.DimCenter OrElse
                            edit.Rule.ToLower.Trim <> orig.Rule.ToLower.Trim Then
                        IsChanged = True
                        Exit For
                    End If
                Next
                If Not IsChanged Then
                    IsDirty = False
                    IsValid = True
                    ErrorMessage = ""
                    Return False
                Else
                    IsDirty = True
                End If
            Else
                IsDirty = True
            End If
            IsValid = True
            ErrorMessage = ""
            Return True
        End Function
        ''' <summary>
        ''' Every rule is normalized through OptRule.GetRuleString first. A modal dialog then closes
        ''' with DialogResult True, while a modeless window stays open and asks Revit to save.
        ''' </summary>
        Private Sub SaveCommand_Execute()
            For Each cond In EditOpt.Conditions
                Dim optRule As New Common.Models.OptRule(lspecFile, cond.Rule)
                cond.Rule = optRule.GetRuleString
            Next
            If IsModalDialog Then
                DialogResult = True
                Close()
            Else
                WaitingForRevit = True
                EditOpt.m_Handler.cond = Nothing
                EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Save
                EditOpt.m_ExEvent.Raise()
            End If
        End Sub

        Public ReadOnly Property CloseCommand As System.Windows.Input.ICommand
            Get
                Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
            End Get
        End Property
        Private Function CloseCommand_CanExecute() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' A modal dialog closes with DialogResult False. A modeless window ignores the command
        ''' while a request is pending, and otherwise goes through SaveAndClose for the save prompt.
        ''' </summary>
        Private Sub CloseCommand_Execute()
            If IsModalDialog Then
                DialogResult = False
                Close()
            Else
                If WaitingForRevit Then Return
                SaveAndClose()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Selecting Conditions(0) relies on a new ExtOpeningAutoDim already holding at least one
        ''' condition. Setting DataContext to the window makes the XAML bind to the dependency
        ''' properties and commands declared here.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            EditOpt = New ExtOpeningAutoDim
            OriginalOpt = New ExtOpeningAutoDim
            SelCond = EditOpt.Conditions(0)
            DataContext = Me
        End Sub

    End Class

End Namespace
