' Code-behind for a user control that edits one scope-box option condition, and each command
' receives that condition as its parameter. The rule is edited locally in a rule builder dialog.
' Picking origin or destination planes and refreshing labels need the Revit model instead. For
' those, the code sets WaitingForRevit on the app's EditScopeBoxOpt, fills sbo, sboc and request
' on the condition's ScopeBoxOpt handler, and raises its external event so Revit runs the request
' later. When the hosting EditScopeBoxOpt window is a modal dialog, these Revit requests are
' refused with a warning or skipped.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.UI

Namespace Views
''' <summary>
''' Interaction logic for ScopeBoxOptCtrl.xaml
''' </summary>
Partial Public Class ScopeBoxOptCtrl
    Inherits UserControl

    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' The parameter is Object, so its members are resolved at run time and the argument must
    ''' expose ScopeBoxOpt. Unlike the plane commands, it hands the handler no single condition,
    ''' only the ScopeBoxOpt. In modal mode it does nothing.
    ''' </summary>
    Private Sub RefreshLabels(sboc As Object)
        ' The host window must be an EditScopeBoxOpt, because for any other window TryCast yields
        ' Nothing and reading IsModalDialog throws.
        If Not TryCast(Window.GetWindow(Me), EditScopeBoxOpt).IsModalDialog Then
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = True
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt
            sboc.ScopeBoxOpt.m_Handler.sboc = Nothing
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels
            ' Raise only queues the request, and Revit calls the handler later, so this method
            ' returns before any label changes.
            sboc.ScopeBoxOpt.m_ExEvent.Raise()
        End If
    End Sub

    ''' <summary>
    ''' Each read builds a new RelayCommand around the two private methods, and every command in
    ''' this control follows the same pattern.
    ''' </summary>
    Public ReadOnly Property RuleBuilderCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The builder gets the current rule text parsed into an OptRule, plus the option groups from
    ''' the lspec file. The condition's Rule is replaced only when the dialog returns True, so
    ''' Cancel leaves it unchanged, while labels are refreshed in both cases.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(sboc As Models.ScopeBoxOptCond)
        Dim lspecfile As String = TryCast(Window.GetWindow(Me), EditScopeBoxOpt).lspecFile
        Dim ru As New Common.Views.RuleBuilder(lspecfile) With {
            .Rule = New Common.Models.OptRule(lspecfile, sboc.Rule),
            .OptGroups = Common.LotSpecXml.GetOptGroups(lspecfile, Nothing, Nothing, True)
        }
        If ru.ShowDialog Then
            sboc.Rule = ru.Rule.GetRuleString
        End If
        tbRule.Focus()
        ' DataContext is passed rather than sboc, so the control's DataContext must itself expose
        ' ScopeBoxOpt.
        RefreshLabels(DataContext)
    End Sub

    Public ReadOnly Property SetOriginCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf SetOriginCommand_Execute, AddressOf SetOriginCommand_CanExecute)
        End Get
    End Property
    Private Function SetOriginCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetOriginCommand_Execute(sboc As Models.ScopeBoxOptCond)
        ' In modal mode no request is queued and the condition keeps its planes.
        If TryCast(Window.GetWindow(Me), EditScopeBoxOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = True
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt

            ' Here the handler gets the condition itself, which ties the plane request to this one
            ' condition. SetDestinationCommand_Execute differs only in requesting SelToPlanes.
            sboc.ScopeBoxOpt.m_Handler.sboc = sboc
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelFromPlanes
            sboc.ScopeBoxOpt.m_ExEvent.Raise()
        End If
    End Sub

    Public ReadOnly Property SetDestinationCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf SetDestinationCommand_Execute, AddressOf SetDestinationCommand_CanExecute)
        End Get
    End Property
    Private Function SetDestinationCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetDestinationCommand_Execute(sboc As Models.ScopeBoxOptCond)
        If TryCast(Window.GetWindow(Me), EditScopeBoxOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = True
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt

            sboc.ScopeBoxOpt.m_Handler.sboc = sboc
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelToPlanes
            sboc.ScopeBoxOpt.m_ExEvent.Raise()
        End If
    End Sub

    Public ReadOnly Property ResetOriginCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf ResetOriginCommand_Execute, AddressOf ResetOriginCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The command is enabled only while origin planes are set. A null parameter throws inside the
    ''' Try and counts as disabled.
    ''' </summary>
    Private Function ResetOriginCommand_CanExecute(sboc As Models.ScopeBoxOptCond) As Boolean
        Try
            If sboc.FromPlanesSet Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Sub ResetOriginCommand_Execute(sboc As Models.ScopeBoxOptCond)
        If TryCast(Window.GetWindow(Me), EditScopeBoxOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ' Both planes and the flag are cleared together, and clearing FromPlanesSet also
            ' disables this command at the next CanExecute check.
            sboc.FromPlane1 = Nothing
            sboc.FromPlane2 = Nothing
            sboc.FromPlanesSet = False
            RefreshLabels(sboc)
        End If
    End Sub

    Public ReadOnly Property ResetDestinationCommand As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf ResetDestinationCommand_Execute, AddressOf ResetDestinationCommand_CanExecute)
        End Get
    End Property
    Private Function ResetDestinationCommand_CanExecute(sboc As Models.ScopeBoxOptCond) As Boolean
        Try
            If sboc.ToPlanesSet Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Sub ResetDestinationCommand_Execute(sboc As Models.ScopeBoxOptCond)
        ' Works like the origin reset but clears ToPlane1, ToPlane2 and ToPlanesSet.
        If TryCast(Window.GetWindow(Me), EditScopeBoxOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            sboc.ToPlane1 = Nothing
            sboc.ToPlane2 = Nothing
            sboc.ToPlanesSet = False
            RefreshLabels(sboc)
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
End Namespace
