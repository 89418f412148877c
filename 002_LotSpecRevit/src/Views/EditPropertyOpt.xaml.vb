' Implements the code-behind of a WPF window that edits the list of conditions on a PropertyOpt,
' either as a modal dialog or as a non-modal window that works with Revit through an external
' event. In non-modal mode, each Revit-side action sets a request on EditOpt.m_Handler, raises
' EditOpt.m_ExEvent and sets WaitingForRevit, which blocks closing while it stays True.
' SaveCommand_CanExecute compares EditOpt against OriginalOpt and validates each rule through
' OptRule, and it also sets IsDirty, IsValid and ErrorMessage, which SaveAndClose later reads. A
' red-X close is cancelled and routed through SaveAndClose, and Window_Closed releases the
' external event.
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers

Namespace Views
Partial Public Class EditPropertyOpt
    Public ActiveView As Autodesk.Revit.DB.View
    Public lspecFile As String
    ''' <summary>
    ''' Stays True until SaveAndClose runs, so Window_Closing treats any earlier close attempt as
    ''' the user clicking the red X.
    ''' </summary>
    Public RedXClose As Boolean = True
    ''' <summary>
    ''' IsDirty and IsValid are written only as side effects of SaveCommand_CanExecute, so they hold
    ''' whatever that check last computed.
    ''' </summary>
    Public IsDirty As Boolean = False
    Public IsValid As Boolean = False
    ''' <summary>
    ''' Baseline copy that is compared condition by condition against EditOpt to decide whether
    ''' anything changed.
    ''' </summary>
    Public OriginalOpt As PropertyOpt

