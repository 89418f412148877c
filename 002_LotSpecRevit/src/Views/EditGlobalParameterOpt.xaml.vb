' Dialog for editing a global parameter option's list of conditions, each pairing a rule with a
' value. The add and delete commands change the bound EditOpt's Conditions collection directly.
' The OK command stays disabled until every condition has a non-empty rule that parses against the
' spec file and a non-empty value. On OK each rule is rewritten in its formatted form before the
' dialog returns True, while Cancel returns False.
Imports System
Imports System.Windows.Controls
Imports System.Windows.Automation
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.Windows
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.ComponentModel
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports LotSpec.Revit.Tools
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers

Namespace Views
''' <summary>
''' Interaction logic for EditGlobalParameterOpt.xaml
''' </summary>
Partial Public Class EditGlobalParameterOpt
    Inherits System.Windows.Window

#Region " Dependency Properties "

    ''' <summary>
    ''' Holds the message for the first validation failure found by OkCommand_CanExecute, or an
    ''' empty string when the conditions pass.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditGlobalParameterOpt))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    ' EditOpt
    ''' <summary>
    ''' EditOpt Dependency Property
    ''' </summary>
    Public Shared ReadOnly EditOptProperty As DependencyProperty =
            DependencyProperty.Register("EditOpt", GetType(GlobalParameterOpt), GetType(EditGlobalParameterOpt))

    ''' <summary>
    ''' Gets or sets the EditOpt property.  This dependency property 
    ''' indicates what is being edited in this view.
    ''' </summary>
    Public Property EditOpt() As GlobalParameterOpt
        Get
            Return CType(GetValue(EditOptProperty), GlobalParameterOpt)
        End Get
        Set(ByVal value As GlobalParameterOpt)
            SetValue(EditOptProperty, value)
        End Set
    End Property

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Path of the spec file that rules are parsed and checked against; the constructor does not
    ''' set it, so the caller must assign it before the OK command is evaluated.
    ''' </summary>
    Public lspecFile As String
    Public OriginalOpt As GlobalParameterOpt

#End Region

#Region " Commands "

    ''' <summary>
    ''' Each read returns a new RelayCommand wired to the handlers below, rather than a shared
    ''' instance.
    ''' </summary>
    Public ReadOnly Property AddCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf AddCondCommand_Execute,
                                    AddressOf AddCondCommand_CanExecute)
        End Get
    End Property

    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The new condition starts with an empty rule and becomes the selected one, so OK stays
    ''' disabled until the user fills it in.
    ''' </summary>
    Private Sub AddCondCommand_Execute()
        Dim goc As GlobalParameterOptCond = New GlobalParameterOptCond(EditOpt, "")
        EditOpt.Conditions.Add(goc)
        EditOpt.SelCond = goc
    End Sub

    Public ReadOnly Property DelCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf DelCondCommand_Execute,
                                    AddressOf DelCondCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Deletion is allowed whenever at least one condition exists; which condition goes is decided
    ''' by the parameter passed to Execute.
    ''' </summary>
    Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
        If EditOpt.Conditions.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Private Sub DelCondCommand_Execute(cond As GlobalParameterOptCond)
        EditOpt.Conditions.Remove(cond)
    End Sub

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute,
                                    AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Acts as a validation pass each time WPF re-queries the command, and it also writes
    ''' ErrorMessage, so the shown message follows the user's edits. With no conditions the option
    ''' is accepted as it is.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean

        If EditOpt.Conditions.Count < 1 Then
            ErrorMessage = ""
            Return True

        Else
            ' Checks stop at the first failure, so only one message shows at a time; for example a
            ' condition with a valid rule and an empty value yields "'Value' cannot be empty."
            For Each goc In EditOpt.Conditions

                If String.IsNullOrEmpty(goc.Rule) Then
                    ErrorMessage = "'Rule' cannot be empty."
                    Return False
                End If

                Dim or1 As OptRule = New OptRule(lspecFile, goc.Rule)
                ' ValidRule returns the part of the rule where checking failed, or Nothing when
                ' the whole rule is valid.
                Dim rp As RulePart = or1.ValidRule(lspecFile)
                If rp IsNot Nothing Then
                    ErrorMessage = "Rule error near ' " + rp.DisplayText + " '"
                    Return False
                End If

                If String.IsNullOrEmpty(goc.OptValue) Then
                    ErrorMessage = "'Value' cannot be empty."
                    Return False
                End If
            Next

            ErrorMessage = ""
            Return True

        End If

    End Function

    Private Sub OkCommand_Execute()

        ' Reformat each rule.
        For Each goc In EditOpt.Conditions
            ' Each rule is parsed again and replaced by the string OptRule produces for it, so
            ' stored rules share one consistent form.
            Dim OptRule As OptRule = New OptRule(lspecFile, goc.Rule)
            goc.Rule = OptRule.GetRuleString()
        Next

        ' Setting DialogResult makes the caller's ShowDialog return True.
        DialogResult = True
        Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute,
                                    AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute()

        ' Setting DialogResult makes the caller's ShowDialog return False.
        DialogResult = False
        Close()

    End Sub

#End Region

#Region " Form Code "

    Public Sub New(ByVal _EditOpt As GlobalParameterOpt)

        ' Call InitializeComponent here.
        InitializeComponent()

        ' EditOpt is assigned before DataContext points at the window itself, so bindings to
        ' EditOpt, ErrorMessage and the command properties all resolve against this instance.
        EditOpt = _EditOpt

        ' Set DataContext here
        Me.DataContext = Me
    End Sub

#End Region

End Class
End Namespace
