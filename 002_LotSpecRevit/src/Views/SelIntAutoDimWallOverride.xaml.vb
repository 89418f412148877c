' Hosts a WPF window that lists wall override options in Opts for the user to choose from. It
' forwards each action to Revit by setting m_Handler.request and raising m_ExEvent. Changing
' SelOpt, including the first pick made on load, raises SelChanged, so m_Handler and m_ExEvent
' must be assigned before the window loads. Edit, OK and Remove set WaitingForRevit, which blocks
' closing, and Window_Closed disposes the event and clears the application's reference to the
' window.
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.UI
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Namespace Views
Public Class SelIntAutoDimWallOverride
  Public m_Handler As SelIntAutoDimWallOverrideHandler
  Public m_ExEvent As ExternalEvent
  Public ActiveView As DB.View

  Public Property WaitingForRevit As Boolean
    Get
      Return GetValue(WaitingForRevitProperty)
    End Get
    Set(value As Boolean)
      SetValue(WaitingForRevitProperty, value)
    End Set
  End Property
  Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
    DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(SelIntAutoDimWallOverride))

  Public Property SelElemCount As Integer
    Get
      Return GetValue(SelElemCountProperty)
    End Get
    Set(value As Integer)
      SetValue(SelElemCountProperty, value)
    End Set
  End Property
  Public Shared ReadOnly SelElemCountProperty As DependencyProperty =
    DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(SelIntAutoDimWallOverride))

  Public Property Opts As ObservableCollection(Of IntAutoDimWallOverride)
    Get
      Return GetValue(OptsProperty)
    End Get
    Set(value As ObservableCollection(Of IntAutoDimWallOverride))
      SetValue(OptsProperty, value)
    End Set
  End Property
  Public Shared ReadOnly OptsProperty As DependencyProperty =
    DependencyProperty.Register("Opts", GetType(ObservableCollection(Of IntAutoDimWallOverride)), GetType(SelIntAutoDimWallOverride))

  Public Property SelOpt As IntAutoDimWallOverride
    Get
      Return GetValue(SelOptProperty)
    End Get
    Set(value As IntAutoDimWallOverride)
      SetValue(SelOptProperty, value)
    End Set
  End Property
  Public Shared ReadOnly SelOptProperty As DependencyProperty =
    DependencyProperty.Register("SelOpt", GetType(IntAutoDimWallOverride), GetType(SelIntAutoDimWallOverride),
                                New FrameworkPropertyMetadata(AddressOf OnSelOptChanged))
  ''' <summary>
  ''' Runs only when SelOpt actually changes, including a change to Nothing, and each change costs
  ''' one Revit request.
  ''' </summary>
  Private Shared Sub OnSelOptChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim so As SelIntAutoDimWallOverride = d
    so.WaitingForRevit = True
    so.m_Handler.request = SelIntAutoDimWallOverrideRequest.SelChanged
    so.m_ExEvent.Raise()
  End Sub


#Region "Window Event Handlers"
  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    ' Opts must hold at least one option by now, because indexing an empty collection throws.
    SelOpt = Opts(0)
  End Sub

  Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
    ' A pending request keeps the window open so m_ExEvent is not disposed underneath it.
    If WaitingForRevit Then
      e.Cancel = True
      Return
    End If
  End Sub

  Private Sub Window_Closed(sender As Object, e As EventArgs)
    ' Detaches bindings before the Revit event is released.
    DataContext = Nothing

    m_ExEvent.Dispose()
    m_ExEvent = Nothing
    m_Handler = Nothing
    ExtApp.thisApp.SelIntAutoDimWallOverride = Nothing
  End Sub
#End Region

  Public Sub New(v As DB.View)
    InitializeComponent()
    ActiveView = v
    ' Starts empty, so options must be added before the window loads.
    Opts = New ObservableCollection(Of IntAutoDimWallOverride)
    DataContext = Me
  End Sub


#Region "Buttons"
  ''' <summary>
  ''' Also called by OkCommand with Nothing arguments, so it must not rely on sender or e.
  ''' </summary>
  Private Sub EditOption(sender As Object, e As MouseButtonEventArgs)
    WaitingForRevit = True
    m_Handler.request = SelIntAutoDimWallOverrideRequest.ShowEditDialog
    m_ExEvent.Raise()
  End Sub

  Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

  Public ReadOnly Property OkCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
    End Get
  End Property
  Private Function OkCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub OkCommand_Execute(obj As Object)
    EditOption(Nothing, Nothing)
  End Sub

  Public ReadOnly Property CancelCommand As System.Windows.Input.ICommand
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

  Public ReadOnly Property DeleteCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf DeleteCommand_Execute, AddressOf DeleteCommand_CanExecute)
    End Get
  End Property
  ''' <summary>
  ''' REMOVE is enabled only when the selected override has at least one checked view. It is
  ''' disabled while SelOpt is Nothing.
  ''' </summary>
  Private Function DeleteCommand_CanExecute(obj As Object) As Boolean
    If SelOpt Is Nothing Then
      Return False
    End If
    For Each vm As ViewModel In SelOpt.Views
      If vm.IsChecked = True Then
        Return True
      End If
    Next

    Return False
  End Function
  Private Sub DeleteCommand_Execute(obj As Object)
    ' The count shown is the number of walls carrying the selected option, and any answer but Yes
    ' leaves them unchanged.
    If MessageBox.Show("Remove Wall Override from (" & SelOpt.Elems.Count & ") wall(s)?",
                       "Remove Wall Override(s)?",
                       MessageBoxButton.YesNo,
                       MessageBoxImage.Question) <> MessageBoxResult.Yes Then

      Return
    End If

    ' Marks the window busy so it cannot close until Revit has handled the removal.
    WaitingForRevit = True
    m_Handler.request = SelIntAutoDimWallOverrideRequest.RemoveOpt
    m_ExEvent.Raise()
  End Sub
#End Region
End Class
End Namespace
