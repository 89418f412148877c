' Runs a modeless window for picking and removing property options on the current selection, for
' the view passed to the constructor. User actions are forwarded to Revit rather than performed
' here. The code stores a SelPropertyOptRequest in m_Handler.request, sets WaitingForRevit and
' raises m_ExEvent, leaving the handler to do the work in a valid API context. Selecting an
' option, OK, double-click and confirmed removal share that route. Opts, m_Handler and m_ExEvent
' have to be ready before Loaded, which picks the first option and immediately raises a SelChanged
' request.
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
Partial Public Class SelPropertyOpt
    ''' <summary>
    ''' Pending-request flag; Window_Closing reads it and refuses to close until it returns to
    ''' False.
    ''' </summary>
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty = _
        DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelPropertyOpt))
    Property WaitingForRevit() As Boolean
        Get
            Return GetValue(Views.SelPropertyOpt.WaitingForRevitProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetValue(Views.SelPropertyOpt.WaitingForRevitProperty, Value)
        End Set
    End Property

    Public Shared ReadOnly SelElemCountProperty As DependencyProperty = _
        DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(SelPropertyOpt))
    Property SelElemCount() As Integer
        Get
            Return GetValue(Views.SelPropertyOpt.SelElemCountProperty)
        End Get
        Set(ByVal Value As Integer)
            SetValue(Views.SelPropertyOpt.SelElemCountProperty, Value)
        End Set
    End Property

    Public Shared ReadOnly OptsProperty As DependencyProperty = _
        DependencyProperty.Register("Opts", GetType(ObservableCollection(Of Models.PropertyOpt)), GetType(SelPropertyOpt))
    Public Property Opts() As ObservableCollection(Of Models.PropertyOpt)
        Get
            Return GetValue(Views.SelPropertyOpt.OptsProperty)
        End Get
        Set(ByVal _RelDocs As ObservableCollection(Of Models.PropertyOpt))
            SetValue(Views.SelPropertyOpt.OptsProperty, _RelDocs)
        End Set
    End Property

    ''' <summary>
    ''' Registered with a change callback, so setting SelOpt to a different option sends a request
    ''' to Revit; assigning the same option again does not.
    ''' </summary>
    Public Shared ReadOnly SelOptProperty As DependencyProperty = _
        DependencyProperty.Register("SelOpt", GetType(Models.PropertyOpt), GetType(SelPropertyOpt), _
                                    New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))
    Public Property SelOpt() As Models.PropertyOpt
        Get
            Return GetValue(Views.SelPropertyOpt.SelOptProperty)
        End Get
        Set(ByVal _SelOptn As Models.PropertyOpt)
            SetValue(Views.SelPropertyOpt.SelOptProperty, _SelOptn)
        End Set
    End Property

    ''' <summary>
    ''' Uses m_Handler and m_ExEvent without checks, so both must be assigned before SelOpt first
    ''' changes.
    ''' </summary>
    Private Shared Sub OnSelOptChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim optWin As SelPropertyOpt = d

        optWin.WaitingForRevit = True
        optWin.m_Handler.request = SelPropertyOptRequest.SelChanged
        optWin.m_ExEvent.Raise()
    End Sub

    Public m_Handler As SelPropertyOptHandler
    Public m_ExEvent As ExternalEvent

    ''' <summary>
    ''' Stored from the constructor argument; nothing else in this file reads it.
    ''' </summary>
    Public ActiveView As View

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SelOpt = Opts(0)
    End Sub

    ''' <summary>
    ''' Closing now would dispose m_ExEvent and clear m_Handler while a request is still
    ''' outstanding, so the close is cancelled.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        If WaitingForRevit Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Disposes the external event and clears the matching ExtApp.thisApp entry, so the closed
    ''' window is no longer referenced from there.
    ''' </summary>
    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs)
        Me.DataContext = Nothing

        m_ExEvent.Dispose()
        m_ExEvent = Nothing
        m_Handler = Nothing

        ExtApp.thisApp.SelPropertyOpt = Nothing
    End Sub

    ''' <summary>
    ''' Reached both from the grid double-click and from OkCommand with Nothing arguments.
    ''' </summary>
    Private Sub EditOption(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        WaitingForRevit = True
        m_Handler.request = SelPropertyOptRequest.ShowEditDialog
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
    ''' An option with no conditions can be removed; only a first condition with a null or empty
    ''' rule blocks removal. For example, no conditions gives True, Conditions(0).Rule = "" gives
    ''' False, and Conditions(0).Rule = "x" gives True.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(ByVal obj As Object) As Boolean
        If SelOpt Is Nothing Then Return False
        'Option must be used at least once
        If SelOpt.Conditions.Count > 0 AndAlso String.IsNullOrEmpty(SelOpt.Conditions(0).Rule) Then
            Return False
        End If

        Return True
    End Function

    Private Sub DeleteCommand_Execute(ByVal obj As Object)
        ' Only a Yes answer marks the window as waiting and sends RemoveOpt; the prompt counts
        ' SelOpt.Elems.
        If MessageBox.Show("Remove Property Option from (" & SelOpt.Elems.Count & ") object(s)?", _
                           "Remove Property Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            WaitingForRevit = True

            m_Handler.request = SelPropertyOptRequest.RemoveOpt
            m_ExEvent.Raise()
        End If
    End Sub

    Public Sub New(_view As View)
        ' This call is required by the designer.
        InitializeComponent()
        ActiveView = _view

        ' Empty until filled; Window_Loaded indexes Opts(0), so it must hold an item by then.
        Opts = New ObservableCollection(Of Models.PropertyOpt)
        Me.DataContext = Me
    End Sub
End Class
End Namespace
