' Window for editing an object option's rule, used either as a modal dialog or as a modeless
' window inside Revit. In modeless use, the refresh, pick, save and close actions store a request
' on m_Handler and raise m_ExEvent so the Revit API work runs in an external event, with
' WaitingForRevit set first on refresh, pick and save to block closing meanwhile.
' SaveCommand_CanExecute compares the edited rule with OriginalOpt and validates it, recording
' IsDirty and IsValid, which SaveAndClose later reads to decide whether to offer saving. Closing
' by the window's own close button is intercepted and routed through that same save-or-close path.
Imports System.ComponentModel
Imports System.Windows.Markup
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports System.Windows
Imports System.Windows.Input
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Forms
Imports LotSpec.Revit.Events
Imports LotSpec.Revit.Tools
Imports LotSpec.Revit.Helpers

Namespace Views
''' <summary>
''' Interaction logic for EditObjectOpt.xaml
''' </summary>
Partial Public Class EditObjectOpt
    Inherits System.Windows.Window

#Region " Dependency Properties "

    Public Shared ReadOnly IsActiveViewObjectOptProperty As DependencyProperty =
            DependencyProperty.Register("IsActiveViewObjectOpt", GetType(Boolean), GetType(EditObjectOpt))

    Public Property IsActiveViewObjectOpt() As Boolean
        Get
            Return CType(GetValue(IsActiveViewObjectOptProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsActiveViewObjectOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
        DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditObjectOpt))

    ''' <summary>
    ''' False by default, so the window behaves as modeless unless the caller sets this; it decides
    ''' whether Save, Close and the closing events use DialogResult or the external event.
    ''' </summary>
    Public Property IsModalDialog() As Boolean
        Get
            Return CType(GetValue(IsModalDialogProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsModalDialogProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowSelectedObjectCountProperty As DependencyProperty =
            DependencyProperty.Register("ShowSelectedObjectCount", GetType(Boolean), GetType(EditObjectOpt))

    Public Property ShowSelectedObjectCount() As Boolean
        Get
            Return CType(GetValue(ShowSelectedObjectCountProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowSelectedObjectCountProperty, value)
        End Set
    End Property

    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
            DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditObjectOpt))

    ''' <summary>
    ''' While True, a modeless close attempt is cancelled and the Close command does nothing.
    ''' </summary>
    Public Property WaitingForRevit() As Boolean
        Get
            Return CType(GetValue(WaitingForRevitProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditObjectOpt))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelElemCountProperty As DependencyProperty =
            DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditObjectOpt))

    Public Property SelElemCount() As Integer
        Get
            Return GetValue(SelElemCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelElemCountProperty, value)
        End Set
    End Property

    ' EditOpt
    ''' <summary>
    ''' EditOpt Dependency Property
    ''' </summary>
    Public Shared ReadOnly EditOptProperty As DependencyProperty =
            DependencyProperty.Register("EditOpt", GetType(ObjectOpt), GetType(EditObjectOpt))

    ''' <summary>
    ''' Gets or sets the EditOpt property.  This dependency property 
    ''' indicates what is being edited in this view.
    ''' </summary>
    Public Property EditOpt() As ObjectOpt
        Get
            Return CType(GetValue(EditOptProperty), ObjectOpt)
        End Get
        Set(ByVal value As ObjectOpt)
            SetValue(EditOptProperty, value)
        End Set
    End Property

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Both must be supplied by the caller for modeless use; when a modeless window closes,
    ''' m_ExEvent is disposed and both references are released.
    ''' </summary>
    Public m_Handler As EditObjectOptHandler        ' IExternalEventHandler
    Public m_ExEvent As ExternalEvent               ' Event to get Revit Api context
    Public ActiveView As View
    ''' <summary>
    ''' Spec file path that rules are parsed and validated against; the constructor does not set it.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' True until SaveAndClose runs; while True, a modeless close attempt is cancelled and turned
    ''' into a save-or-close request, and once False the next close goes through.
    ''' </summary>
    Public RedXClose As Boolean = True
    ''' <summary>
    ''' Written only by SaveCommand_CanExecute, so these reflect the last time WPF queried the Save
    ''' command.
    ''' </summary>
    Public IsDirty As Boolean = False
    Public IsValid As Boolean = False
    ''' <summary>
    ''' Its rule is the baseline that EditOpt.Rule is compared with to detect a change.
    ''' </summary>
    Public OriginalOpt As ObjectOpt

#End Region

