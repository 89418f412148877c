' Hosts a Revit dockable pane where the user edits the option groups, option selections and option
' sets stored in the lspec file named by lspecFile. Edits that touch only that file go through
' LotSpecXml or EditOptionTools. Afterwards the panel either rereads the sets locally with
' ReloadOptSets or asks for a full reload with RefreshAll. Work that needs the Revit model is not
' run here: the panel fills fields on the shared m_Handler, picks a request kind, sets
' WaitingForRevit and raises m_ExEvent, and Revit runs the handler later in its own API context.
' Setting DocPath triggers that same full reload. The XAML binds to the dependency properties and
' command properties because the constructor makes the page its own DataContext.
Imports System.Collections.ObjectModel
Imports System.Windows.Documents
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Views
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.Generic

Namespace Views

''' <summary>
''' Implements IDockablePaneProvider so Revit can ask this page for the pane's content when the pane
''' is registered.
''' </summary>
Public Class EditOptionsPanel
    Inherits Page
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Handler shared with m_ExEvent. Every Revit-side request writes its inputs here
    ''' (dpEditOptions, request, and any rule or set fields) before the event is raised, so both
    ''' fields must be assigned before DocPath is first set or any command runs.
    ''' </summary>
    Public m_Handler As EditOptionPanelHandler
    ''' <summary>
    ''' External event paired with m_Handler. Raise only queues the handler, which Revit runs later
    ''' when it can accept API calls.
    ''' </summary>
    Public m_ExEvent As ExternalEvent
    ''' <summary>
    ''' Called by Revit when the pane is registered: the page itself becomes the pane content, and
    ''' the pane starts docked on the left.
    ''' </summary>
    Public Sub SetupDockablePane(ByVal data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        data.FrameworkElement = Me
        data.InitialState = New DockablePaneState()
        data.InitialState.DockPosition = DockPosition.Left
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Set True before each external-event request. Nothing in this class sets it back to False, so
    ''' that is left to code outside it.
    ''' </summary>
    Public Property WaitingForRevit As Boolean
        Get
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered without metadata, so bindings see the Boolean default of False until it is first
    ''' set.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditOptionsPanel))

    ''' <summary>
    ''' Path of the lspec file that every edit reads and writes. It is passed straight to LotSpecXml
    ''' and EditOptionTools and is checked for empty only in the option-selection branch of EditOpt.
    ''' </summary>
    Public Property lspecFile As String
        Get
            Return GetValue(lspecFileProperty)
        End Get
        Set(value As String)
            SetValue(lspecFileProperty, value)
        End Set
    End Property
    Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(EditOptionsPanel))
    

    Public Property DocPath As String
        Get
            Return GetValue(DocPathProperty)
        End Get
        Set(value As String)
            SetValue(DocPathProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered with a change callback, so assigning a different DocPath starts a full reload
    ''' through RefreshAll. WPF does not call the callback when the new value equals the old one.
    ''' </summary>
    Public Shared ReadOnly DocPathProperty As DependencyProperty = DependencyProperty.Register("DocPath", GetType(String), GetType(EditOptionsPanel), New FrameworkPropertyMetadata(AddressOf OnDocPathChanged))
    Private Shared Sub OnDocPathChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uiCtrl As EditOptionsPanel = d
        uiCtrl.RefreshAll()
    End Sub

    ''' <summary>
    ''' Option groups shown in the options tree. AddOptSelCommand and AddOptSetGroupCommand use its
    ''' count to decide whether they can run.
    ''' </summary>
    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptionsPanel))

    Public Property OptSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(EditOptionsPanel))
    ''' <summary>
    ''' Root of the grouped option-set tree. ReloadOptSets rebuilds it from OptSets, and the
    ''' bulk-selection commands read and set checked sets through it.
    ''' </summary>
    Public Property OptSetsGrouped As OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register("OptSetsGrouped", GetType(OptSetGroup), GetType(EditOptionsPanel))
    ''' <summary>
    ''' Ordered groups used as grouping levels for the option-set tree. AddOptSetGroupCommand
    ''' appends to it, and RemoveOptSetGroupCommand removes the last entry.
    ''' </summary>
    Public Property OptSetGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register("OptSetGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptionsPanel))

#End Region

    ''' <summary>
    ''' Does no reading itself: it hands the page to the handler and queues a RefreshMainPage
    ''' request. The reload happens when Revit runs the external event, so the collections are not
    ''' yet updated when this returns.
    ''' </summary>
    Public Sub RefreshAll()
        WaitingForRevit = True
        m_Handler.dpEditOptions = Me
        m_Handler.request = EditOptionsPanelRequest.RefreshMainPage
        m_ExEvent.Raise()
    End Sub

#Region "Sub Forms"

#Region "Option Groups/Sets"

    ''' <summary>
    ''' Passes the checked node and the current OptGroups to EvalSelections so the selections in the
    ''' options tree can be re-evaluated.
    ''' </summary>
    Public Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        EvalSelections.EvalOptions(sender, OptGroups, False)
    End Sub

    ''' <summary>
    ''' A double-click edits whichever node is selected; EditOpt ignores anything that is not an
    ''' OptGroup or OptSel.
    ''' </summary>
    Private Sub tvOptions_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim treeView As TreeView = sender
        Dim obj = treeView.SelectedItem
        EditOpt(obj)
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for a group or selection that is not linked, writes follow-on rule
    ''' changes to the lspec file, then either queues a Find/Replace in the project or reloads the
    ''' panel. Linked items are left untouched, matching EditOptCommand_CanExecute.
    ''' </summary>
    Private Sub EditOpt(ByVal obj As Object)
        If TypeOf obj Is OptGroup Then
            Dim grp As OptGroup = obj
            If Not grp.IsLinked Then
                Dim grpTmp As OptGroup = EditOptionTools.EditOptGroup(grp, lspecFile)
                ' Codes are compared case-insensitively, so renaming A1 to a1 skips the rule
                ' rewrite and only reloads. A group whose original code is empty also goes
                ' straight to RefreshAll.
                If Not String.IsNullOrEmpty(grp.Code) AndAlso grp.Code.ToLower <> grpTmp.Code.ToLower Then
                    ' Group rules are rewritten with lowercase codes and an empty second OptSel
                    ' value, so the find/replace targets the group code alone.
                    LotSpecXml.FindReplaceOptSelRules(lspecFile, New OptSel(grp.Code.ToLower, ""), New OptSel(grpTmp.Code.ToLower, ""))
                    ' The file rules are already rewritten at this point. The prompt only decides
                    ' whether the same code swap is also applied in the Revit project.
                    If MessageBox.Show("Execute Find/Replace option rule in project?", "Option Group Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        WaitingForRevit = True
                        m_Handler.dpEditOptions = Me
                        ' The handler receives the codes in their original case, unlike the
                        ' lowercase rewrite of the file above.
                        m_Handler.FindRule = grp.Code
                        m_Handler.ReplaceRule = grpTmp.Code
                        m_Handler.request = EditOptionsPanelRequest.FindReplace
                        m_ExEvent.Raise()
                    Else
                        ' Declining still reloads, so the panel shows the edited group even
                        ' without the project change.
                        RefreshAll()
                    End If
                Else
                    RefreshAll()
                End If
            End If

        ElseIf TypeOf obj Is OptSel Then
            Dim sel As OptSel = obj
            If Not sel.IsLinked Then
                Dim selTmp As OptSel = EditOptionTools.EditOptSel(sel, lspecFile)
                ' Without an lspec file, nothing is written and no reload is requested, even if
                ' the dialog changed the selection.
                If Not String.IsNullOrEmpty(lspecFile) Then
                    ' Option sets and rules in the file are updated from the edited selection
                    ' before the code comparison, so edits that change only the name still reach
                    ' the file.
                    LotSpecXml.FindReplaceOptSet(lspecFile, sel, selTmp)
                    LotSpecXml.FindReplaceOptSelRules(lspecFile, sel, selTmp)
                    ' As with groups, only a case-insensitive code change offers the project-wide
                    ' Find/Replace; any other edit just reloads.
                    If sel.Code.ToLower <> selTmp.Code.ToLower Then
                        If MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            WaitingForRevit = True
                            m_Handler.dpEditOptions = Me
                            m_Handler.FindRule = sel.Code
                            m_Handler.ReplaceRule = selTmp.Code
                            m_Handler.request = EditOptionsPanelRequest.FindReplace
                            m_ExEvent.Raise()
                        Else
                            RefreshAll()
                        End If
                    Else
                        RefreshAll()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes a group or selection through EditOptionTools. If that reports success, it offers to
    ''' delete every option set that uses the removed selections. RefreshAll runs after a successful
    ''' delete whether or not any sets were removed.
    ''' </summary>
    Private Sub DelOpt(ByVal obj As Object)
        If TypeOf obj Is OptGroup Then
            Dim grp As OptGroup = obj
            If EditOptionTools.DelOptGroup(grp, lspecFile) Then
                ' Only non-linked selections of the group are considered for deleting sets. If
                ' every selection is linked, or the group has none, no prompt appears.
                Dim ls As List(Of OptSel) = grp.OptSels.Where(Function(os) Not os.IsLinked).ToList
                If ls.Count > 0 Then
                    If MessageBox.Show("Delete Option Sets that contain Option Selections from the '" & grp.Name & "' Option Group?" & vbNewLine & _
                                vbNewLine & "Warning: This will delete all Option Sets that contain Option Selections from the '" & grp.Name & "' Option Group.", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        For Each sel In ls
                            For Each ost In LotSpecXml.GetOptSetsContaining(lspecFile, sel)
                                LotSpecXml.DelOptSet(lspecFile, ost)
                            Next
                        Next
                    End If
                End If
                RefreshAll()
            End If

        ElseIf TypeOf obj Is OptSel Then
            Dim sel As OptSel = obj
            If EditOptionTools.DelOptSel(sel, lspecFile) Then
                If MessageBox.Show("Delete Option Sets that contain the '" & sel.Name & "' Option Selection?" & vbNewLine & _
                        vbNewLine & "Warning: This will delete all Option Sets that contain the '" & sel.Name & "' Option Selection.", "LotSpec", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    For Each ost In LotSpecXml.GetOptSetsContaining(lspecFile, sel)
                        LotSpecXml.DelOptSet(lspecFile, ost)
                    Next
                End If
                RefreshAll()
            End If
        End If
    End Sub

#End Region

#Region "Option Sets"

    ''' <summary>
    ''' Reloads option sets only: it rereads them from the file and rebuilds the grouped tree with
    ''' the current OptSetGroups as levels, without a Revit round trip. Option groups are not
    ''' refreshed here.
    ''' </summary>
    Private Sub ReloadOptSets()
        OptSets = LotSpecXml.GetOptSets(lspecFile)
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
    End Sub

    ''' <summary>
    ''' Only OptSet nodes open the editor; group header nodes in the set tree are ignored.
    ''' </summary>
    Private Sub tvOptSets_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            Dim treeView As TreeView = sender
            Dim obj = treeView.SelectedItem
            If TypeOf obj Is OptSet Then
                EditOptSet(obj)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens EditOptSet with a blank original set, a blank working set and all option groups. The
    ''' working set is written to the file only when the dialog returns True.
    ''' </summary>
    Private Sub AddOptSet()
        Try
            Dim optSetDialog As New EditOptSet With {.lspecFile = lspecFile, .OriginalOptSet = New OptSet, .tmpOptSet = New OptSet}
            optSetDialog.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            If optSetDialog.ShowDialog = True Then
                LotSpecXml.AddOptSet(lspecFile, optSetDialog.tmpOptSet)
                ReloadOptSets()
            End If
            ' Clearing DataContext after the modal dialog closes detaches its bindings from the
            ' working objects.
            optSetDialog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the dialog from a copy of the set's code, name and description, with option groups
    ''' preloaded from the set's selections. OriginalOptSet stays blank, and the result is saved
    ''' through AddOptSet as a new set.
    ''' </summary>
    Private Sub CopyOptSet(ByVal ost As OptSet)
        Try
            Dim optSetDialog As New EditOptSet With {.lspecFile = lspecFile, .OriginalOptSet = New OptSet, .tmpOptSet = New OptSet}
            Dim tmpOptSet As New OptSet(ost.Code, ost.Name)
            tmpOptSet.Description = ost.Description
            optSetDialog.tmpOptSet = tmpOptSet
            optSetDialog.OptGroups = LotSpecXml.GetOptGroups(lspecFile, ost.OptSels.ToList, Nothing, True)
            If optSetDialog.ShowDialog = True Then
                LotSpecXml.AddOptSet(lspecFile, optSetDialog.tmpOptSet)
                ReloadOptSets()
            End If
            optSetDialog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Edits a set through a working copy of its code, name and description, while OriginalOptSet
    ''' is the real set. After a confirmed dialog, the file is updated and the tree reloaded locally
    ''' before any Revit request is queued.
    ''' </summary>
    Private Sub EditOptSet(ByVal ost As OptSet)
        Try
            Dim optSetDialog As New EditOptSet With {.lspecFile = lspecFile, .OriginalOptSet = ost}
            Dim tmpOptSet As New OptSet(ost.Code, ost.Name)
            tmpOptSet.Description = ost.Description
            optSetDialog.tmpOptSet = tmpOptSet
            optSetDialog.OptGroups = LotSpecXml.GetOptGroups(lspecFile, ost.OptSels.ToList, Nothing, True)
            If optSetDialog.ShowDialog = True Then
                Try
                    LotSpecXml.EditOptSet(lspecFile, ost, tmpOptSet)
                    ReloadOptSets()
                    ' A RenameOptionSet request goes to Revit only when code, name or description
                    ' differs: renaming set B2 to B3 queues one, while changing only its
                    ' selections does not.
                    If ost.Code <> tmpOptSet.Code OrElse ost.Name <> tmpOptSet.Name OrElse ost.Description <> tmpOptSet.Description Then
                        WaitingForRevit = True
                        m_Handler.dpEditOptions = Me
                        m_Handler.request = EditOptionsPanelRequest.RenameOptionSet
                        m_Handler.OldOptSet = ost
                        m_Handler.NewOptSet = tmpOptSet
                        m_ExEvent.Raise()
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            optSetDialog.DataContext = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A single-set delete asks first, then writes the file and reloads locally; no Revit request
    ''' is made.
    ''' </summary>
    Private Sub DelOptSet(ByVal ost As OptSet)
        If MessageBox.Show("Delete Option Set?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                LotSpecXml.DelOptSet(lspecFile, ost)
                ReloadOptSets()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The wizard's result is not checked; option sets are reread after it closes whether or not
    ''' anything was added.
    ''' </summary>
    Private Sub OptSetWizard()
        Dim wizard As New AddOptSetWizard With {.lspecFile = lspecFile}
        wizard.tmpOptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        wizard.ShowDialog()
        ReloadOptSets()
        wizard.DataContext = Nothing
    End Sub

    ''' <summary>
    ''' Removes from OptSels each selection whose Code appears in none of the given sets. For
    ''' example, with selections A, B and C and sets holding {A} and {C, D}, only B is removed.
    ''' Matching uses exact, case-sensitive Code.
    ''' </summary>
    Private Sub LimitOptSelList(ByRef OptSels As ObservableCollection(Of OptSel), ByVal ostList As List(Of OptSet))
        Dim optSelsToRemove As New List(Of OptSel)
        ' Removals are collected first because removing from an ObservableCollection while a For
        ' Each runs over it throws.
        For Each sel In OptSels
            Dim found As Boolean = False
            For Each ost In ostList
                For Each os In ost.OptSels
                    If os.Code = sel.Code Then
                        found = True
                        ' Exit For leaves only the loop over one set's selections. Later sets are
                        ' still scanned, but found stays True.
                        Exit For
                    End If
                Next
            Next
            If Not found Then optSelsToRemove.Add(sel)
        Next
        For Each os In optSelsToRemove
            OptSels.Remove(os)
        Next
    End Sub

#End Region

#End Region

#Region "Commands"

#Region "Option Groups/Sets"

    ''' <summary>
    ''' Each command property builds a new RelayCommand on every read, pairing an Execute handler
    ''' with a CanExecute predicate.
    ''' </summary>
    Public ReadOnly Property AddOptGroupCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf AddOptGroupCommand_Execute), New Predicate(Of Object)(AddressOf AddOptGroupCommand_CanExecute))
        End Get
    End Property

    Private Function AddOptGroupCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptGroupCommand_Execute(obj As Object)
        ' The group is added through EditOptionTools, and the whole panel is then reloaded through
        ' Revit.
        EditOptionTools.AddOptGroup(lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property AddOptSelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf AddOptSelCommand_Execute), New Predicate(Of Object)(AddressOf AddOptSelCommand_CanExecute))
        End Get
    End Property

    Private Function AddOptSelCommand_CanExecute(obj As Object) As Boolean
        ' Adding a selection needs at least one option group to exist.
        If OptGroups.Count > 0 Then Return True
        Return False
    End Function

    Private Sub AddOptSelCommand_Execute(obj As Object)
        ' The target group comes from the command parameter: a group directly, or the parent group
        ' of a selected option. Any other parameter leaves grp as Nothing when passed to
        ' AddOptSel.
        Dim grp As OptGroup = Nothing
        If TypeOf obj Is OptGroup Then
            grp = obj
        ElseIf TypeOf obj Is OptSel Then
            grp = CType(obj, OptSel).OptGroup
        End If
        EditOptionTools.AddOptSel(grp, lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property EditOptCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf EditOptCommand_Execute), New Predicate(Of Object)(AddressOf EditOptCommand_CanExecute))
        End Get
    End Property

    Private Function EditOptCommand_CanExecute(obj As Object) As Boolean
        ' Linked groups and selections cannot be edited, and any other node type disables the
        ' command.
        If TypeOf obj Is OptGroup Then
            If CType(obj, OptGroup).IsLinked Then Return False
            Return True
        ElseIf TypeOf obj Is OptSel Then
            If CType(obj, OptSel).IsLinked Then Return False
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EditOptCommand_Execute(obj As Object)
        EditOpt(obj)
    End Sub

    Public ReadOnly Property CopyOptCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf CopyOptCommand_Execute), New Predicate(Of Object)(AddressOf CopyOptCommand_CanExecute))
        End Get
    End Property

    Private Function CopyOptCommand_CanExecute(obj As Object) As Boolean
        ' Or evaluates both TypeOf tests. Copying is allowed for linked items too, unlike edit and
        ' delete.
        If TypeOf obj Is OptGroup Or TypeOf obj Is OptSel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CopyOptCommand_Execute(obj As Object)
        If TypeOf obj Is OptGroup Then
            EditOptionTools.CopyOptGroup(obj, lspecFile)
        ElseIf TypeOf obj Is OptSel Then
            EditOptionTools.CopyOptSel(obj, lspecFile)
        End If
        RefreshAll()
    End Sub

    Public ReadOnly Property ImportOptCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf ImportOptCommand_Execute), New Predicate(Of Object)(AddressOf ImportOptCommand_CanExecute))
        End Get
    End Property

    Private Function ImportOptCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub ImportOptCommand_Execute(obj As Object)
        ' The existing groups are read from the file and handed to ImportOpt with the last
        ' argument False, whereas the option-set dialogs pass True.
        Dim groupList = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, False).ToList
        EditOptionTools.ImportOpt(groupList, lspecFile)
        RefreshAll()
    End Sub

    Public ReadOnly Property DeleteOptCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf DeleteOptCommand_Execute), New Predicate(Of Object)(AddressOf DeleteOptCommand_CanExecute))
        End Get
    End Property

    Private Function DeleteOptCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptGroup Then
            If CType(obj, OptGroup).IsLinked Then Return False
            Return True
        ElseIf TypeOf obj Is OptSel Then
            ' Default selections, like linked ones, cannot be deleted.
            If CType(obj, OptSel).IsLinked OrElse CType(obj, OptSel).IsDefault Then Return False
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DeleteOptCommand_Execute(obj As Object)
        DelOpt(obj)
    End Sub

    Public ReadOnly Property EditLinksCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf EditLinksCommand_Execute), New Predicate(Of Object)(AddressOf EditLinksCommand_CanExecute))
        End Get
    End Property

    Private Function EditLinksCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub EditLinksCommand_Execute(obj As Object)
        ' The links dialog is loaded before it is shown, and the panel is reloaded after it closes
        ' regardless of its result.
        Dim optLinksView As New OptionLinks With {.lspecFile = lspecFile}
        optLinksView.RefreshOptionLinks()
        optLinksView.ShowDialog()
        RefreshAll()
    End Sub

    Public ReadOnly Property ReloadCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf ReloadCommand_Execute), New Predicate(Of Object)(AddressOf ReloadCommand_CanExecute))
        End Get
    End Property

    Private Function ReloadCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub ReloadCommand_Execute(obj As Object)
        RefreshAll()
    End Sub

