' A WPF window for editing a TextOpt's list of conditions, where each condition has a rule,
' prefix, text, suffix and replace-text flag. It runs in two modes. As a modal dialog, Save and
' Close set DialogResult and close the window. Otherwise each action stores a request on
' EditOpt.m_Handler, raises EditOpt.m_ExEvent for Revit to carry out, and sets WaitingForRevit in
' the meantime. The Save command's CanExecute compares EditOpt with OriginalOpt to set IsDirty,
' then validates every condition to set IsValid and ErrorMessage, and the close path reuses those
' flags.
Imports System
Imports System.Windows
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.ComponentModel

Namespace Views
Partial Public Class EditTextOpt

  Public ActiveView As Autodesk.Revit.DB.View
  Public lspecFile As String
  ''' <summary>
  ''' Window_Closing treats any modeless close while this is True as a red-X close and diverts it
  ''' into SaveAndClose, which clears it so that the next close goes through.
  ''' </summary>
  Public RedXClose As Boolean = True  'detect Redx Close -- init to True on creation
  ''' <summary>
  ''' Both flags are only recomputed inside SaveCommand_CanExecute, so SaveAndClose sees the values
  ''' from the last time WPF queried the Save command.
  ''' </summary>
  Public IsDirty As Boolean = False
  Public IsValid As Boolean = False
  ''' <summary>
  ''' Baseline for the dirty check; condition i here is compared with condition i of EditOpt.
  ''' </summary>
  Public OriginalOpt As TextOpt

#Region "Dependency Properties"

  Public Shared ReadOnly IsModalDialogProperty As DependencyProperty = DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditTextOpt))
  Public Property IsModalDialog As Boolean
	  Get
		  Return CBool(GetValue(IsModalDialogProperty))
	  End Get
	  Set(value As Boolean)
		  SetValue(IsModalDialogProperty, value)
	  End Set
  End Property

	Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditTextOpt))
  Public Property WaitingForRevit As Boolean
	  Get
		  Return CBool(GetValue(WaitingForRevitProperty))
	  End Get
	  Set(value As Boolean)
		  SetValue(WaitingForRevitProperty, value)
	  End Set
  End Property

  Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditTextOpt))
  Public Property ErrorMessage As String
	  Get
		  Return CStr(GetValue(ErrorMessageProperty))
	  End Get
	  Set(value As String)
		  SetValue(ErrorMessageProperty, value)
	  End Set
  End Property

  Public Shared ReadOnly SelElemCountProperty As DependencyProperty = DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditTextOpt))
  Public Property SelElemCount As Integer
	  Get
		  Return CInt(GetValue(SelElemCountProperty))
	  End Get
	  Set(value As Integer)
		  SetValue(SelElemCountProperty, value)
	  End Set
  End Property

	Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register("EditOpt", GetType(TextOpt), GetType(EditTextOpt))
  Public Property EditOpt As TextOpt
	  Get
		  Return CType(GetValue(EditOptProperty), TextOpt)
	  End Get
		Set(value As TextOpt)
		  SetValue(EditOptProperty, value)
	  End Set
  End Property

#End Region

  Private Sub RefreshLabels()
    WaitingForRevit = True
    ' Revit does the refresh through the external event, so WaitingForRevit stays set until the
    ' handler side clears it.
    EditOpt.m_Handler.request = EditTextOptRequest.RefreshLabels
    EditOpt.m_ExEvent.Raise()
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    If Not IsModalDialog Then
      '  refresh labels
      RefreshLabels()
    End If
  End Sub

  ''' <summary>
  ''' A close is refused while a Revit request is pending, so the handler never finds the window
  ''' gone mid-request.
  ''' </summary>
  Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
    If Not IsModalDialog Then
        If WaitingForRevit Then
            e.Cancel = True
            Return
        End If

        If RedXClose Then
            ' The close is cancelled here; the actual close comes from the Close or SaveAndClose
            ' request raised below.
            e.Cancel = True
            SaveAndClose()
        End If
    End If
  End Sub

  Private Sub Window_Closed(sender As Object, e As EventArgs)
    If Not IsModalDialog Then
      Me.DataContext = Nothing
      ' The external event is disposed and the handler released only in modeless mode, because
      ' only that mode raises them.
      EditOpt.m_ExEvent.Dispose()
      EditOpt.m_ExEvent = Nothing
      EditOpt.m_Handler = Nothing
      ExtApp.thisApp.EditTextOpt = Nothing
    End If
  End Sub

  Private Sub SaveAndClose()
    'This should be called only on redX close.
    'If dirty, ask and save. Then Close.
    RedXClose = False 'so we dont call this routine again
    ' Uses the cached flags, so an invalid edit closes without being offered a save.
    If IsDirty AndAlso IsValid Then
      If MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
        'update rules to be sorted correctly
        For Each c As TextOptCond In EditOpt.Conditions
          ' Re-parsing through OptRule and writing back GetRuleString stores each rule in its
          ' sorted form before Revit receives it.
          Dim r As OptRule = New OptRule(lspecFile, c.Rule)
          c.Rule = r.GetRuleString
        Next
        'rules are sorted. pass back to Revit
        WaitingForRevit = True
        EditOpt.m_Handler.request = EditTextOptRequest.SaveAndClose
        EditOpt.m_ExEvent.Raise()
      Else
        'Close
        EditOpt.m_Handler.request = EditTextOptRequest.Close
        EditOpt.m_ExEvent.Raise()
      End If
    Else
      'Close
      EditOpt.m_Handler.request = EditTextOptRequest.Close
      EditOpt.m_ExEvent.Raise()
    End If
  End Sub

  Private Sub btnPickAnotherTextOption_Click(sender As Object, e As RoutedEventArgs)
    'revit will export current EditOpt to json for EditOpt Window to load back up when done
    WaitingForRevit = True
    EditOpt.m_Handler.request = EditTextOptRequest.PickAnotherTextOpt
    EditOpt.m_ExEvent.Raise()
  End Sub

#Region "TextOption Commands"

  Public Sub New(v As Autodesk.Revit.DB.View)
    InitializeComponent()
    ActiveView = v
    ' Both options start empty; a caller is expected to fill EditOpt and OriginalOpt before
    ' editing begins.
    EditOpt = New TextOpt(Nothing)
    OriginalOpt = New TextOpt(Nothing)
    Me.DataContext = Me
  End Sub

  Public ReadOnly Property AddCondCommand() As System.Windows.Input.ICommand
    Get
      ' A new RelayCommand is built on every read of the property.
      Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
    End Get
  End Property
  Private Function AddCondCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function
  Private Sub AddCondCommand_Execute()
    ' The new condition starts with an empty rule, so Save stays disabled with "'Rule' cannot be
    ' empty." until a rule is typed.
    Dim newOptCond = New TextOptCond(EditOpt, "")
    EditOpt.Conditions.Add(newOptCond)
    EditOpt.SelCond = newOptCond
  End Sub

  Public ReadOnly Property DelCondCommand() As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
    End Get
  End Property
  Private Function DelCondCommand_CanExecute(ByVal obj As Object) As Boolean
    ' The command parameter is ignored; deleting is allowed whenever at least one condition
    ' exists.
    If EditOpt.Conditions.Count > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  Private Sub DelCondCommand_Execute(cond As TextOptCond)
    ' The condition to remove arrives as the command parameter, normally the row's bound item.
    EditOpt.Conditions.Remove(cond)
  End Sub

  Public ReadOnly Property SaveCommand() As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
    End Get
  End Property
  Private Function SaveCommand_CanExecute() As Boolean
		' An original holding one empty-rule condition and an edit with no conditions count as
		' unchanged, so Save stays disabled with no error shown.
		If EditOpt.Conditions.Count < 1 AndAlso OriginalOpt.Conditions.Count = 1 AndAlso String.IsNullOrEmpty(OriginalOpt.Conditions(0).Rule) Then
			IsDirty = False
			IsValid = True
			ErrorMessage = ""
			Return False
		End If


		'check if is Dirty
		Dim checkDirtyAndValid As Boolean = False

    If EditOpt.Conditions.Count = OriginalOpt.Conditions.Count Then
        'same count, maybe something changed, let's check!
        For i As Integer = 0 To EditOpt.Conditions.Count - 1
				' Rules compare case-insensitively after trimming, and the other fields compare
				' exactly, so "Lot = 1 " against "lot = 1" counts as unchanged.
				If EditOpt.Conditions(i).Rule.ToLower.Trim = OriginalOpt.Conditions(i).Rule.ToLower.Trim AndAlso
					EditOpt.Conditions(i).Prefix = OriginalOpt.Conditions(i).Prefix AndAlso
					EditOpt.Conditions(i).Text = OriginalOpt.Conditions(i).Text AndAlso
					EditOpt.Conditions(i).Suffix = OriginalOpt.Conditions(i).Suffix AndAlso
					EditOpt.Conditions(i).ReplaceText = OriginalOpt.Conditions(i).ReplaceText Then
					'no change
				Else
            'something changed
            checkDirtyAndValid = True
            Exit For
          End If
      Next
      ' Any mismatch only marks the option dirty; validity is still decided by the loop below.
      If checkDirtyAndValid Then
			'check validity of rules and rule contents
        IsDirty = True
      Else
        'no change, no need to do anything
        IsDirty = False
				IsValid = True
				ErrorMessage = ""
        Return False
      End If

    Else
        'different counts, changes were made
        IsDirty = True
    End If

		'look at each attrib no matter what...

		For Each c As TextOptCond In EditOpt.Conditions
			' Checks run in order and stop at the first failure per condition: empty rule, then
			' OptRule.ValidRule, then missing optional text.
			If String.IsNullOrEmpty(c.Rule) Then
				IsValid = False
				ErrorMessage = "'Rule' cannot be empty."
				Return False
			Else
				'check if rule is valid
				Dim rule As OptRule = New OptRule(lspecFile, c.Rule)
				Dim errPart As RulePart = rule.ValidRule(lspecFile)
				If errPart IsNot Nothing Then
					'we got an error part
					IsValid = False
					ErrorMessage = "Rule error near ' " & errPart.DisplayText & " '"
					Return False
				End If
				' Text alone is not enough; a prefix, a suffix or ReplaceText is required.
				If String.IsNullOrEmpty(c.Prefix) AndAlso
							String.IsNullOrEmpty(c.Suffix) AndAlso
							(Not c.ReplaceText) Then
					IsValid = False
					ErrorMessage = "Please specify optional text."
					Return False
				End If
			End If
		Next
		IsValid = True
		ErrorMessage = ""
		Return True
	End Function
	Private Sub SaveCommand_Execute()
    'will apply only if IsDirty and IsValid
    'update rules to be sorted correctly
    For Each c As TextOptCond In EditOpt.Conditions
      ' Same rule normalization as in SaveAndClose, so a saved rule is always in sorted form.
      Dim r As OptRule = New OptRule(lspecFile, c.Rule)
      c.Rule = r.GetRuleString
    Next
		If IsModalDialog Then
			' In modal mode the caller reads the edited EditOpt after ShowDialog returns True.
			DialogResult = True
			Me.Close()
		Else
			WaitingForRevit = True
			EditOpt.m_Handler.request = EditTextOptRequest.Save
			EditOpt.m_ExEvent.Raise()
		End If
	End Sub

  Public ReadOnly Property CloseCommand() As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
    End Get
  End Property
  Private Function CloseCommand_CanExecute() As Boolean
    Return True
  End Function
	Private Sub CloseCommand_Execute()
		If IsModalDialog Then
			DialogResult = False
			Me.Close()
		Else
			' While a Revit request is pending, Close does nothing in modeless mode, matching the
			' guard in Window_Closing.
			If WaitingForRevit Then Return
			SaveAndClose()
		End If
	End Sub

#End Region

End Class
End Namespace
