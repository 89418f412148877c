' Backs a WPF window that edits a scope box option: a list of conditions, each pairing a rule
' string with two 'From' and two 'To' reference planes whose line intersections give points. As a
' modal dialog it only edits and returns a DialogResult. Otherwise every action that needs Revit
' (refreshing labels, picking another scope box, saving, closing) is sent by filling fields on
' ScopeBoxOpt.m_Handler and raising ScopeBoxOpt.m_ExEvent, with WaitingForRevit set first so
' saving and closing are held off. SaveCommand_CanExecute repairs plane points, detects changes
' against OriginalScopeBoxOpt and validates, leaving IsDirty, IsValid and ErrorMessage for the
' close path.
Imports LotSpec.Revit
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Common.Models
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace Global.LotSpec.Revit.Views
    Partial Public Class EditScopeBoxOpt
        ''' <summary>
        ''' View handed over in the constructor and passed to the handler as v on Close and
        ''' SaveAndClose requests only.
        ''' </summary>
        Public ActiveView As Autodesk.Revit.DB.View
        ''' <summary>
        ''' Passed to every OptRule built here, both for validating rules and for converting them to
        ''' their stored string.
        ''' </summary>
        Public lspecFile As String
        ''' <summary>
        ''' True until CloseViaHandler runs, so the first close by the title-bar X is turned into a
        ''' handler request and cancelled, and a later Close call goes through.
        ''' </summary>
        Public RedXClose As Boolean = True
        ''' <summary>
        ''' Set only by SaveCommand_CanExecute; CloseViaHandler offers to save only when this and
        ''' IsValid are both True.
        ''' </summary>
        Public IsDirty As Boolean = False
        Public IsValid As Boolean = False

        ''' <summary>
        ''' Snapshot that change detection compares against; replaced with a copy of the conditions
        ''' after each modeless save.
        ''' </summary>
        Public OriginalScopeBoxOpt As ScopeBoxOpt

        ''' <summary>
        ''' Registered without metadata, so these properties start at the type default: False for
        ''' the Booleans and Nothing for the rest.
        ''' </summary>
        Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
        DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditScopeBoxOpt))
        Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
         DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditScopeBoxOpt))
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
          DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditScopeBoxOpt))
        Public Shared ReadOnly ScopeBoxOptProperty As DependencyProperty =
           DependencyProperty.Register("ScopeBoxOpt", GetType(ScopeBoxOpt), GetType(EditScopeBoxOpt))
        Public Shared ReadOnly SelCondProperty As DependencyProperty =
         DependencyProperty.Register("SelCond", GetType(ScopeBoxOptCond), GetType(EditScopeBoxOpt))

        Public Property IsModalDialog() As Boolean
            Get
                Return GetValue(IsModalDialogProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsModalDialogProperty, value)
            End Set
        End Property
        Public Property WaitingForRevit() As Boolean
            Get
                Return GetValue(WaitingForRevitProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WaitingForRevitProperty, value)
            End Set
        End Property
        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property
        Public Property ScopeBoxOpt() As ScopeBoxOpt
            Get
                Return GetValue(ScopeBoxOptProperty)
            End Get
            Set(ByVal value As ScopeBoxOpt)
                SetValue(ScopeBoxOptProperty, value)
            End Set
        End Property
        Public Property SelCond() As ScopeBoxOptCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(ByVal value As ScopeBoxOptCond)
                SetValue(SelCondProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Asks the handler to refresh the displayed labels; does nothing in modal mode, where no
        ''' handler request is made.
        ''' </summary>
        Private Sub RefreshLabels()
            If IsModalDialog Then Return
            WaitingForRevit = True
            ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
            ScopeBoxOpt.m_Handler.sboc = Nothing
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels
            ScopeBoxOpt.m_ExEvent.Raise()
        End Sub
        ''' <summary>
        ''' Selects the first condition, if there is one, before the first refresh so the editor
        ''' opens on it.
        ''' </summary>
        Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If ScopeBoxOpt.Conditions.Count > 0 Then SelCond = ScopeBoxOpt.Conditions.Item(0)
            RefreshLabels()
        End Sub
        ''' <summary>
        ''' Modal dialogs close normally. Otherwise a close is refused while a Revit request is
        ''' pending, and the first X close is cancelled and handed to CloseViaHandler instead.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
            If IsModalDialog Then Return
            If WaitingForRevit Then
                e.Cancel = True
                Return
            End If
            If Not RedXClose Then Return
            CloseViaHandler()
            e.Cancel = True
        End Sub
        ''' <summary>
        ''' Clears RedXClose first so the close that follows is not routed here again. Only an edit
        ''' that is both dirty and valid prompts; Yes sends SaveAndClose, while No, or an edit that
        ''' is unchanged or invalid, sends a plain Close that drops the edits.
        ''' </summary>
        Private Sub CloseViaHandler()
            RedXClose = False
            If IsDirty AndAlso IsValid Then
                If MessageBox.Show("Save changes to Scope Box Option?", "Save?",
                  MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    WaitingForRevit = True
                    ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
                    ScopeBoxOpt.m_Handler.sboc = Nothing
                    ScopeBoxOpt.m_Handler.v = ActiveView
                    ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SaveAndClose
                    ScopeBoxOpt.m_ExEvent.Raise()
                Else
                    WaitingForRevit = True
                    ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
                    ScopeBoxOpt.m_Handler.sboc = Nothing
                    ScopeBoxOpt.m_Handler.v = ActiveView
                    ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Close
                    ScopeBoxOpt.m_ExEvent.Raise()
                End If
            Else
                WaitingForRevit = True
                ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
                ScopeBoxOpt.m_Handler.sboc = Nothing
                ScopeBoxOpt.m_Handler.v = ActiveView
                ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Close
                ScopeBoxOpt.m_ExEvent.Raise()
            End If
        End Sub
        ''' <summary>
        ''' DataContext is cleared before anything else to detach the bindings. In modeless mode the
        ''' external event is disposed and this window's references, including the application's
        ''' EditScopeBoxOpt slot, are set to Nothing.
        ''' </summary>
        Private Sub Window_Closed(sender As Object, e As EventArgs)
            DataContext = Nothing
            If IsModalDialog Then Return
            ScopeBoxOpt.m_ExEvent.Dispose()
            ScopeBoxOpt.m_ExEvent = Nothing
            ScopeBoxOpt.m_Handler = Nothing
            ExtApp.thisApp.EditScopeBoxOpt = Nothing
        End Sub

        ''' <summary>
        ''' Hands picking a different scope box to Revit through the handler; no view is passed with
        ''' this request.
        ''' </summary>
        Private Sub btnPickAnotherScopeBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            WaitingForRevit = True
            ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
            ScopeBoxOpt.m_Handler.sboc = Nothing
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.PickAnotherScopeBox
            ScopeBoxOpt.m_ExEvent.Raise()
        End Sub

        ''' <summary>
        ''' Each read builds a new RelayCommand; the same holds for DelCondCommand, SaveCommand and
        ''' CloseCommand.
        ''' </summary>
        Public ReadOnly Property AddCondCommand() As ICommand
            Get
                Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' A new condition is allowed only once the first condition has both its From and To planes
        ''' set; with no conditions it is always allowed.
        ''' </summary>
        Private Function AddCondCommand_CanExecute(ByVal obj As Object) As Boolean
            If ScopeBoxOpt.Conditions.Count > 0 Then
                If Not ScopeBoxOpt.Conditions.Item(0).FromPlanesSet OrElse
                   Not ScopeBoxOpt.Conditions.Item(0).ToPlanesSet Then Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' The new condition starts with an empty rule and is selected so the editor shows it at
        ''' once.
        ''' </summary>
        Private Sub AddCondCommand_Execute()
            Dim NewSBOC As New ScopeBoxOptCond(ScopeBoxOpt, "")
            ScopeBoxOpt.Conditions.Add(NewSBOC)
            SelCond = NewSBOC
        End Sub
        Public ReadOnly Property DelCondCommand() As ICommand
            Get
                Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
            End Get
        End Property
        Private Function DelCondCommand_CanExecute(ByVal obj As Object) As Boolean
            If ScopeBoxOpt.Conditions.Count > 0 Then Return True
            Return False
        End Function
        ''' <summary>
        ''' The parameter is the condition to remove; labels are refreshed afterwards so the display
        ''' matches the shortened list.
        ''' </summary>
        Private Sub DelCondCommand_Execute(ByVal sboc As ScopeBoxOptCond)
            ScopeBoxOpt.Conditions.Remove(sboc)
            RefreshLabels()
        End Sub

        Public ReadOnly Property SaveCommand() As ICommand
            Get
                Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Called repeatedly by WPF, and it changes state on every call: it clears bad plane
        ''' references, updates stored points, may request a label refresh, and sets IsDirty,
        ''' IsValid and ErrorMessage. It returns False while waiting on Revit, when nothing has
        ''' changed, or when any rule or plane check fails.
        ''' </summary>
        Private Function SaveCommand_CanExecute() As Boolean
            If WaitingForRevit Then Return False
            Dim planesUpdated As Boolean = False
            ' For each condition a plane pair is cleared when either plane is set but no longer a
            ' valid object, for example because it was deleted in the model; the pair's set flag
            ' and stored point are reset too.
            For Each sboc In ScopeBoxOpt.Conditions
                '---check to see if Ref Planes still valid
                If sboc.FromPlane1 IsNot Nothing AndAlso Not sboc.FromPlane1.IsValidObject OrElse (sboc.FromPlane2 IsNot Nothing AndAlso
                    Not sboc.FromPlane2.IsValidObject) Then sboc.FromPlane1 = Nothing : sboc.FromPlane2 = Nothing : sboc.FromPlanesSet = False : sboc.xyzFrom = Nothing : planesUpdated = True
                If sboc.ToPlane1 IsNot Nothing AndAlso Not sboc.ToPlane1.IsValidObject OrElse (sboc.ToPlane2 IsNot Nothing AndAlso
                    Not sboc.ToPlane2.IsValidObject) Then sboc.ToPlane1 = Nothing : sboc.ToPlane2 = Nothing : sboc.ToPlanesSet = False : sboc.xyzTo = Nothing : planesUpdated = True

                ' The points are recomputed from the live planes on every call rather than trusted
                ' from xyzFrom and xyzTo.
                Dim FromXYZ As Autodesk.Revit.DB.XYZ : Dim ToXYZ As Autodesk.Revit.DB.XYZ
                FromXYZ = Nothing : ToXYZ = Nothing
                '---get new From and To points from Ref Planes
                If sboc.FromPlane1 IsNot Nothing AndAlso sboc.FromPlane1.IsValidObject AndAlso
                sboc.FromPlane2 IsNot Nothing AndAlso sboc.FromPlane2.IsValidObject Then
                    ' If the two plane lines do not intersect, GetIntersect gives Nothing and the
                    ' whole From pair is cleared, the same as an invalid plane.
                    FromXYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2))
                    If FromXYZ Is Nothing Then sboc.FromPlane1 = Nothing : sboc.FromPlane2 = Nothing : sboc.FromPlanesSet = False : sboc.xyzFrom = Nothing : planesUpdated = True
                End If
                If sboc.ToPlane1 IsNot Nothing AndAlso sboc.ToPlane1.IsValidObject AndAlso
                sboc.ToPlane2 IsNot Nothing AndAlso sboc.ToPlane2.IsValidObject Then
                    ToXYZ = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2))
                    If ToXYZ Is Nothing Then sboc.ToPlane1 = Nothing : sboc.ToPlane2 = Nothing : sboc.ToPlanesSet = False : sboc.xyzTo = Nothing : planesUpdated = True
                End If

                '---check for 'From' same as 'To'
                If FromXYZ IsNot Nothing AndAlso ToXYZ IsNot Nothing AndAlso
               FromXYZ.ToString = ToXYZ.ToString Then
                    ' When the From and To points have the same text form the positions count as
                    ' identical, and both pairs are cleared.
                    sboc.FromPlane1 = Nothing : sboc.FromPlane2 = Nothing : sboc.FromPlanesSet = False : sboc.xyzFrom = Nothing
                    sboc.ToPlane1 = Nothing : sboc.ToPlane2 = Nothing : sboc.ToPlanesSet = False : sboc.xyzTo = Nothing
                    planesUpdated = True : FromXYZ = Nothing : ToXYZ = Nothing
                End If
                ' The stored points are replaced only when the new one differs in text form, so an
                ' unchanged point does not set planesUpdated and trigger a refresh.
                If FromXYZ IsNot Nothing AndAlso (sboc.xyzFrom Is Nothing OrElse FromXYZ.ToString <> sboc.xyzFrom.ToString) Then sboc.xyzFrom = FromXYZ : planesUpdated = True
                If ToXYZ IsNot Nothing AndAlso (sboc.xyzTo Is Nothing OrElse ToXYZ.ToString <> sboc.xyzTo.ToString) Then sboc.xyzTo = ToXYZ : planesUpdated = True
            Next
            If planesUpdated Then RefreshLabels()
            ' A list emptied from an original holding one condition with an empty rule counts as
            ' unchanged and valid.
            If ScopeBoxOpt.Conditions.Count < 1 AndAlso OriginalScopeBoxOpt.Conditions.Count = 1 AndAlso
                String.IsNullOrEmpty(OriginalScopeBoxOpt.Conditions.Item(0).Rule) Then IsDirty = False : IsValid = True : ErrorMessage = "" : Return False

            Dim hasChanged As Boolean = False
            ' With equal counts the conditions are compared by position; a different count is
            ' always dirty without further checks.
            If ScopeBoxOpt.Conditions.Count = OriginalScopeBoxOpt.Conditions.Count Then
                For i = 0 To ScopeBoxOpt.Conditions.Count - 1
                    ' Rules are compared ignoring case and surrounding spaces, so 'Lot = 1 ' and
                    ' 'lot = 1' match.
                    If ScopeBoxOpt.Conditions.Item(i).Rule.ToLower.Trim <> OriginalScopeBoxOpt.Conditions.Item(i).Rule.ToLower.Trim Then hasChanged = True : Exit For

                    ' Each of the four planes is compared the same way: both present must be valid
                    ' and share an Id, while present against absent counts as a change. The first
                    ' difference ends the loop.
                    If ScopeBoxOpt.Conditions.Item(i).FromPlane1 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane1 IsNot Nothing Then
                        If Not ScopeBoxOpt.Conditions.Item(i).FromPlane1.IsValidObject Or Not OriginalScopeBoxOpt.Conditions.Item(i).FromPlane1.IsValidObject Then hasChanged = True : Exit For
                        If Not ScopeBoxOpt.Conditions.Item(i).FromPlane1.Id.Equals(OriginalScopeBoxOpt.Conditions.Item(i).FromPlane1.Id) Then hasChanged = True : Exit For
                    Else
                        If ScopeBoxOpt.Conditions.Item(i).FromPlane1 Is Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane1 IsNot Nothing Then hasChanged = True : Exit For
                        If ScopeBoxOpt.Conditions.Item(i).FromPlane1 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane1 Is Nothing Then hasChanged = True : Exit For
                    End If
                    If ScopeBoxOpt.Conditions.Item(i).FromPlane2 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane2 IsNot Nothing Then
                        If Not ScopeBoxOpt.Conditions.Item(i).FromPlane2.IsValidObject Or Not OriginalScopeBoxOpt.Conditions.Item(i).FromPlane2.IsValidObject Then hasChanged = True : Exit For
                        If Not ScopeBoxOpt.Conditions.Item(i).FromPlane2.Id.Equals(OriginalScopeBoxOpt.Conditions.Item(i).FromPlane2.Id) Then hasChanged = True : Exit For
                    Else
                        If ScopeBoxOpt.Conditions.Item(i).FromPlane2 Is Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane2 IsNot Nothing Then hasChanged = True : Exit For
                        If ScopeBoxOpt.Conditions.Item(i).FromPlane2 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).FromPlane2 Is Nothing Then hasChanged = True : Exit For
                    End If
                    If ScopeBoxOpt.Conditions.Item(i).ToPlane1 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane1 IsNot Nothing Then
                        If Not ScopeBoxOpt.Conditions.Item(i).ToPlane1.IsValidObject Or Not OriginalScopeBoxOpt.Conditions.Item(i).ToPlane1.IsValidObject Then hasChanged = True : Exit For
                        If Not ScopeBoxOpt.Conditions.Item(i).ToPlane1.Id.Equals(OriginalScopeBoxOpt.Conditions.Item(i).ToPlane1.Id) Then hasChanged = True : Exit For
                    Else
                        If ScopeBoxOpt.Conditions.Item(i).ToPlane1 Is Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane1 IsNot Nothing Then hasChanged = True : Exit For
                        If ScopeBoxOpt.Conditions.Item(i).ToPlane1 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane1 Is Nothing Then hasChanged = True : Exit For
                    End If
                    If ScopeBoxOpt.Conditions.Item(i).ToPlane2 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane2 IsNot Nothing Then
                        If Not ScopeBoxOpt.Conditions.Item(i).ToPlane2.IsValidObject Or Not OriginalScopeBoxOpt.Conditions.Item(i).ToPlane2.IsValidObject Then hasChanged = True : Exit For
                        If Not ScopeBoxOpt.Conditions.Item(i).ToPlane2.Id.Equals(OriginalScopeBoxOpt.Conditions.Item(i).ToPlane2.Id) Then hasChanged = True : Exit For
                    Else
                        If ScopeBoxOpt.Conditions.Item(i).ToPlane2 Is Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane2 IsNot Nothing Then hasChanged = True : Exit For
                        If ScopeBoxOpt.Conditions.Item(i).ToPlane2 IsNot Nothing And OriginalScopeBoxOpt.Conditions.Item(i).ToPlane2 Is Nothing Then hasChanged = True : Exit For
                    End If
                Next
                ' No difference means the form is neither dirty nor in error, and Save stays
                ' disabled.
                If Not hasChanged Then IsDirty = False : IsValid = True : ErrorMessage = "" : Return False
                IsDirty = True
            Else
                IsDirty = True
            End If
            ' Every rule must be non-empty and parse; ValidRule returns the failing RulePart, or
            ' Nothing when the rule is valid.
            For Each scap In ScopeBoxOpt.Conditions
                If String.IsNullOrEmpty(scap.Rule) Then
                    IsValid = False
                    ErrorMessage = "'Rule' cannot be empty."
                    Return False
                End If
                Dim rule As New OptRule(lspecFile, scap.Rule)
                Dim rp As RulePart = rule.ValidRule(lspecFile)
                If rp IsNot Nothing Then
                    IsValid = False
                    ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
                    Return False
                End If
            Next
            ' ctr makes the first condition special: when it is the only one, it may have neither
            ' pair set.
            Dim ctr As Integer = 0
            For Each scap In ScopeBoxOpt.Conditions
                ctr += 1
                If ctr = 1 AndAlso ScopeBoxOpt.Conditions.Count = 1 AndAlso
                Not scap.FromPlanesSet AndAlso Not scap.ToPlanesSet Then
                    Continue For
                End If
                ' Every other condition needs both pairs, so a condition with only its From pair
                ' set fails here.
                If Not scap.FromPlanesSet OrElse Not scap.ToPlanesSet Then
                    IsValid = False
                    ErrorMessage = "'From' and 'To' Planes must be set."
                    Return False
                End If
            Next
            IsValid = True
            ErrorMessage = ""
            Return True
        End Function
        ''' <summary>
        ''' Each rule is rewritten to the string form OptRule produces before the result is returned
        ''' or sent to Revit.
        ''' </summary>
        Private Sub SaveCommand_Execute()
            '---convert rule to string
            For Each scap In ScopeBoxOpt.Conditions
                Dim rule As New OptRule(lspecFile, scap.Rule)
                scap.Rule = rule.GetRuleString
            Next
            ' A modal dialog ends here with DialogResult True; the caller reads ScopeBoxOpt.
            If IsModalDialog Then
                DialogResult = True
                Me.Close()
                Return
            End If
            WaitingForRevit = True
            ScopeBoxOpt.m_Handler.sbo = ScopeBoxOpt
            ScopeBoxOpt.m_Handler.sboc = Nothing
            ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.Save
            ScopeBoxOpt.m_ExEvent.Raise()
            ' A new snapshot is built from the current conditions, sharing the same plane objects,
            ' so later change detection compares against what was just sent for saving; the
            ' request itself only runs once Revit processes the event.
            Dim keepScopeBoxOpt As New ScopeBoxOpt
            keepScopeBoxOpt.Conditions = New ObservableCollection(Of ScopeBoxOptCond)
            For Each sbo In ScopeBoxOpt.Conditions
                Dim cond As New ScopeBoxOptCond(keepScopeBoxOpt, "")
                cond.Rule = sbo.Rule
                cond.FromPlane1 = sbo.FromPlane1
                cond.FromPlane2 = sbo.FromPlane2
                cond.ToPlane1 = sbo.ToPlane1
                cond.ToPlane2 = sbo.ToPlane2
                keepScopeBoxOpt.Conditions.Add(cond)
            Next
            OriginalScopeBoxOpt = keepScopeBoxOpt
        End Sub
        Public ReadOnly Property CloseCommand() As ICommand
            Get
                Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Always enabled; modeless closes while a request is pending are ignored in
        ''' CloseCommand_Execute.
        ''' </summary>
        Private Function CloseCommand_CanExecute() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' A modal dialog is cancelled with DialogResult False and skips the save prompt.
        ''' </summary>
        Private Sub CloseCommand_Execute()
            If IsModalDialog Then
                DialogResult = False
                Me.Close()
                Return
            End If
            If WaitingForRevit Then Return
            CloseViaHandler()
        End Sub

        ''' <summary>
        ''' Starts with empty current and original options; DataContext is the window itself so XAML
        ''' binds to these properties and commands.
        ''' </summary>
        Public Sub New(ByVal v As Autodesk.Revit.DB.View)
            InitializeComponent()
            ActiveView = v
            ScopeBoxOpt = New ScopeBoxOpt
            OriginalScopeBoxOpt = New ScopeBoxOpt
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
