' Code-behind for a WPF window that lets the user pick one object option from Opts and act on it
' in Revit. Each action that must touch the model works the same way: set WaitingForRevit, write a
' SelObjectOptRequest into m_Handler.request, then raise m_ExEvent so the handler runs later in
' Revit's API context. The actions are changing the selection, opening the edit dialog and
' removing the option. WaitingForRevit blocks closing while a request is pending. Closing disposes
' the external event, drops the handler and clears ExtApp.thisApp.SelTransformOpt.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports LotSpec.Revit.Models

Namespace Views
    Public Class SelObjectOpt
        ''' <summary>
        ''' The creator must assign this and m_ExEvent before any request is made, because the
        ''' constructor leaves both unset and every request path dereferences them.
        ''' </summary>
        Public m_Handler As SelObjectOptHandler
        Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent
        Public ActiveView As Autodesk.Revit.DB.View


        ''' <summary>
        ''' Bindable flag marking that a request has been raised to Revit. This class sets it but
        ''' never clears it, so whatever completes a request has to reset it before the window can
        ''' close.
        ''' </summary>
        Public Shared WaitingForRevitProperty As DependencyProperty = DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelObjectOpt))
        Public Property WaitingForRevit() As Boolean
            Get
                Return CBool(GetValue(WaitingForRevitProperty))
            End Get
            Set(value As Boolean)
                SetValue(WaitingForRevitProperty, value)
            End Set
        End Property
        Public Shared SelElemCountProperty As DependencyProperty = DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(SelObjectOpt))
        Public Property SelElemCount() As Integer
            Get
                Return CInt(GetValue(SelElemCountProperty))
            End Get
            Set(value As Integer)
                SetValue(SelElemCountProperty, value)
            End Set
        End Property
        Public Shared OptsProperty As DependencyProperty = DependencyProperty.Register("Opts", GetType(ObservableCollection(Of ObjectOpt)), GetType(SelObjectOpt))
        Public Property Opts() As ObservableCollection(Of ObjectOpt)
            Get
                Return GetValue(OptsProperty)
            End Get
            Set(value As ObservableCollection(Of ObjectOpt))
                SetValue(OptsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered with a change callback, so any new value, from binding or code, raises a
        ''' SelChanged request. Assigning the value it already holds does not fire the callback.
        ''' </summary>
        Public Shared SelOptProperty As DependencyProperty = DependencyProperty.Register("SelOpt", GetType(ObjectOpt), GetType(SelObjectOpt), New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))
        Public Property SelOpt() As ObjectOpt
            Get
                Return GetValue(SelOptProperty)
            End Get
            Set(value As ObjectOpt)
                SetValue(SelOptProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Shared callback, where d is the window whose SelOpt changed. The request field is
        ''' written before Raise so the handler reads SelChanged when it runs.
        ''' </summary>
        Private Shared Sub OnSelOptChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim thisSOW As SelObjectOpt
            thisSOW = CType(d, SelObjectOpt)
            thisSOW.WaitingForRevit = True
            thisSOW.m_Handler.request = SelObjectOptRequest.SelChanged
            thisSOW.m_ExEvent.Raise()
        End Sub

        ''' <summary>
        ''' Selecting the first item fires OnSelOptChanged, so a SelChanged request goes out on
        ''' load. Opts must already hold at least one item, since Item(0) throws on an empty
        ''' collection.
        ''' </summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            SelOpt = Opts.Item(0)
        End Sub
        ''' <summary>
        ''' Refuses to close while a request is pending, because Window_Closed disposes the external
        ''' event the pending request relies on.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            If WaitingForRevit Then
                e.Cancel = True
            End If
        End Sub
        Private Sub Window_Closed(sender As Object, e As EventArgs)
            Me.DataContext = Nothing
            Me.m_ExEvent.Dispose()
            Me.m_ExEvent = Nothing
            Me.m_Handler = Nothing
            ExtApp.thisApp.SelTransformOpt = Nothing
        End Sub

        ''' <summary>
        ''' Also reused by OkCommand with Nothing for both arguments, which works because neither
        ''' argument is read.
        ''' </summary>
        Private Sub EditOption(sender As Object, e As MouseButtonEventArgs)
            WaitingForRevit = True
            Me.m_Handler.request = SelObjectOptRequest.ShowEditDialog
            Me.m_ExEvent.Raise()
        End Sub

        Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub


        ''' <summary>
        ''' Each read builds a new RelayCommand. CanExecute is always true, so OK simply opens the
        ''' edit dialog through EditOption.
        ''' </summary>
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        Private Function OkCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        Private Sub OkCommand_Execute(obj As Object)
            EditOption(Nothing, Nothing)
        End Sub
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        Private Sub CancelCommand_Execute(obj As Object)
            Me.Close()
        End Sub

        Public ReadOnly Property DeleteCommand As ICommand
            Get
                Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Delete is offered only when an option is selected and that option carries a non-empty
        ''' Rule.
        ''' </summary>
        Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
            If SelOpt Is Nothing OrElse String.IsNullOrEmpty(SelOpt.Rule) Then Return False
            Return True
        End Function
        Private Sub DeleteCommand_Execute(obj As Object)
            ' The prompt shows the count of SelOpt.Elems, e.g. three elements reads "Remove Object
            ' Option from (3) object(s)?". Only Yes raises RemoveOpt; No leaves WaitingForRevit
            ' untouched.
            If MessageBox.Show("Remove Object Option from (" & SelOpt.Elems.Count & ") object(s)?", "Remove Objecct Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                WaitingForRevit = True
                Me.m_Handler.request = SelObjectOptRequest.RemoveOpt
                Me.m_ExEvent.Raise()
            End If
        End Sub

        ''' <summary>
        ''' Opts starts empty and must be filled before the window loads. DataContext is the window
        ''' itself, so the XAML binds straight to these properties.
        ''' </summary>
        Public Sub New(v As Autodesk.Revit.DB.View)
            InitializeComponent()
            ActiveView = v

            Me.Opts = New ObservableCollection(Of ObjectOpt)


            Me.DataContext = Me
        End Sub
    End Class
End Namespace
