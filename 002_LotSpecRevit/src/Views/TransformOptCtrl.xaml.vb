' Code-behind for a control that edits one transform-option condition: its rule and its translate,
' rotate and mirror settings. The toggle commands reset a transform's stored values when that
' transform is switched off. The axis and plane commands hand the pick to Revit through the
' condition's TransformOpt. Before raising the external event, they store the condition in
' m_Handler.cond and the request in m_Handler.request. Those commands, and RefreshLabels, do
' nothing in Revit when the host EditTransformOpt window is shown modally.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Common.Telemetry
Imports LotSpec.Common.Views
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Public Partial Class TransformOptCtrl
    Inherits UserControl

    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Clears m_Handler.cond so the refresh request is not tied to one condition; it is queued only
    ''' for a modeless host window.
    ''' </summary>
    Private Sub RefreshLabels(cond As TransformOptCond)
        If Not TryCast(Window.GetWindow(Me), EditTransformOpt).IsModalDialog Then
            cond.TransformOpt.m_Handler.cond = Nothing
            cond.TransformOpt.m_Handler.request = EditTransOptRequest.RefreshLabels
            cond.TransformOpt.m_ExEvent.Raise()
        End If
    End Sub

    Public ReadOnly Property RuleBuilderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Only a True result from the RuleBuilder dialog replaces cond.Rule; focus then returns to
    ''' tbRule whether or not the rule changed.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(cond As TransformOptCond)

        Dim lspecFile = TryCast(Window.GetWindow(Me), EditTransformOpt).lspecFile
        Dim win As New RuleBuilder(lspecFile)
        win.Rule = New OptRule(lspecFile, cond.Rule)
        win.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        If win.ShowDialog Then
            cond.Rule = win.Rule.GetRuleString
        End If

        tbRule.Focus()

    End Sub
    Public ReadOnly Property TranslateClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf TranslateClickCommand_Execute, AddressOf TranslateClickCommand_CanExecute)
        End Get
    End Property
    Private Function TranslateClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Runs after the Translate toggle. When the toggle is off, the offset is zeroed, so an X of 5
    ''' becomes 0 and a disabled translation keeps no stale offset.
    ''' </summary>
    Private Sub TranslateClickCommand_Execute(tfoc As TransformOptCond)
        If Not tfoc.Translate Then
            tfoc.X = 0
            tfoc.Y = 0
            tfoc.Z = 0
        End If
    End Sub
    Public ReadOnly Property RotateClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RotateClickCommand_Execute, AddressOf RotateClickCommand_CanExecute)
        End Get
    End Property
    Private Function RotateClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Turning rotation off clears both planes, zeroes the angle and marks the planes unset, so
    ''' re-enabling it requires picking the planes again.
    ''' </summary>
    Private Sub RotateClickCommand_Execute(tfoc As TransformOptCond)
        If Not tfoc.Rotate Then
            tfoc.RotatePlane1 = Nothing
            tfoc.RotatePlane2 = Nothing
            tfoc.RotateAngle = 0
            tfoc.RotatePlanesSet = False
        End If
    End Sub
    Public ReadOnly Property SetRotateAxisCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetRotateAxisCommand_Execute, AddressOf SetRotateAxisCommand_CanExecute)
        End Get
    End Property
    Private Function SetRotateAxisCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetRotateAxisCommand_Execute(cond As TransformOptCond)
        Dim obj As Object = Window.GetWindow(Me)
        ' In modal edit mode the pick is refused with a warning, and no request is queued.
        If TryCast(obj, EditTransformOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ' The condition and the request must be set before Raise, because the handler reads
            ' both when Revit runs the event, and SelRotatePlanes fills this condition.
            cond.TransformOpt.m_Handler.cond = cond
            cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelRotatePlanes
            cond.TransformOpt.m_ExEvent.Raise()
        End If
    End Sub
    Public ReadOnly Property MirrorClickCommand As ICommand
        Get
            Return New RelayCommand(AddressOf MirrorClickCommand_Execute, AddressOf MirrorClickCommand_CanExecute)
        End Get
    End Property
    Private Function MirrorClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Turning mirroring off drops the chosen plane and marks it unset, so a new plane must be
    ''' picked after re-enabling.
    ''' </summary>
    Private Sub MirrorClickCommand_Execute(tfoc As TransformOptCond)
        If Not tfoc.Mirror Then
            tfoc.MirrorPlane = Nothing
            tfoc.MirrorPlaneSet = False
        End If
    End Sub
    Public ReadOnly Property SetMirrorAxisCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetMirrorAxisCommand_Execute, AddressOf SetMirrorAxisCommand_CanExecute)
        End Get
    End Property
    Private Function SetMirrorAxisCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetMirrorAxisCommand_Execute(cond As TransformOptCond)
        Dim obj As Object = Window.GetWindow(Me)
        If TryCast(obj, EditTransformOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ' Same order as the rotate pick: the condition is stored first, so the SelMirrorPlane
            ' request knows which condition receives the plane.
            cond.TransformOpt.m_Handler.cond = cond
            cond.TransformOpt.m_Handler.request = EditTransOptRequest.SelMirrorPlane
            cond.TransformOpt.m_ExEvent.Raise()
        End If
    End Sub
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
End Namespace
