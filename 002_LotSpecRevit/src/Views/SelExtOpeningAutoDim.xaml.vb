' Drives a modeless window for choosing and managing exterior opening auto-dimension options on
' selected Revit elements. The window never touches the model itself: every action sets
' m_Handler.request, marks WaitingForRevit and raises m_ExEvent, so the handler carries out the
' request inside Revit's API context. Changing SelOpt, the OK command, a double-click through
' EditOption and a confirmed delete all follow this path. The creator must fill Opts and assign
' m_Handler and m_ExEvent before the window loads, because loading selects the first option and so
' raises the event at once.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports LotSpec.Common.Models


Namespace Views
Partial Public Class SelExtOpeningAutoDim
    ''' <summary>
    ''' True from the moment a request is raised until it is set back to False elsewhere; while it
    ''' is true the window refuses to close.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = _
        DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelExtOpeningAutoDim))
    Property WaitingForRevit() As Boolean
        Get
            Return GetValue(Views.SelExtOpeningAutoDim.WaitingForRevitProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(Views.SelExtOpeningAutoDim.WaitingForRevitProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Exposed for binding; no code in this file assigns it.
    ''' </summary>
    Public Shared ReadOnly SelElemCountProperty As DependencyProperty = _
        DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(SelExtOpeningAutoDim))
    Property SelElemCount() As Integer
        Get
            Return GetValue(Views.SelExtOpeningAutoDim.SelElemCountProperty)
        End Get
        Set(ByVal Value As Integer)
            SetValue(Views.SelExtOpeningAutoDim.SelElemCountProperty, Value)
        End Set
    End Property

    Public Shared ReadOnly OptsProperty As DependencyProperty = _
        DependencyProperty.Register("Opts", GetType(ObservableCollection(Of Models.ExtOpeningAutoDim)), GetType(SelExtOpeningAutoDim))
    Public Property Opts() As ObservableCollection(Of Models.ExtOpeningAutoDim)
        Get
            Return GetValue(Views.SelExtOpeningAutoDim.OptsProperty)
        End Get
        Set(ByVal _RelDocs As ObservableCollection(Of Models.ExtOpeningAutoDim))
            SetValue(Views.SelExtOpeningAutoDim.OptsProperty, _RelDocs)
        End Set
    End Property

    ''' <summary>
    ''' The change callback fires only when the value actually differs, so re-selecting the same
    ''' option raises no request.
    ''' </summary>
    Public Shared ReadOnly SelOptProperty As DependencyProperty = _
        DependencyProperty.Register("SelOpt", GetType(Models.ExtOpeningAutoDim), GetType(SelExtOpeningAutoDim), _
                                    New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))
    Public Property SelOpt() As Models.ExtOpeningAutoDim
        Get
            Return GetValue(Views.SelExtOpeningAutoDim.SelOptProperty)
        End Get
        Set(ByVal _SelOptn As Models.ExtOpeningAutoDim)
            SetValue(Views.SelExtOpeningAutoDim.SelOptProperty, _SelOptn)
        End Set
    End Property

    ''' <summary>
    ''' Asks the handler to refresh for the newly chosen option; m_Handler and m_ExEvent must
    ''' already be set, because both are used without checks.
    ''' </summary>
    Private Shared Sub OnSelOptChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim autoDimWin As SelExtOpeningAutoDim = d

        autoDimWin.WaitingForRevit = True
        autoDimWin.m_Handler.request = SelExtOpeningAutoDimRequest.SelChanged
        autoDimWin.m_ExEvent.Raise()
    End Sub

    Public m_Handler As SelExtOpeningAutoDimHandler
    Public m_ExEvent As ExternalEvent

    ''' <summary>
    ''' Needs at least one item in Opts; assigning the first item triggers OnSelOptChanged and with
    ''' it the first SelChanged request.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SelOpt = Opts(0)
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' Blocks closing while a request is pending, because closing disposes m_ExEvent and clears
        ' m_Handler.
        If WaitingForRevit Then e.Cancel = True
    End Sub

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs)
        ' Releases the bindings, disposes the external event and drops the app-wide reference held
        ' in ExtApp.thisApp.
        Me.DataContext = Nothing

        m_ExEvent.Dispose()
        m_ExEvent = Nothing
        m_Handler = Nothing

        ExtApp.thisApp.SelExtOpeningAutoDim = Nothing
    End Sub

    ''' <summary>
    ''' Shared by the grid double-click and OkCommand, which passes Nothing for both arguments.
    ''' </summary>
    Private Sub EditOption(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        WaitingForRevit = True
        m_Handler.request = SelExtOpeningAutoDimRequest.ShowEditDialog
        m_ExEvent.Raise()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        'does not depend on selection
        Return True
    End Function

    Private Sub OkCommand_Execute(ByVal obj As Object)
        EditOption(Nothing, Nothing)
    End Sub

    ReadOnly Property CancelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        'does not depend on selection
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal obj As Object)
        Me.Close()
    End Sub

    ReadOnly Property DeleteCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Removal is allowed only when the option is in use, which here means a first condition with a
    ''' ViewId. An option with no conditions, or whose first condition has no ViewId, cannot be
    ''' removed.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(ByVal obj As Object) As Boolean
        'Option must be used at least once
        If SelOpt Is Nothing Then Return False
        If SelOpt.Conditions.Count < 1 OrElse SelOpt.Conditions(0).ViewId Is Nothing Then Return False

        Return True
    End Function

    Private Sub DeleteCommand_Execute(ByVal obj As Object)
        ' The confirmation shows the count of SelOpt.Elems; on No nothing is sent to Revit and
        ' WaitingForRevit stays unchanged.
        If MessageBox.Show("Remove Exterior Opening Auto Dim from (" & SelOpt.Elems.Count & ") object(s)?", _
                           "Remove Exterior Opening Auto Dim(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            WaitingForRevit = True

            m_Handler.request = SelExtOpeningAutoDimRequest.RemoveOpt
            m_ExEvent.Raise()
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Starts empty, so items must be added before the window loads.
        Opts = New ObservableCollection(Of Models.ExtOpeningAutoDim)
        Me.DataContext = Me
    End Sub
End Class
End Namespace
