' A modeless window that lists text options for Revit elements. User actions do not touch Revit
' from here: each one sets a request on m_Handler, raises m_ExEvent, and sets WaitingForRevit, and
' closing is refused while that flag stays true. Window_Loaded selects the first option, which
' sends the first SelChanged request. Opts must therefore be filled, and both m_Handler and
' m_ExEvent assigned, before the window loads.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports LotSpec.Revit.Models

Namespace Views
Public Class SelTextOpt
    ''' <summary>
    ''' Assigned from outside the window. Its request field tells the handler which action to run
    ''' when m_ExEvent fires.
    ''' </summary>
    Public m_Handler As SelTextOptHandler
    Public m_ExEvent As Autodesk.Revit.UI.ExternalEvent
    Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
        DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelTextOpt))

    Public Property WaitingForRevit As Boolean
        Get
            Return GetValue(WaitingForRevitProperty)
        End Get
        Set(value As Boolean)
            SetValue(WaitingForRevitProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelElemCountProperty As DependencyProperty =
        DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(SelTextOpt))

    Public Property SelElemCount As Integer
        Get
            Return GetValue(SelElemCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelElemCountProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OptsProperty As DependencyProperty =
        DependencyProperty.Register("Opts", GetType(ObjectModel.ObservableCollection(Of TextOpt)), GetType(SelTextOpt))

    Public Property Opts As ObjectModel.ObservableCollection(Of TextOpt)
        Get
            Return GetValue(OptsProperty)
        End Get
        Set(value As ObjectModel.ObservableCollection(Of TextOpt))
            SetValue(OptsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered with OnSelOptChanged, so every new selection queues a request to Revit.
    ''' </summary>
    Public Shared ReadOnly SelOptProperty As DependencyProperty =
        DependencyProperty.Register("SelOpt", GetType(TextOpt), GetType(SelTextOpt),
                                    New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))

    Public Property SelOpt As TextOpt
        Get
            Return GetValue(SelOptProperty)
        End Get
        Set(value As TextOpt)
            SetValue(SelOptProperty, value)
        End Set
    End Property

    Private Shared Sub OnSelOptChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim mySelf As SelTextOpt = CType(d, SelTextOpt)
        mySelf.WaitingForRevit = True
        mySelf.m_Handler.request = SelTextOptRequest.SelChanged
        mySelf.m_ExEvent.Raise()
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Requires Opts to hold at least one option. Setting SelOpt raises the first SelChanged
        ' request.
        SelOpt = Opts(0)
    End Sub
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' Prevents the window from closing while a raised request is still pending.
        If WaitingForRevit Then
            e.Cancel = True
        End If
    End Sub
    Private Sub Window_Closed(sender As Object, e As EventArgs)
        DataContext = Nothing
        ' Releases the external event and clears ExtApp.thisApp.SelTextOpt, so the application no
        ' longer holds this window.
        m_ExEvent.Dispose()
        m_ExEvent = Nothing
        m_Handler = Nothing
        ExtApp.thisApp.SelTextOpt = Nothing
    End Sub
    ''' <summary>
    ''' Called from the mouse handler wired in XAML and from OkCommand, which passes Nothing for
    ''' both arguments.
    ''' </summary>
    Private Sub EditOption(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        WaitingForRevit = True
        m_Handler.request = SelTextOptRequest.ShowEditDialog
        m_ExEvent.Raise()
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
    ReadOnly Property OkCommand() As System.Windows.Input.ICommand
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

    ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(obj As Object)
        Close()
    End Sub

    ReadOnly Property DeleteCommand() As System.Windows.Input.ICommand
        Get
            Return New LotSpec.Revit.Helpers.RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Disabled when nothing is selected or when the first condition has an empty rule. For
    ''' example, Conditions(0).Rule = "" disables the command, while an option with no conditions
    ''' leaves it enabled.
    ''' </summary>
    Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
        If SelOpt Is Nothing Then Return False
        If SelOpt.Conditions.Count > 0 AndAlso String.IsNullOrEmpty(SelOpt.Conditions(0).Rule) Then
            Return False
        End If
        Return True
    End Function
    Private Sub DeleteCommand_Execute(obj As Object)
        ' The prompt shows how many elements in SelOpt.Elems the option will be removed from.
        ' Nothing is sent to Revit unless the user answers Yes.
        If MessageBox.Show("Remove Text Option from (" & SelOpt.Elems.Count & ") object(s)?",
                           "Remove Text Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) _
                           = MessageBoxResult.Yes Then
            WaitingForRevit = True
            m_Handler.request = SelTextOptRequest.RemoveOpt
            m_ExEvent.Raise()
        End If
    End Sub
    Public Sub New(_view As Autodesk.Revit.DB.View)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ActiveView = _view
        ' Starts empty, so the caller must fill Opts before the window loads.
        Opts = New ObjectModel.ObservableCollection(Of TextOpt)
        DataContext = Me
    End Sub
    Public ActiveView As Autodesk.Revit.DB.View
End Class

End Namespace