#End Region

#Region "Option Sets"

    Public ReadOnly Property AddOptSetCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf AddOptSetCommand_Execute), New Predicate(Of Object)(AddressOf AddOptSetCommand_CanExecute))
        End Get
    End Property

    Private Function AddOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptSetCommand_Execute(obj As Object)
        AddOptSet()
    End Sub

    Public ReadOnly Property EditOptSetCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf EditOptSetCommand_Execute), New Predicate(Of Object)(AddressOf EditOptSetCommand_CanExecute))
        End Get
    End Property

    Private Function EditOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Typed as OptSet while the delegate is Action(Of Object); VB's relaxed delegate conversion
    ''' casts the argument, which CanExecute has already checked is an OptSet.
    ''' </summary>
    Private Sub EditOptSetCommand_Execute(ost As OptSet)
        EditOptSet(ost)
    End Sub

    Public ReadOnly Property CopyOptSetCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf CopyOptSetCommand_Execute), New Predicate(Of Object)(AddressOf CopyOptSetCommand_CanExecute))
        End Get
    End Property

    Private Function CopyOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function

    Private Sub CopyOptSetCommand_Execute(ost As OptSet)
        CopyOptSet(ost)
    End Sub

    Public ReadOnly Property DeleteOptSetCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf DeleteOptSetCommand_Execute), New Predicate(Of Object)(AddressOf DeleteOptSetCommand_CanExecute))
        End Get
    End Property

    Private Function DeleteOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function

    Private Sub DeleteOptSetCommand_Execute(ost As OptSet)
        DelOptSet(ost)
    End Sub

    Public ReadOnly Property DeleteOptSetsCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf DeleteOptSetsCommand_Execute), New Predicate(Of Object)(AddressOf DeleteOptSetsCommand_CanExecute))
        End Get
    End Property

    Private Function DeleteOptSetsCommand_CanExecute(obj As Object) As Boolean
        ' Bulk delete is enabled only while at least one set is checked in the grouped tree.
        If OptSetsGrouped.GetSelectedOptSets.Count < 1 Then Return False
        Return True
    End Function

    Private Sub DeleteOptSetsCommand_Execute(obj As Object)
        If MessageBox.Show("Delete Option Set(s)?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            ' Checked sets are read after the confirmation, so they reflect the state at the
            ' moment the user answers.
            Dim ostList = OptSetsGrouped.GetSelectedOptSets
            LotSpecXml.DelOptSets(lspecFile, ostList)
            ReloadOptSets()
        End If
    End Sub

    Public ReadOnly Property AddOptSetGroupCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf AddOptSetGroupCommand_Execute), New Predicate(Of Object)(AddressOf AddOptSetGroupCommand_CanExecute))
        End Get
    End Property

    Private Function AddOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        ' A grouping level can be added only while there are fewer levels than option groups, so
        ' each new level can take a group name by position.
        If OptGroups.Count < 1 Then Return False
        If OptSetGroups.Count >= OptGroups.Count Then Return False
        Return True
    End Function

    Private Sub AddOptSetGroupCommand_Execute(obj As Object)
        Dim grp As New OptGroup
        Try
            ' The new level is named after the option group at the next position: with three
            ' option groups and two levels, it takes the third group's name. If that index is out
            ' of range, the name stays unset.
            grp.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Exception

        End Try
        ' Adding a level does not rebuild the tree; the next ReloadOptSets applies it, whereas
        ' removing a level reloads at once.
        OptSetGroups.Add(grp)
    End Sub

    Public ReadOnly Property RemoveOptSetGroupCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf RemoveOptSetGroupCommand_Execute), New Predicate(Of Object)(AddressOf RemoveOptSetGroupCommand_CanExecute))
        End Get
    End Property

    Private Function RemoveOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptSetGroups.Count > 0 Then Return True
        Return False
    End Function

    Private Sub RemoveOptSetGroupCommand_Execute(obj As Object)
        If OptSetGroups.Count > 0 Then
            ' Levels are removed from the end only, so the remaining ones keep their order and
            ' positions.
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
            ReloadOptSets()
        End If
    End Sub

    Public ReadOnly Property OptSetGroupClickCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf OptSetGroupClickCommand_Execute), New Predicate(Of Object)(AddressOf OptSetGroupClickCommand_CanExecute))
        End Get
    End Property

    Private Function OptSetGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub OptSetGroupClickCommand_Execute(osg As OptSetGroup)
        ' Checking a group header checks or unchecks every set under it to match the header's
        ' IsSelected state.
        If osg.IsSelected Then
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
    End Sub

    Public ReadOnly Property CheckAllCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf CheckAllCommand_Execute), New Predicate(Of Object)(AddressOf CheckAllCommand_CanExecute))
        End Get
    End Property

    ''' <summary>
    ''' These parameterless handlers still fit Predicate(Of Object) and Action(Of Object) through
    ''' VB's relaxed delegate conversion, which drops the unused argument.
    ''' </summary>
    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CheckAllCommand_Execute()
        OptSetsGrouped.SelAllSets(True)
    End Sub

    Public ReadOnly Property UncheckAllCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf UncheckAllCommand_Execute), New Predicate(Of Object)(AddressOf UncheckAllCommand_CanExecute))
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub UncheckAllCommand_Execute()
        OptSetsGrouped.SelAllSets(False)
    End Sub

    Public ReadOnly Property ExpandAllCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf ExpandAllCommand_Execute), New Predicate(Of Object)(AddressOf ExpandAllCommand_CanExecute))
        End Get
    End Property

    Private Function ExpandAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub ExpandAllCommand_Execute()
        OptSetsGrouped.ExpandAllSets(True)
    End Sub

    Public ReadOnly Property CollapseAllCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf CollapseAllCommand_Execute), New Predicate(Of Object)(AddressOf CollapseAllCommand_CanExecute))
        End Get
    End Property

    Private Function CollapseAllCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CollapseAllCommand_Execute()
        OptSetsGrouped.ExpandAllSets(False)
    End Sub

    Public ReadOnly Property AddOptSetWizardCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf AddOptSetWizardCommand_Execute), New Predicate(Of Object)(AddressOf AddOptSetWizardCommand_CanExecute))
        End Get
    End Property

    Private Function AddOptSetWizardCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptSetWizardCommand_Execute(obj As Object)
        OptSetWizard()
    End Sub

    Public ReadOnly Property ImportOptSetCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(New Action(Of Object)(AddressOf ImportOptSetCommand_Execute), New Predicate(Of Object)(AddressOf ImportOptSetCommand_CanExecute))
        End Get
    End Property

    Private Function ImportOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub ImportOptSetCommand_Execute(obj As Object)
        ' Import writes to the file through EditOptionTools and then requests a full reload
        ' through Revit, not just ReloadOptSets.
        EditOptionTools.ImportOptSet(lspecFile)
        RefreshAll()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' The collections are created before DataContext is set, so bindings and CanExecute predicates
    ''' such as OptGroups.Count do not see Nothing at startup.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        OptGroups = New ObservableCollection(Of OptGroup)
        OptSetGroups = New ObservableCollection(Of OptGroup)
        OptSetsGrouped = New OptSetGroup
        OptSets = New ObservableCollection(Of OptSet)
        DataContext = Me
    End Sub

End Class
End Namespace