#Region "Dependency Properties..."
    ''' <summary>
    ''' Registered as dependency properties so that XAML bindings see changes to these values.
    ''' </summary>
    Public Shared ReadOnly IsActiveViewPropertyOptProperty As DependencyProperty = DependencyProperty.Register("IsActiveViewPropertyOpt", GetType(Boolean), GetType(EditPropertyOpt))
    Public Property IsActiveViewPropertyOpt As Boolean
        Get
            Return CType(Me.GetValue(IsActiveViewPropertyOptProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsActiveViewPropertyOptProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsModalDialogProperty As DependencyProperty = DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditPropertyOpt))
    Public Property IsModalDialog As Boolean
        Get
            Return CType(Me.GetValue(IsModalDialogProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsModalDialogProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Set True before every external event raised for a Revit-side action; nothing in this class
    ''' sets it back to False.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditPropertyOpt))
    Public Property WaitingForRevit As Boolean
        Get
            Return CType(Me.GetValue(WaitingForRevitProperty), Boolean)
        End Get
        Set(value As Boolean)
            Me.SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditPropertyOpt))
    Public Property ErrorMessage As String
        Get
            Return CType(Me.GetValue(ErrorMessageProperty), String)
        End Get
        Set(value As String)
            Me.SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelElemCountProperty As DependencyProperty = DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditPropertyOpt))
    Public Property SelElemCount As Integer
        Get
            Return CType(Me.GetValue(SelElemCountProperty), Integer)
        End Get
        Set(value As Integer)
            Me.SetValue(SelElemCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register("EditOpt", GetType(PropertyOpt), GetType(EditPropertyOpt))
    Public Property EditOpt As PropertyOpt
        Get
            Return CType(Me.GetValue(EditOptProperty), PropertyOpt)
        End Get
        Set(value As PropertyOpt)
            Me.SetValue(EditOptProperty, value)
        End Set
    End Property
#End Region

#Region "WINDOW AND CONTROL EVENTS..."
    ''' <summary>
    ''' Asks the external event handler to refresh labels inside Revit's API context, because the
    ''' window itself cannot call the Revit API directly.
    ''' </summary>
    Private Sub RefreshLabels()
        WaitingForRevit = True
        EditOpt.m_Handler.request = EditPropertyOptRequest.RefreshLabels
        EditOpt.m_ExEvent.Raise()
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Only the non-modal window has an external event to raise.
        If Not IsModalDialog Then RefreshLabels()
    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If Not IsModalDialog Then
            'ignore Close request if still waiting for Revit to finish a pending task...
            If WaitingForRevit Then
                e.Cancel = True
                Return
            End If
            'here if user clicked the RedX, so cancel the close...
            If RedXClose Then
                e.Cancel = True
                ' SaveAndClose clears RedXClose, so the close that follows passes through this
                ' handler without being cancelled again.
                SaveAndClose()
            End If
        End If
    End Sub
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        'unhandled exception after the Window closes is causing a crash when Revit exits...(non-modal only), so clean up everything
        DataContext = Nothing
        If Not IsModalDialog Then
            'clean up...
            EditOpt.m_ExEvent.Dispose()
            EditOpt.m_ExEvent = Nothing
            EditOpt.m_Handler = Nothing
            ExtApp.thisApp.EditPropertyOpt = Nothing
        End If
    End Sub

    Private Sub SaveAndClose()
        RedXClose = False
        'ask user if they want to save their work if Dirty, or just close...
        If IsDirty AndAlso IsValid AndAlso MessageBox.Show("Save changes to Property Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            'use Common.OptRule (for this lspecFile) to GetRuleString()...
            For Each cond In EditOpt.Conditions
                ' Each rule is rewritten into the string form that OptRule produces for this
                ' lspecFile before it is handed to Revit.
                Dim or2 As New OptRule(lspecFile, cond.Rule)
                cond.Rule = or2.GetRuleString
            Next

            WaitingForRevit = True
            EditOpt.m_Handler.request = EditPropertyOptRequest.SaveAndClose
            EditOpt.m_ExEvent.Raise()
        Else
            EditOpt.m_Handler.request = EditPropertyOptRequest.Close
            EditOpt.m_ExEvent.Raise()
        End If
    End Sub
    Private Sub btnPickAnotherPropertyOption_Click(sender As Object, e As RoutedEventArgs)
        WaitingForRevit = True
        EditOpt.m_Handler.request = EditPropertyOptRequest.PickAnotherPropertyOpt
        EditOpt.m_ExEvent.Raise()
    End Sub
#End Region

#Region "EDITING COMMANDS..."
    ''' <summary>
    ''' Each read returns a new RelayCommand that wraps the matching Execute and CanExecute methods.
    ''' </summary>
    Public ReadOnly Property AddCondCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property
    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub AddCondCommand_Execute()
        Dim newCond As New PropertyOptCond(EditOpt, "")
        ' Assumes EditOpt.Properties has at least one entry, because index 0 is read without a
        ' check.
        newCond.SelProperty = EditOpt.Properties(0) 'default to first Property
        EditOpt.Conditions.Add(newCond)
        ' Selecting the new condition lets the view focus it for editing.
        EditOpt.SelCond = newCond
    End Sub

    Public ReadOnly Property DelCondCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property
    Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
        If EditOpt.Conditions.Count > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' The condition to remove arrives as the command parameter from the view.
    ''' </summary>
    Private Sub DelCondCommand_Execute(cond As PropertyOptCond)
        EditOpt.Conditions.Remove(cond)
    End Sub

    Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
        Get
            Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' WPF may call this repeatedly, so the IsDirty, IsValid and ErrorMessage fields track the
    ''' current edit state, and SaveAndClose relies on their latest values.
    ''' </summary>
    Private Function SaveCommand_CanExecute() As Boolean
        'check here if there are any changes worth saving
        'if just one empty optCond, and original was empty, don't need to save...
        '(i.e. just going to delete the Rule line)
        If EditOpt.Conditions.Count < 1 AndAlso OriginalOpt.Conditions.Count = 1 AndAlso String.IsNullOrEmpty(OriginalOpt.Conditions(0).Rule) Then
            IsDirty = False
            IsValid = True
            ErrorMessage = ""
            Return False
        End If

        'if just added or deleted an optCond, don't need to test for changes, just save if valid...
        Dim bTestNeeded As Boolean = False
        ' Conditions are compared pairwise by index, so reordering counts as a change; a different
        ' count marks the edit dirty without any comparison.
        If EditOpt.Conditions.Count = OriginalOpt.Conditions.Count Then
            For jj As Integer = 0 To EditOpt.Conditions.Count - 1 'same number of optConds
                '1. check if changes have been made to the EditOpt...
                'check if Rules differ...
                If EditOpt.Conditions(jj).Rule.ToLower.Trim <> OriginalOpt.Conditions(jj).Rule.ToLower.Trim Then
                    bTestNeeded = True
                    Exit For
                End If
                '...or if Whens differ...
                If EditOpt.Conditions(jj).ParameterId IsNot Nothing AndAlso OriginalOpt.Conditions(jj).ParameterId IsNot Nothing Then
                    If EditOpt.Conditions(jj).ParameterId.IntegerValue <> OriginalOpt.Conditions(jj).ParameterId.IntegerValue Then
                        bTestNeeded = True
                        Exit For
                    End If
                ElseIf EditOpt.Conditions(jj).ParameterId Is Nothing And OriginalOpt.Conditions(jj).ParameterId IsNot Nothing OrElse EditOpt.Conditions(jj).ParameterId IsNot Nothing And OriginalOpt.Conditions(jj).ParameterId Is Nothing Then
                    bTestNeeded = True
                    Exit For
                End If
                If EditOpt.Conditions(jj).ElementId IsNot Nothing AndAlso OriginalOpt.Conditions(jj).ElementId IsNot Nothing Then
                    If EditOpt.Conditions(jj).ElementId.IntegerValue <> OriginalOpt.Conditions(jj).ElementId.IntegerValue Then
                        bTestNeeded = True
                        Exit For
                    End If
                ElseIf EditOpt.Conditions(jj).ElementId Is Nothing And OriginalOpt.Conditions(jj).ElementId IsNot Nothing OrElse EditOpt.Conditions(jj).ElementId IsNot Nothing And OriginalOpt.Conditions(jj).ElementId Is Nothing Then
                    bTestNeeded = True
                    Exit For
                End If
                '...or if optional Properties differ...
                If EditOpt.Conditions(jj).OptValue <> OriginalOpt.Conditions(jj).OptValue Then
                    bTestNeeded = True
                    Exit For
                End If
            Next
            ' Counts match and no field differs, so the edit is clean and Save stays disabled.
            If bTestNeeded = False Then
                IsDirty = False
                IsValid = True
                ErrorMessage = ""
                Return False
            End If
            IsDirty = True
        Else
            IsDirty = True
        End If

        '2. check here for validity...
        'EditOpt requires at least one (valid) Condition, other optional...
        For Each xCond As PropertyOptCond In EditOpt.Conditions
            If String.IsNullOrEmpty(xCond.Rule) Then
                IsValid = False
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            End If
            'NOTE: only checking validity of each Condition (not checking for traps between Contions at this level)
            '...only if an Rule is specified...
            Dim or1 As New OptRule(lspecFile, xCond.Rule)
            ' ValidRule returns the offending RulePart, or Nothing when the rule parses.
            Dim rp As RulePart = or1.ValidRule(lspecFile)
            If rp IsNot Nothing Then
                IsValid = False 'invalid rule part
                ErrorMessage = "Rule error near ' " + rp.DisplayText + " '"
                Return False
            End If
            '...a 'When' Property must be chosen...
            If xCond.SelProperty Is Nothing OrElse xCond.SelProperty.Parameter Is Nothing Then
                IsValid = False
                ErrorMessage = "Please select a Property."
                Return False
            End If
            '...and, only if One-of-Many selected, a 'When' Property Value is required...
            If xCond.SelProperty.Parameter.StorageType = StorageType.ElementId AndAlso xCond.SelElemValue Is Nothing OrElse xCond.SelProperty.Parameter.StorageType <> StorageType.ElementId AndAlso String.IsNullOrEmpty(xCond.OptValue) Then
                IsValid = False
                ErrorMessage = "Please specify optional Property value."
                Return False
            End If
        Next

        IsValid = True
        ErrorMessage = ""
        Return True
    End Function
    ''' <summary>
    ''' In modal mode, setting DialogResult to True closes the window so the caller can read
    ''' EditOpt. In non-modal mode, a Save request is sent and the window stays open.
    ''' </summary>
    Private Sub SaveCommand_Execute()
        'use Common.OptRule (for this lspecFile) to GetRuleString()...
        For Each cond In EditOpt.Conditions
            Dim or2 As New OptRule(lspecFile, cond.Rule)
            cond.Rule = or2.GetRuleString
        Next

        If IsModalDialog Then
            DialogResult = True
            Close()
            Return
        End If

        WaitingForRevit = True
        EditOpt.m_Handler.request = EditPropertyOptRequest.Save
        EditOpt.m_ExEvent.Raise()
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
    ''' Modal dialogs close with DialogResult False and no prompt. Non-modal windows ignore the
    ''' command while Revit is busy, and otherwise go through the save prompt.
    ''' </summary>
    Private Sub CloseCommand_Execute()
        If IsModalDialog Then
            DialogResult = False
            Close()
            Return
        End If

        If WaitingForRevit Then Return
        SaveAndClose()
    End Sub
#End Region

    ''' <summary>
    ''' DataContext is set to the window itself, so bindings resolve against its own dependency
    ''' properties and commands. EditOpt and OriginalOpt start as empty placeholders. The non-modal
    ''' paths read EditOpt.m_Handler and m_ExEvent, which are not set here, so they must be assigned
    ''' before the window loads.
    ''' </summary>
    Public Sub New(v As Autodesk.Revit.DB.View)
        InitializeComponent()
        ActiveView = v
        EditOpt = New PropertyOpt(Nothing)
        OriginalOpt = New PropertyOpt(Nothing)
        DataContext = Me
    End Sub
End Class
End Namespace
