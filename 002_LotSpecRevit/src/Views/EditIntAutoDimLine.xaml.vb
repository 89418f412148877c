' Code-behind for a window that edits one IntAutoDimLine and binds to its own properties through
' DataContext. IsModalDialog chooses between two modes. As a modal dialog, Save and Close just set
' DialogResult and close. Otherwise each Revit action is queued by setting m_Handler.request and
' raising m_ExEvent, with WaitingForRevit set first so a modeless close is refused while it stays
' True. The Save command's enabled check also recomputes IsDirty, which SaveAndClose reads to
' decide whether to ask about saving, and Window_Closed releases the external event and the app's
' reference to this window.
Imports LotSpec.Revit
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Namespace Global.LotSpec.Revit.Views

    Partial Public Class EditIntAutoDimLine
        ''' <summary>
        ''' Every caller in this class sets request immediately before raising m_ExEvent, so the
        ''' request value at that point selects the work the handler runs.
        ''' </summary>
        Public m_Handler As EditIntAutoDimLineHandler
        Public m_ExEvent As ExternalEvent
        Public ActiveView As View
        ''' <summary>
        ''' Stays True until SaveAndClose runs, so Window_Closing treats any earlier close as a
        ''' close from the window frame and reroutes it; once it is False, a later Close passes
        ''' through.
        ''' </summary>
        Public RedXClose As Boolean = True
        ''' <summary>
        ''' Recomputed on every SaveCommand_CanExecute call: True when the dimension line, the
        ''' offset line or the selected orientation differs from OriginalIntAutoDimLine.
        ''' </summary>
        Public IsDirty As Boolean = False

        ''' <summary>
        ''' Baseline compared against IntAutoDimLine to detect edits; the constructor starts it as a
        ''' new instance.
        ''' </summary>
        Public OriginalIntAutoDimLine As LotSpec.Revit.Models.IntAutoDimLine

#Region "IsModalDialog"
        Public Property IsModalDialog As Boolean
            Get
                Return CBool(GetValue(IsModalDialogProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsModalDialogProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Modal mode ends Save and Close through DialogResult, and it also skips RefreshLabels on
        ''' load and the closing and cleanup logic.
        ''' </summary>
        Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
            DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditIntAutoDimLine))
#End Region

#Region "Wait cursor"
        Public Property WaitingForRevit As Boolean
            Get
                Return CBool(GetValue(WaitingForRevitProperty))
            End Get
            Set(value As Boolean)
                SetValue(WaitingForRevitProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Set True before each external-event request; while it is True, a modeless close is
        ''' cancelled and CloseCommand does nothing.
        ''' </summary>
        Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
            DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditIntAutoDimLine))
#End Region

#Region "ErrorMessage"
        Public Property ErrorMessage As String
            Get
                Return CStr(GetValue(ErrorMessageProperty))
            End Get
            Set(value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SaveCommand_CanExecute fills this with the reason Save is disabled, or clears it to an
        ''' empty string when the rules pass.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditIntAutoDimLine))
#End Region

#Region "IntAutoDimLine"
        Public Property IntAutoDimLine As LotSpec.Revit.Models.IntAutoDimLine
            Get
                Return CType(GetValue(IntAutoDimLineProperty), LotSpec.Revit.Models.IntAutoDimLine)
            End Get
            Set(value As LotSpec.Revit.Models.IntAutoDimLine)
                SetValue(IntAutoDimLineProperty, value)
            End Set
        End Property

        Public Shared ReadOnly IntAutoDimLineProperty As DependencyProperty =
            DependencyProperty.Register("IntAutoDimLine", GetType(LotSpec.Revit.Models.IntAutoDimLine), GetType(EditIntAutoDimLine))
#End Region

