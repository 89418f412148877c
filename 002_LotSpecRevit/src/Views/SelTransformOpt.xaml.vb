' A window that lists the transform options of the current selection and passes every user action
' to Revit through an ExternalEvent. Each action stores a SelTransOptRequest on m_Handler, sets
' WaitingForRevit and then raises m_ExEvent. Selecting an option, editing it and removing it all
' follow this path. The caller must assign m_Handler and m_ExEvent and fill Opts before the window
' loads, because loading selects the first option and that raises a request at once. Closing is
' refused while a request is pending; once closed, the window drops its event, its handler and the
' app's reference to it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Telemetry
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Public Class SelTransformOpt
    ''' <summary>
    ''' Receives the request kind before each raise of m_ExEvent; the handler reads it when Revit
    ''' runs the event.
    ''' </summary>
    Public m_Handler As SelTransOptHandler
    Public m_ExEvent As ExternalEvent
    Public ActiveView As View
    ''' <summary>
    ''' Set to True before every raise; Window_Closing cancels any close while it is still True.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelTransformOpt))
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Opts must already hold at least one option here; assigning SelOpt fires OnSelOptChanged,
        ' which queues a SelChanged request.
        SelOpt = Opts(0)
    End Sub
    Public Property WaitingForRevit() As Boolean
        Get
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Holding the window open while a request is pending keeps Window_Closed from disposing
        ' m_ExEvent and clearing m_Handler before the handler runs.
        If WaitingForRevit Then
            e.Cancel = True
        End If
    End Sub
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' Releases the binding source, the external event and the handler, and clears the
        ' app-level reference so the app no longer points at this closed window.
        DataContext = Nothing
        m_ExEvent.Dispose()
        m_ExEvent = Nothing
        m_Handler = Nothing
        ExtApp.thisApp.SelTransformOpt = Nothing
    End Sub
    Public Shared ReadOnly SelElemCountProperty As DependencyProperty = DependencyProperty.Register(
    "SelElemCount", GetType(Integer), GetType(SelTransformOpt))
    Public Property SelElemCount() As Integer
        Get
            Return CType(GetValue(SelElemCountProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(SelElemCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptsProperty As DependencyProperty = DependencyProperty.Register(
    "Opts", GetType(ObservableCollection(Of TransformOpt)), GetType(SelTransformOpt))
    Public Property Opts() As ObservableCollection(Of TransformOpt)
        Get
            Return CType(GetValue(OptsProperty), ObservableCollection(Of TransformOpt))
        End Get
        Set(value As ObservableCollection(Of TransformOpt))
            SetValue(OptsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelOptProperty As DependencyProperty = DependencyProperty.Register(
    "SelOpt", GetType(TransformOpt), GetType(SelTransformOpt), New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))
    Public Property SelOpt() As TransformOpt
        Get
            Return CType(GetValue(SelOptProperty), TransformOpt)
        End Get
        Set(value As TransformOpt)
            SetValue(SelOptProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The property system calls this only when the new value differs from the old one, so
    ''' reselecting the current option queues nothing. A change to Nothing still raises the event.
    ''' </summary>
    Private Shared Sub OnSelOptChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim win = CType(d, SelTransformOpt)
        win.WaitingForRevit = True
        win.m_Handler.request = SelTransOptRequest.SelChanged
        win.m_ExEvent.Raise()
    End Sub
    Private Sub EditOption(sender As Object, e As MouseButtonEventArgs)
        WaitingForRevit = True
        m_Handler.request = SelTransOptRequest.ShowEditDialog
        m_ExEvent.Raise()
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' OK takes the same path as the mouse edit handler; the empty event arguments are not read.
    ''' </summary>
    Private Sub OkCommand_Execute(obj As Object)
        EditOption(Nothing, Nothing)
    End Sub
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(obj As Object)
        Close()
    End Sub
    Public ReadOnly Property DeleteCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when an option is selected and either it has no conditions or its first
    ''' condition has a non-empty rule. For example, an option whose first condition's rule is ""
    ''' cannot be deleted.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
        If SelOpt Is Nothing Then Return False
        If SelOpt.Conditions.Count > 0 Then
            If String.IsNullOrEmpty(SelOpt.Conditions(0).Rule) Then
                Return False
            End If
        End If
        Return True
    End Function
    Private Sub DeleteCommand_Execute(obj As Object)
        ' The prompt shows the count of SelOpt.Elems; only a Yes answer queues RemoveOpt and locks
        ' the window.
        If MessageBox.Show("Remove Transform Option from (" & SelOpt.Elems.Count & ") object(s)?", "Remove Transform Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            WaitingForRevit = True
            m_Handler.request = SelTransOptRequest.RemoveOpt
            m_ExEvent.Raise()
        End If
    End Sub
    Public Sub New(_view As View)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ActiveView = _view
        ' Starts empty; setting DataContext to the window itself lets the XAML bind to Opts,
        ' SelOpt, SelElemCount and the commands.
        Opts = New ObservableCollection(Of TransformOpt)
        DataContext = Me
    End Sub

End Class
End Namespace
