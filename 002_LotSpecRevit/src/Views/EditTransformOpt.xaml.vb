' Window for editing a transform option, which is a list of conditions, each pairing a rule string
' with translate, rotate and mirror settings. It runs in two modes. As a modal dialog it simply
' closes with DialogResult True or False. Otherwise it hands work to EditOpt.m_Handler by setting
' its request (and usually clearing cond), then raising EditOpt.m_ExEvent, with WaitingForRevit
' set while that work is pending. SaveCommand_CanExecute compares EditOpt with OriginalOpt to set
' IsDirty, then validates each condition to set IsValid and ErrorMessage, and SaveAndClose relies
' on those flags when the window closes. Rule strings are rewritten through OptRule.GetRuleString
' before any save.
Imports System.ComponentModel
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports Autodesk.Revit.DB
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Namespace Views
Public Class EditTransformOpt

    ''' <summary>
    ''' The properties are registered without metadata, so they start at their type defaults: False,
    ''' 0 or Nothing. Bindings see changes through SetValue.
    ''' </summary>
    Public Shared ReadOnly IsModalDialogProperty As DependencyProperty = DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditTransformOpt))
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditTransformOpt))
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditTransformOpt))
    Public Shared ReadOnly SelElemCountProperty As DependencyProperty = DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditTransformOpt))
    Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register("EditOpt", GetType(TransformOpt), GetType(EditTransformOpt))
    Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register("SelCond", GetType(TransformOptCond), GetType(EditTransformOpt))

    Public Property IsModalDialog As Boolean
        Get
            ' GetValue returns Object, so this return depends on VB's implicit narrowing
            ' conversion. The same holds for the other getters below.
            Return GetValue(IsModalDialogProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsModalDialogProperty, value)
        End Set
    End Property
    Public Property WaitingForRevit As Boolean
        Get
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property SelElemCount As Integer
        Get
            Return GetValue(SelElemCountProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(SelElemCountProperty, value)
        End Set
    End Property
    Public Property EditOpt As TransformOpt
        Get
            Return GetValue(EditOptProperty)
        End Get
        Set(ByVal value As TransformOpt)
            SetValue(EditOptProperty, value)
        End Set
    End Property
    Public Property SelCond As TransformOptCond
        Get
            Return GetValue(SelCondProperty)
        End Get
        Set(ByVal value As TransformOptCond)
            SetValue(SelCondProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' lspecFile is handed to every OptRule that parses or validates a condition's rule.
    ''' </summary>
    Public ActiveView As View
    Public lspecFile As String
    ''' <summary>
    ''' While True, a Closing event is treated as the user closing the window and is rerouted
    ''' through SaveAndClose. SaveAndClose clears it first so that a later Closing is not cancelled
    ''' again.
    ''' </summary>
    Public RedXClose As Boolean = True
    ''' <summary>
    ''' IsDirty and IsValid are only updated inside SaveCommand_CanExecute, so they reflect the last
    ''' time that check ran.
    ''' </summary>
    Public IsDirty As Boolean = False
    Public IsValid As Boolean = False
    Public OriginalOpt As TransformOpt

    ' ========================================================================= '
    '   Refresh Labels
    ' ========================================================================= '

    Private Sub RefreshLabels()
        ' Set before raising so that Window_Closing cancels and CloseCommand_Execute does nothing
        ' until the flag is cleared again elsewhere.
        WaitingForRevit = True
        EditOpt.m_Handler.cond = Nothing
        EditOpt.m_Handler.request = EditTransOptRequest.RefreshLabels
        EditOpt.m_ExEvent.Raise()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The external event is only used in modeless mode, so a modal dialog never requests a
        ' label refresh.
        If Not IsModalDialog Then
            RefreshLabels()
        End If
    End Sub

    ''' <summary>
    ''' In modal mode closing is never intercepted. In modeless mode a close is blocked while a
    ''' request is pending. A first close is also cancelled and turned into SaveAndClose, which may
    ''' prompt to save.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        If Not IsModalDialog Then
            If WaitingForRevit Then
                e.Cancel = True
            Else
                If RedXClose Then
                    e.Cancel = True
                    SaveAndClose()
                End If
            End If
        End If
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' The event is disposed before the references are cleared, and the application-level
        ' reference to this window is dropped. Only modeless windows own these objects.
        DataContext = Nothing
        If Not IsModalDialog Then
            EditOpt.m_ExEvent.Dispose()
            EditOpt.m_ExEvent = Nothing
            EditOpt.m_Handler = Nothing
            ExtApp.thisApp.EditTransformOpt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The prompt appears only when the last check found changes that also passed validation. Edits
    ''' that are dirty but invalid go straight to a Close request with no prompt.
    ''' </summary>
    Private Sub SaveAndClose()
        RedXClose = False
        If IsDirty AndAlso IsValid Then
            If MessageBox.Show("Save changes to Transform Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                For Each cond As TransformOptCond In EditOpt.Conditions
                    ' Each rule is replaced by OptRule's rendering of it before the save request
                    ' is raised.
                    Dim rule As New OptRule(lspecFile, cond.Rule)
                    cond.Rule = rule.GetRuleString
                Next
                WaitingForRevit = True
                EditOpt.m_Handler.cond = Nothing
                EditOpt.m_Handler.request = EditTransOptRequest.SaveAndClose
                EditOpt.m_ExEvent.Raise()
            Else
                ' WaitingForRevit is not set on the Close paths. Because RedXClose is already
                ' False, the resulting Closing event is not cancelled anyway.
                EditOpt.m_Handler.cond = Nothing
                EditOpt.m_Handler.request = EditTransOptRequest.Close
                EditOpt.m_ExEvent.Raise()
            End If
        Else
            EditOpt.m_Handler.cond = Nothing
            EditOpt.m_Handler.request = EditTransOptRequest.Close
            EditOpt.m_ExEvent.Raise()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other requests, this one leaves m_Handler.cond as it is.
    ''' </summary>
    Private Sub btnPickAnotherTransformOption_Click(sender As Object, e As RoutedEventArgs)
        WaitingForRevit = True
        EditOpt.m_Handler.request = EditTransOptRequest.PickAnotherTransformOpt
        EditOpt.m_ExEvent.Raise()
    End Sub

    ' ========================================================================= '
    '   Command: Add New Condition Set
    ' ========================================================================= '

    Public ReadOnly Property AddCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property
    Private Function AddCondCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub AddCondCommand_Execute()
        ' The new condition starts with an empty rule and becomes the selection. Save then reports
        ' "'Rule' cannot be empty." until a rule is entered.
        Dim tCondition As New TransformOptCond(EditOpt, "")
        EditOpt.Conditions.Add(tCondition)
        SelCond = tCondition
    End Sub

    ' ========================================================================= '
    '   Command: Delete Condition Set
    ' ========================================================================= '

    Public ReadOnly Property DelCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property
    Private Function DelCondCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Deleting is disabled once the list is empty.
        If EditOpt.Conditions.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub DelCondCommand_Execute(ByVal cond As TransformOptCond)
        ' Removes the condition passed as the command parameter. SelCond is not changed here.
        EditOpt.Conditions.Remove(cond)
    End Sub

    ' ========================================================================= '
    '   Command: Save
    ' ========================================================================= '

    Public ReadOnly Property SaveCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Works in three passes: drop plane references to elements that are no longer valid, decide
    ''' whether anything differs from OriginalOpt, then validate each condition. It returns True
    ''' only when there are changes and they are valid.
    ''' </summary>
    Private Function SaveCommand_CanExecute() As Boolean

        ' If every condition was removed and the original had a single condition with an empty
        ' rule, this counts as unchanged. For example, deleting the blank starting condition of a
        ' new option does not enable Save.
        If EditOpt.Conditions.Count < 1 Then
            If OriginalOpt.Conditions.Count = 1 Then
                If String.IsNullOrEmpty(OriginalOpt.Conditions(0).Rule) Then
                    IsDirty = False
                    IsValid = True
                    ErrorMessage = ""
                    Return False
                End If
            End If
        End If

        ' IsValidObject is False once the Revit element is gone. Losing either rotation plane
        ' clears both, because the axis needs the pair. The Set flags are reset so validation asks
        ' for the axis or mirror plane again.
        For Each cond As TransformOptCond In EditOpt.Conditions
            If cond.RotatePlane1 IsNot Nothing Then
                If Not cond.RotatePlane1.IsValidObject Then
                    cond.RotatePlane1 = Nothing
                    cond.RotatePlane2 = Nothing
                    cond.RotatePlanesSet = False
                End If
            End If
            If cond.RotatePlane2 IsNot Nothing Then
                If Not cond.RotatePlane2.IsValidObject Then
                    cond.RotatePlane1 = Nothing
                    cond.RotatePlane2 = Nothing
                    cond.RotatePlanesSet = False
                End If
            End If
            If cond.MirrorPlane IsNot Nothing Then
                If Not cond.MirrorPlane.IsValidObject Then
                    cond.MirrorPlane = Nothing
                    cond.MirrorPlaneSet = False
                End If
            End If
        Next

        ' DoCheck becomes True at the first difference found. If the number of conditions differs,
        ' that alone makes the option dirty.
        Dim DoCheck As Boolean = False
        If EditOpt.Conditions.Count = OriginalOpt.Conditions.Count Then
            For i As Integer = 0 To EditOpt.Conditions.Count - 1
                ' Rules are compared trimmed and case-insensitively, so " Lot = A" matches "lot =
                ' a". The other fields must be exactly equal.
                If EditOpt.Conditions(i).Rule.ToLower.Trim = OriginalOpt.Conditions(i).Rule.ToLower.Trim AndAlso
                   EditOpt.Conditions(i).Translate = OriginalOpt.Conditions(i).Translate AndAlso
                   EditOpt.Conditions(i).X = OriginalOpt.Conditions(i).X AndAlso
                   EditOpt.Conditions(i).Y = OriginalOpt.Conditions(i).Y AndAlso
                   EditOpt.Conditions(i).Z = OriginalOpt.Conditions(i).Z AndAlso
                   EditOpt.Conditions(i).Rotate = OriginalOpt.Conditions(i).Rotate AndAlso
                   EditOpt.Conditions(i).RotateAngle = OriginalOpt.Conditions(i).RotateAngle AndAlso
                   EditOpt.Conditions(i).Mirror = OriginalOpt.Conditions(i).Mirror AndAlso
                   EditOpt.Conditions(i).Copy = OriginalOpt.Conditions(i).Copy Then

                    ' The non-short-circuit And evaluates both null tests, which is harmless here.
                    ' When both planes are set, they differ if either element is invalid or their
                    ' Ids differ. This check still matters after the cleanup pass, because
                    ' OriginalOpt's planes were not cleaned.
                    If EditOpt.Conditions(i).RotatePlane1 IsNot Nothing And OriginalOpt.Conditions(i).RotatePlane1 IsNot Nothing Then
                        If Not EditOpt.Conditions(i).RotatePlane1.IsValidObject OrElse Not OriginalOpt.Conditions(i).RotatePlane1.IsValidObject Then
                            DoCheck = True
                            Exit For
                        Else
                            If Not EditOpt.Conditions(i).RotatePlane1.Id.Equals(OriginalOpt.Conditions(i).RotatePlane1.Id) Then
                                DoCheck = True
                                Exit For
                            End If
                        End If
                    Else
                        ' Exactly one side has a plane, which counts as a change.
                        If EditOpt.Conditions(i).RotatePlane1 Is Nothing And OriginalOpt.Conditions(i).RotatePlane1 IsNot Nothing Then
                            DoCheck = True
                            Exit For
                        ElseIf EditOpt.Conditions(i).RotatePlane1 IsNot Nothing And OriginalOpt.Conditions(i).RotatePlane1 Is Nothing Then
                            DoCheck = True
                            Exit For
                        End If
                    End If

                    If EditOpt.Conditions(i).RotatePlane2 IsNot Nothing And OriginalOpt.Conditions(i).RotatePlane2 IsNot Nothing Then
                        If Not EditOpt.Conditions(i).RotatePlane2.IsValidObject OrElse Not OriginalOpt.Conditions(i).RotatePlane2.IsValidObject Then
                            DoCheck = True
                            Exit For
                        Else
                            If Not EditOpt.Conditions(i).RotatePlane2.Id.Equals(OriginalOpt.Conditions(i).RotatePlane2.Id) Then
                                DoCheck = True
                                Exit For
                            End If
                        End If
                    Else
                        If EditOpt.Conditions(i).RotatePlane2 Is Nothing And OriginalOpt.Conditions(i).RotatePlane2 IsNot Nothing Then
                            DoCheck = True
                            Exit For
                        ElseIf EditOpt.Conditions(i).RotatePlane2 IsNot Nothing And OriginalOpt.Conditions(i).RotatePlane2 Is Nothing Then
                            DoCheck = True
                            Exit For
                        End If
                    End If

                    If EditOpt.Conditions(i).MirrorPlane IsNot Nothing And OriginalOpt.Conditions(i).MirrorPlane IsNot Nothing Then
                        If Not EditOpt.Conditions(i).MirrorPlane.IsValidObject OrElse Not OriginalOpt.Conditions(i).MirrorPlane.IsValidObject Then
                            DoCheck = True
                            Exit For
                        Else
                            If Not EditOpt.Conditions(i).MirrorPlane.Id.Equals(OriginalOpt.Conditions(i).MirrorPlane.Id) Then
                                DoCheck = True
                                Exit For
                            End If
                        End If
                    Else
                        If EditOpt.Conditions(i).MirrorPlane Is Nothing And OriginalOpt.Conditions(i).MirrorPlane IsNot Nothing Then
                            DoCheck = True
                            Exit For
                        ElseIf EditOpt.Conditions(i).MirrorPlane IsNot Nothing And OriginalOpt.Conditions(i).MirrorPlane Is Nothing Then
                            DoCheck = True
                            Exit For
                        End If
                    End If

                Else
                    ' One of the scalar fields or the rule differs.
                    DoCheck = True
                    Exit For
                End If
            Next
        Else
            DoCheck = True
        End If
        ' With no differences, Save is disabled and no error is shown.
        If Not DoCheck Then
            IsDirty = False
            IsValid = True
            ErrorMessage = ""
            Return False
        Else
            IsDirty = True
        End If

        ' Conditions are checked in list order and the first failure returns at once. Only one
        ' problem is reported at a time, and IsDirty stays True.
        For Each cond As TransformOptCond In EditOpt.Conditions
            ' validate rule
            If String.IsNullOrEmpty(cond.Rule) Then
                IsValid = False
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            Else
                Dim rule As New OptRule(lspecFile, cond.Rule)
                ' ValidRule returns Nothing for a valid rule. Otherwise it returns the RulePart
                ' where the problem lies, and that part's DisplayText is quoted in the message.
                Dim test As RulePart = rule.ValidRule(lspecFile)
                If Not test Is Nothing Then
                    IsValid = False
                    ErrorMessage = "Rule error near ' " & test.DisplayText & " '"
                    Return False
                End If
            End If
            ' also need to validate extra data fields for those that are selected
            If Not (cond.Translate OrElse cond.Rotate OrElse cond.Mirror) Then
                ' if neither action is selected, ask to set one
                IsValid = False
                ErrorMessage = "Please set a transform action."
                Return False
            Else
                ' Translating by (0,0,0) is rejected. (0,0,5) passes because only one component
                ' needs to be nonzero.
                If cond.Translate AndAlso cond.X = 0 AndAlso cond.Y = 0 AndAlso cond.Z = 0 Then
                    IsValid = False
                    ErrorMessage = "Please set translation value."
                    Return False
                End If
                If cond.Rotate Then
                    ' The axis is checked before the angle, so a missing axis is reported even
                    ' when the angle is also 0.
                    If cond.RotatePlanesSet = False Then
                        IsValid = False
                        ErrorMessage = "Please set rotation axis."
                        Return False
                    ElseIf cond.RotateAngle = 0 Then
                        IsValid = False
                        ErrorMessage = "Please set rotation angle."
                        Return False
                    End If
                End If
                ' The mirror check needs only MirrorPlaneSet and ignores any other value.
                If cond.Mirror Then
                    If cond.MirrorPlaneSet = False Then
                        IsValid = False
                        ErrorMessage = "Please set mirror axis."
                        Return False
                    End If
                End If
            End If
        Next

        ' Reached only when every condition passed.
        IsValid = True
        ErrorMessage = ""
        Return True

    End Function
    Private Sub SaveCommand_Execute()
        ' Rules are normalised the same way as in SaveAndClose, so both save paths store the same
        ' rule form.
        For Each cond As TransformOptCond In EditOpt.Conditions
            Dim rule As New OptRule(lspecFile, cond.Rule)
            cond.Rule = rule.GetRuleString
        Next
        If IsModalDialog Then
            ' In modal mode the caller reads the edited EditOpt after ShowDialog returns True. In
            ' modeless mode the window stays open and the handler performs the Save request.
            Me.DialogResult = True
            Me.Close()
        Else
            WaitingForRevit = True
            EditOpt.m_Handler.cond = Nothing
            EditOpt.m_Handler.request = EditTransOptRequest.Save
            EditOpt.m_ExEvent.Raise()
        End If
    End Sub

    ' ========================================================================= '
    '   Command: Close
    ' ========================================================================= '

    Public ReadOnly Property CloseCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
        End Get
    End Property
    Private Function CloseCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub CloseCommand_Execute()
        ' A modal dialog is cancelled without comparing or prompting.
        If IsModalDialog Then
            Me.DialogResult = False
            Me.Close()
        Else
            ' Clicks are ignored while a request is pending, which matches Window_Closing.
            If WaitingForRevit Then Return
            SaveAndClose()
        End If
    End Sub

    ' ========================================================================= '
    '   New
    ' ========================================================================= '

    Public Sub New(ByVal v As View)

        InitializeComponent()
        ' EditOpt and OriginalOpt are separate new instances, so the window starts unchanged until
        ' a caller replaces them. Reading Conditions(0) requires a new TransformOpt to contain at
        ' least one condition.
        ActiveView = v
        EditOpt = New TransformOpt
        OriginalOpt = New TransformOpt
        SelCond = EditOpt.Conditions(0)
        ' The XAML binds to this window's own properties and commands.
        DataContext = Me

    End Sub


End Class
End Namespace