#Region " Form Code "

    ''' <summary>
    ''' Refresh Labels throughout the view.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshLabels()

        ' Set before raising so the window refuses to close while the request is pending.
        WaitingForRevit = True

        ' Set the request and raise the ExternalEvent
        m_Handler.request = EditObjectOptRequest.RefreshLabels
        m_ExEvent.Raise()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        ' Labels are refreshed through Revit only for a modeless window, and only once it has
        ' loaded.
        If Not IsModalDialog Then
            ' Wait until loaded to try this
            RefreshLabels()
        End If

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)

        ' A modal window closes normally; a modeless one cannot close while a request is pending,
        ' and a first close attempt is cancelled and handed to SaveAndClose.
        If Not IsModalDialog Then
            If WaitingForRevit Then
                e.Cancel = True
                Return
            End If

            If RedXClose Then
                e.Cancel = True
                SaveAndClose()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clear some references.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Window_Closed(sender As Object, e As EventArgs)

        ' Detaches bindings from this window in both modes.
        Me.DataContext = Nothing

        ' Only do stuff like this if doing a modeless dialog.
        If Not IsModalDialog Then
            m_ExEvent.Dispose()
            m_ExEvent = Nothing
            m_Handler = Nothing

            ' Clears the application's reference so it no longer points at a closed window.
            ExtApp.thisApp.EditObjectOpt = Nothing
        End If

    End Sub

    Private Sub SaveAndClose()

        ' Cleared first so that when the close later goes through, Window_Closing lets it pass
        ' instead of calling this method again.
        RedXClose = False

        ' Only change values if they've been modified already
        If IsDirty And IsValid Then
            ' Ask to save or not
            If MessageBox.Show("Save changes to Object Option?", "Save?",
                  MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

                ' Reformat the rule
                Dim rule As OptRule = New OptRule(lspecFile, EditOpt.Rule)
                ' The rule is reformatted before the save request so the stored string is in
                ' OptRule's form.
                EditOpt.Rule = rule.GetRuleString()

                WaitingForRevit = True

                ' Set the request and raise the ExternalEvent
                m_Handler.request = EditObjectOptRequest.SaveAndClose
                m_ExEvent.Raise()

            Else
                ' Set the request and raise the ExternalEvent
                m_Handler.request = EditObjectOptRequest.Close
                ' Declining the save still sends a close request, so the edits are dropped rather
                ' than kept.
                m_ExEvent.Raise()
            End If
        Else

            ' Set the request and raise the ExternalEvent
            m_Handler.request = EditObjectOptRequest.Close
            m_ExEvent.Raise()

        End If

    End Sub

    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)

        Dim form As RuleBuilder = New RuleBuilder(lspecFile)
        ' The builder works on a parsed copy of the current rule, together with the option groups
        ' read from the spec file.
        form.Rule = New OptRule(lspecFile, EditOpt.Rule)
        form.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

        Dim blnReturn As Boolean? = form.ShowDialog()
        ' Comparing a Nullable Boolean with True gives Nothing when the dialog returned no result,
        ' which If treats as False, so the rule changes only on an explicit True.
        If blnReturn = True Then
            EditOpt.Rule = form.Rule.GetRuleString()
        End If

        tbRule.Focus()

    End Sub

    Private Sub btnPickAnotherObjectOption_Click(sender As Object, e As RoutedEventArgs)

        ' Blocks closing until Revit has handled the pick request.
        WaitingForRevit = True

        ' Set the request and raise the ExternalEvent
        m_Handler.request = EditObjectOptRequest.PickAnotherObjectOpt
        m_ExEvent.Raise()

    End Sub

    Public ReadOnly Property SaveCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf SaveCommand_Execute,
                                    AddressOf SaveCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' For example, an original rule " Lot = A " and an edited rule "lot = a" compare equal after
    ''' trimming and lowercasing, so the command stays disabled and nothing counts as dirty.
    ''' </summary>
    Private Function SaveCommand_CanExecute(obj As Object) As Boolean

        ' Only change values if they've been modified already
        If EditOpt.Rule.Trim().ToLower() = OriginalOpt.Rule.Trim().ToLower() Then
            IsDirty = False
            IsValid = True
            ErrorMessage = ""
            Return False
        End If

        IsDirty = True

        ' Is the rule valid?
        Dim or1 As OptRule = New OptRule(lspecFile, EditOpt.Rule.Trim())
        ' ValidRule returns the part of the rule where checking failed, or Nothing when the rule
        ' is valid; a failure also clears IsValid so SaveAndClose will not offer to save.
        Dim rp As RulePart = or1.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            IsValid = False
            ErrorMessage = "Rule error near ' " + rp.DisplayText + " '"
            Return False
        End If

        IsValid = True
        ErrorMessage = ""
        Return True

    End Function

    Private Sub SaveCommand_Execute(obj As Object)

        ' Reformat the rule
        Dim OptRule As OptRule = New OptRule(lspecFile, EditOpt.Rule)
        EditOpt.Rule = OptRule.GetRuleString()

        ' A modal dialog returns True to its caller, while a modeless window sends a Save request
        ' and stays open.
        If IsModalDialog Then
            DialogResult = True
            Close()
        Else

            WaitingForRevit = True

            ' Set the request and raise the ExternalEvent
            m_Handler.request = EditObjectOptRequest.Save
            m_ExEvent.Raise()

        End If
    End Sub

    Public ReadOnly Property CloseCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CloseCommand_Execute,
                                    AddressOf CloseCommand_CanExecute)
        End Get
    End Property

    Private Function CloseCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CloseCommand_Execute(oo As ObjectOpt)

        ' A modal dialog returns False without saving; a modeless one ignores the command while a
        ' request is pending and otherwise goes through the same save prompt as the close button.
        If IsModalDialog Then
            DialogResult = False
            Close()
        Else

            If WaitingForRevit Then
                Return
            End If

            SaveAndClose()

        End If
    End Sub


    Public Sub New(ByVal v As View)

        ' Call InitializeComponent here.
        InitializeComponent()

        ' EditOpt and OriginalOpt start as empty objects, and DataContext is set to the window so
        ' its properties and commands are the binding source.
        ActiveView = v
        EditOpt = New ObjectOpt()
        OriginalOpt = New ObjectOpt()

        ShowSelectedObjectCount = True

        ' Set DataContext here
        Me.DataContext = Me
    End Sub

#End Region

End Class
End Namespace