#Region "ExteriorOrientations"
        Public Property ExteriorOrientations As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.EnumModel)
            Get
                Return CType(GetValue(ExteriorOrientationsProperty), System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.EnumModel))
            End Get
            Set(value As System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.EnumModel))
                SetValue(ExteriorOrientationsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor fills this with one EnumModel per Orientation value.
        ''' </summary>
        Public Shared ReadOnly ExteriorOrientationsProperty As DependencyProperty =
            DependencyProperty.Register("ExteriorOrientations", GetType(System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.EnumModel)), GetType(EditIntAutoDimLine))
#End Region

#Region "SelExteriorOrientation"
        Public Property SelExteriorOrientation As LotSpec.Revit.Models.EnumModel
            Get
                Return CType(GetValue(SelExteriorOrientationProperty), LotSpec.Revit.Models.EnumModel)
            End Get
            Set(value As LotSpec.Revit.Models.EnumModel)
                SetValue(SelExteriorOrientationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The change callback pushes each new selection into IntAutoDimLine, so the model follows
        ''' the list choice.
        ''' </summary>
        Public Shared ReadOnly SelExteriorOrientationProperty As DependencyProperty =
            DependencyProperty.Register("SelExteriorOrientation", GetType(LotSpec.Revit.Models.EnumModel), GetType(EditIntAutoDimLine), New FrameworkPropertyMetadata(AddressOf OnSelExteriorOrientationChanged))

        Private Shared Sub OnSelExteriorOrientationChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim EditIntAutoDimLineControl As EditIntAutoDimLine = CType(d, EditIntAutoDimLine)
            ' Casts the EnumModel's Value back to Orientation; SelExteriorOrientation must be set
            ' here, because its Value is read without a check.
            EditIntAutoDimLineControl.IntAutoDimLine.ExteriorOrientation = CType(EditIntAutoDimLineControl.SelExteriorOrientation.Value, Orientation)
        End Sub
#End Region

        Private Sub RefreshLabels()
            WaitingForRevit = True
            m_Handler.request = EditIntAutoDimLineRequest.RefreshLabels
            m_ExEvent.Raise()
        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            ' Only the modeless window asks Revit to refresh labels when it loads.
            If Not IsModalDialog Then
                RefreshLabels()
            End If
        End Sub

        Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            If Not IsModalDialog Then
                If WaitingForRevit Then
                    e.Cancel = True     'hourglass
                    Return
                End If
                ' A close from the window frame is cancelled and turned into SaveAndClose, which
                ' may prompt to save and then sends a request to the handler.
                If RedXClose Then
                    e.Cancel = True
                    SaveAndClose()
                End If
            End If
        End Sub

        Private Sub Window_Closed(sender As Object, e As EventArgs)
            ' Clearing DataContext detaches the bindings from this window's own properties.
            DataContext = Nothing
            If Not IsModalDialog Then
                ' In modeless mode, disposes the ExternalEvent and clears
                ' ExtApp.thisApp.EditIntAutoDimLine, so the app no longer holds this closed
                ' window.
                m_ExEvent.Dispose()
                m_ExEvent = Nothing
                m_Handler = Nothing
                ExtApp.thisApp.EditIntAutoDimLine = Nothing
            End If
        End Sub

        Private Sub SaveAndClose()
            ' Cleared first so that the close that follows is not caught again by Window_Closing.
            RedXClose = False
            ' Uses IsDirty from the last SaveCommand_CanExecute run. Yes sends one SaveAndClose
            ' request; No, or a window with no edits, sends a plain Close request without setting
            ' WaitingForRevit.
            If IsDirty Then
                Dim ynm As MessageBoxResult = MessageBox.Show("Save changes to Interior Dimension Line?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If ynm = MessageBoxResult.Yes Then
                    WaitingForRevit = True
                    m_Handler.request = EditIntAutoDimLineRequest.SaveAndClose
                    m_ExEvent.Raise()
                    Return
                End If
            End If

            m_Handler.request = EditIntAutoDimLineRequest.Close
            m_ExEvent.Raise()
        End Sub

        Private Sub SelectOffsetLine_Click(sender As Object, e As RoutedEventArgs)
            WaitingForRevit = True
            m_Handler.request = EditIntAutoDimLineRequest.SelectOffsetLine
            m_ExEvent.Raise()
        End Sub

        Private Sub Remove_Click(sender As Object, e As RoutedEventArgs)
            Dim ynm As MessageBoxResult = MessageBox.Show("Are you sure you would like to remove Interior Auto Dimension data from line(s)?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If ynm = MessageBoxResult.Yes Then
                WaitingForRevit = True
                m_Handler.request = EditIntAutoDimLineRequest.RemoveAll
                m_ExEvent.Raise()
            End If
        End Sub

        Private Sub btnPickAnother_Click(sender As Object, e As RoutedEventArgs)
            WaitingForRevit = True
            m_Handler.request = EditIntAutoDimLineRequest.SelectDimensionLine
            m_ExEvent.Raise()
        End Sub

        Public ReadOnly Property RemoveOffsetLineCommand As ICommand
            Get
                ' A new RelayCommand is built each time this property is read.
                Return New Helpers.RelayCommand(AddressOf RemoveOffsetLineCommand_Execute, AddressOf RemoveOffsetLineCommand_CanExecute)
            End Get
        End Property

        Private Function RemoveOffsetLineCommand_CanExecute(obj As Object) As Boolean
            ' Enabled only when an offset line is really set, meaning OffsetLineId is neither
            ' Nothing nor InvalidElementId.
            If IntAutoDimLine.OffsetLineId IsNot Nothing AndAlso Not IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Sub RemoveOffsetLineCommand_Execute(oo As Models.ObjectOpt)
            WaitingForRevit = True
            m_Handler.request = EditIntAutoDimLineRequest.RemoveOffsetLine
            m_ExEvent.Raise()
        End Sub

        Public ReadOnly Property SaveCommand As ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
            End Get
        End Property

        Private Function SaveCommand_CanExecute(obj As Object) As Boolean
            ' Compares against the list selection rather than the model's orientation; for
            ' example, changing the selection away from the original value sets IsDirty to True
            ' even when both ids are unchanged.
            If OriginalIntAutoDimLine.DimensionLineId <> IntAutoDimLine.DimensionLineId OrElse
                OriginalIntAutoDimLine.OffsetLineId <> IntAutoDimLine.OffsetLineId OrElse
                OriginalIntAutoDimLine.ExteriorOrientation <> SelExteriorOrientation.Value Then
                IsDirty = True
            Else
                IsDirty = False
            End If

            ' The rules are checked in order. An offset line together with an orientation other
            ' than None blocks saving, and so does a spline that has neither. Otherwise Save is
            ' enabled only when IsDirty is True; for example, a valid OffsetLineId with a non-None
            ' orientation returns False and shows the first message.
            If IntAutoDimLine.OffsetLineId IsNot Nothing AndAlso Not IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId AndAlso Not IntAutoDimLine.ExteriorOrientation = Orientation.None Then
                Me.ErrorMessage = "Interior Dimesnions assigned to Exterior cannot have an Offset Line."
                Return False
            ElseIf IntAutoDimLine.IsSpline AndAlso
                (IntAutoDimLine.OffsetLineId Is Nothing OrElse IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId) AndAlso
                IntAutoDimLine.ExteriorOrientation = Orientation.None Then
                Me.ErrorMessage = "Warning: Spline Dimension Lines must be assigned an Offset Line or Exterior Orientation."
                Return False
            Else
                ErrorMessage = ""
                If IsDirty Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Private Sub SaveCommand_Execute(obj As Object)
            ' Modal saving only ends the dialog with DialogResult True, while modeless saving
            ' queues a Save request for the handler.
            If IsModalDialog Then
                Me.DialogResult = True
                Me.Close()
            Else
                WaitingForRevit = True
                m_Handler.request = EditIntAutoDimLineRequest.Save
                m_ExEvent.Raise()
            End If
        End Sub

        Public ReadOnly Property CloseCommand As ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
            End Get
        End Property

        Private Function CloseCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        Private Sub CloseCommand_Execute(oo As Models.ObjectOpt)
            ' Modal closing ends the dialog with DialogResult False. Modeless closing is ignored
            ' while a request is pending, and otherwise goes through SaveAndClose.
            If IsModalDialog Then
                Me.DialogResult = False
                Me.Close()
            Else
                If WaitingForRevit Then Return
                SaveAndClose()
            End If
        End Sub

        Public Sub New(v As View)
            MyBase.New()
            InitializeComponent()
            ActiveView = v

            IntAutoDimLine = New LotSpec.Revit.Models.IntAutoDimLine
            OriginalIntAutoDimLine = New LotSpec.Revit.Models.IntAutoDimLine
            ExteriorOrientations = New System.Collections.ObjectModel.ObservableCollection(Of LotSpec.Revit.Models.EnumModel)
            ' Each Orientation value becomes one choice, labelled with its name.
            For Each oe As Orientation In [Enum].GetValues(GetType(Orientation))
                Dim em As New LotSpec.Revit.Models.EnumModel(oe.ToString, oe)
                ExteriorOrientations.Add(em)
            Next

            ' Binding the window to itself lets the XAML reach IntAutoDimLine, ErrorMessage, the
            ' orientation choices and the commands directly.
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
