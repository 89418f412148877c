' Hosts a WPF window that edits the interior auto-dimension mode that a wall override applies in
' each view. The XAML binds to its dependency properties and ICommand properties through
' DataContext = Me. As a modal dialog, Save and Close only set DialogResult. When modeless, each
' action sets m_Handler.request and raises m_ExEvent, so the Revit work runs in the handler.
' PrepareForEdit needs the current and original overrides already assigned. SaveCommand_CanExecute
' compares the two and records IsDirty and IsValid, which SaveAndClose later reads to decide
' whether to prompt.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Public Class EditIntAutoDimWallOverride
  ''' <summary>
  ''' Used only when modeless; Window_Closed disposes the event and drops both references.
  ''' </summary>
  Public m_Handler As EditIntAutoDimWallOverrideHandler
  Public m_ExEvent As ExternalEvent
  Public ActiveView As DB.View

  Public Property IsModalDialog As Boolean
    Get
      Return GetValue(IsModalDialogProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(IsModalDialogProperty, value)
    End Set
  End Property
  Public Shared ReadOnly IsModalDialogProperty As DependencyProperty =
    DependencyProperty.Register("IsModalDialog", GetType(Boolean), GetType(EditIntAutoDimWallOverride))

  Public Property ShowSelectedObjectCount As Boolean
    Get
      Return GetValue(ShowSelectedObjectCountProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(ShowSelectedObjectCountProperty, value)
    End Set
  End Property
  Public Shared ReadOnly ShowSelectedObjectCountProperty As DependencyProperty =
    DependencyProperty.Register("ShowSelectedObjectCount", GetType(Boolean), GetType(EditIntAutoDimWallOverride))

  ''' <summary>
  ''' Set True before each request that needs Revit; while True, closing is cancelled and
  ''' CloseCommand does nothing.
  ''' </summary>
  Public Property WaitingForRevit As Boolean
    Get
      Return GetValue(WaitingForRevitProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(WaitingForRevitProperty, value)
    End Set
  End Property
  Public Shared ReadOnly WaitingForRevitProperty As DependencyProperty =
    DependencyProperty.Register("WaitingForRevit", GetType(Boolean), GetType(EditIntAutoDimWallOverride))

  Public Property ErrorMessage As String
    Get
      Return GetValue(ErrorMessageProperty)
    End Get
    Set(ByVal value As String)
      SetValue(ErrorMessageProperty, value)
    End Set
  End Property
  Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
    DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditIntAutoDimWallOverride))

  Public Property SelElemCount As Integer
    Get
      Return GetValue(SelElemCountProperty)
    End Get
    Set(ByVal value As Integer)
      SetValue(SelElemCountProperty, value)
    End Set
  End Property
  Public Shared ReadOnly SelElemCountProperty As DependencyProperty =
    DependencyProperty.Register("SelElemCount", GetType(Integer), GetType(EditIntAutoDimWallOverride))

  Public Property IntAutoDimWallOverride As IntAutoDimWallOverride
    Get
      Return GetValue(IntAutoDimWallOverrideProperty)
    End Get
    Set(ByVal value As IntAutoDimWallOverride)
      SetValue(IntAutoDimWallOverrideProperty, value)
    End Set
  End Property
  Public Shared ReadOnly IntAutoDimWallOverrideProperty As DependencyProperty =
    DependencyProperty.Register("IntAutoDimWallOverride", GetType(IntAutoDimWallOverride), GetType(EditIntAutoDimWallOverride))

  Public Property IntAutoDimWallModes As ObservableCollection(Of EnumModel)
    Get
      Return GetValue(IntAutoDimWallModesProperty)
    End Get
    Set(ByVal value As ObservableCollection(Of EnumModel))
      SetValue(IntAutoDimWallModesProperty, value)
    End Set
  End Property
  Public Shared ReadOnly IntAutoDimWallModesProperty As DependencyProperty =
    DependencyProperty.Register("IntAutoDimWallModes", GetType(ObservableCollection(Of EnumModel)), GetType(EditIntAutoDimWallOverride))

  ''' <summary>
  ''' Asks the handler for a RefreshLabels pass and marks the window busy until Revit answers.
  ''' </summary>
  Private Sub RefreshLabels()
    WaitingForRevit = True
    m_Handler.request = EditIntAutoDimWallOverrideRequest.RefreshLabels
    m_ExEvent.Raise()
  End Sub

#Region "Window Levet Events"
  ''' <summary>
  ''' Starts True so a title-bar close is intercepted and routed through SaveAndClose, which clears
  ''' it so the close that follows is not intercepted again.
  ''' </summary>
  Public RedXClose As Boolean = True
  ''' <summary>
  ''' Both are written only by SaveCommand_CanExecute; until that has run they stay False, so
  ''' SaveAndClose closes without prompting.
  ''' </summary>
  Private IsDirty As Boolean = False
  Private IsValid As Boolean = False
  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    ' A modal dialog sends no Revit requests of its own.
    If IsModalDialog Then
      Return
    End If

    RefreshLabels()
  End Sub

  Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
    If IsModalDialog Then
      Return
    End If

    ' A pending request keeps the window open; otherwise Window_Closed would dispose m_ExEvent and
    ' clear m_Handler while that request is outstanding.
    If WaitingForRevit Then
      e.Cancel = True
      Return
    End If

    If RedXClose Then
      ' The close is cancelled here and handed to a Revit Close or SaveAndClose request instead.
      e.Cancel = True
      SaveAndClose()
    End If
  End Sub

  Private Sub Window_Closed(sender As Object, e As EventArgs)
    ' Detaches bindings from this closed window.
    DataContext = Nothing

    If IsModalDialog Then
      Return
    End If

    m_ExEvent.Dispose()
    m_ExEvent = Nothing
    m_Handler = Nothing
    ' Clears the application's reference to this window after its event is released.
    ExtApp.thisApp.EditIntAutoDimWallOverride = Nothing
  End Sub

  Private Sub SaveAndClose()
    RedXClose = False

    ' An unchanged override (IsDirty False) or an invalid one (IsValid False) closes with no
    ' prompt.
    If IsDirty AndAlso IsValid Then
      If MessageBox.Show("Save changes to Wall Override?",
                         "Save?",
                         MessageBoxButton.YesNo,
                         MessageBoxImage.Question) = MessageBoxResult.Yes Then
        WaitingForRevit = True
        m_Handler.request = EditIntAutoDimWallOverrideRequest.SaveAndClose
        m_ExEvent.Raise()
      Else
        ' Declining still goes through a Revit request, but without marking the window busy.
        m_Handler.request = EditIntAutoDimWallOverrideRequest.Close
        m_ExEvent.Raise()
      End If
    Else
      m_Handler.request = EditIntAutoDimWallOverrideRequest.Close
      m_ExEvent.Raise()
    End If
  End Sub
#End Region

#Region "Data"
  Public OriginalIntAutoDimWallOverride As IntAutoDimWallOverride
  Public ProjIntAutoDimWallMode As IntAutoDimWallMode = IntAutoDimWallMode.zUnSet
  Public ProjIntAutoDimWallTypes As List(Of WallTypeModel)
  Public IntAutoDimViewGroups As List(Of ViewGroup)

  Public Sub New(v As DB.View)
    InitializeComponent()
    ActiveView = v

    ' Empty placeholders give the bindings an object before the real override and its original
    ' copy are assigned.
    IntAutoDimWallOverride = New IntAutoDimWallOverride(Nothing)
    OriginalIntAutoDimWallOverride = New IntAutoDimWallOverride(Nothing)

    ShowSelectedObjectCount = True
    IntAutoDimWallModes = New ObservableCollection(Of EnumModel)(LotSpecDefaults.GetIntAutoDimWallModes)

    DataContext = Me
  End Sub

  Public Sub PrepareForEdit(doc As DB.Document)
    ' Loads the project mode, wall types and view groups, which are used to recompute modes for
    ' views without an override.
    Dim LotSpecXML As String = LotSpecDefaults.GetLotSpecXML(doc)
    ProjIntAutoDimWallMode = SettingTools.GetIntegerProjectSetting(doc, MySchemas.IntAutoDimWallModeSchema)
    ProjIntAutoDimWallTypes = SettingTools.GetWallTypes(doc)
    IntAutoDimViewGroups = SettingTools.GetIntAutoDimViewGroups(LotSpecXML, doc)

    For Each vm As ViewModel In IntAutoDimWallOverride.Views
      ' A checked view keeps its stored mode but takes the entry from IntAutoDimWallModes with the
      ' same Value, so it holds the same object as the list of choices; if no Value matches, the
      ' mode is left unchanged.
      If vm.IsChecked = True Then
        For Each model As EnumModel In IntAutoDimWallModes
          If model.Value = vm.IntAutoDimWallMode.Value Then
            vm.IntAutoDimWallMode = model
            Exit For
          End If
        Next
      Else
        ' An unchecked view has no override, so its mode is recomputed from the wall and project
        ' settings.
        vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList)
      End If
    Next

    ' The original copy is normalised the same way, so SaveCommand_CanExecute compares like with
    ' like.
    For Each vm As ViewModel In OriginalIntAutoDimWallOverride.Views
      If vm.IsChecked = True Then
        For Each model As EnumModel In IntAutoDimWallModes
          If model.Value = vm.IntAutoDimWallMode.Value Then
            vm.IntAutoDimWallMode = model
            Exit For
          End If
        Next
      Else
        vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Each read builds a new RelayCommand; the same pattern holds for every command property here.
  ''' </summary>
  Public ReadOnly Property OverrideViewDimModesCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf OverrideViewDimModesCommand_Execute, AddressOf OverrideViewDimModesCommand_CanExecute)
    End Get
  End Property
  Private Function OverrideViewDimModesCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' _override is a mode Value from the command parameter. For example, 2 checks every selected row
  ''' and gives it the entry whose Value is 2, while -1 unchecks the rows and restores their
  ''' computed mode.
  ''' </summary>
  Private Sub OverrideViewDimModesCommand_Execute(_override As Integer)
    For Each vm As ViewModel In dgViews.SelectedItems
      If _override >= 0 Then
        vm.IsChecked = True
        For Each model As EnumModel In IntAutoDimWallModes
          If model.Value = _override Then
            vm.IntAutoDimWallMode = model
            Exit For
          End If
        Next
      Else
        vm.IsChecked = False

        vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList)
      End If
    Next
  End Sub

  Public ReadOnly Property ViewCheckedCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf ViewCheckedCommand_Execute, AddressOf ViewCheckedCommand_CanExecute)
    End Get
  End Property
  Private Function ViewCheckedCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub ViewCheckedCommand_Execute(vm As ViewModel)
    ' Unchecking drops the override, so the row falls back to the computed mode; checking keeps
    ' whatever mode is shown.
    If Not vm.IsChecked Then
      vm.UpdateWallInstanceDimMode(IntAutoDimWallOverride.Elem, ProjIntAutoDimWallMode, ProjIntAutoDimWallTypes, IntAutoDimViewGroups, IntAutoDimWallModes.ToList)
    End If
  End Sub

  Public ReadOnly Property SaveCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf SaveCommand_Execute, AddressOf SaveCommand_CanExecute)
    End Get
  End Property
  ''' <summary>
  ''' Besides enabling Save, this records IsDirty, IsValid and ErrorMessage each time WPF re-queries
  ''' it, so those fields track the grid.
  ''' </summary>
  Private Function SaveCommand_CanExecute(obj As Object) As Boolean
    For Each vm As ViewModel In IntAutoDimWallOverride.Views
      ' Because HasValue must be True, this matches only a checked view whose mode Value is
      ' negative, such as a view ticked with no mode chosen.
      If (vm.IsChecked = True OrElse vm.IsChecked.HasValue = False) AndAlso vm.IntAutoDimWallMode.Value < 0 AndAlso vm.IsChecked.HasValue = True Then
        IsDirty = False
        IsValid = False
        ErrorMessage = "Select Dimension Mode for '" & vm.ViewTypeAndTitle & "'"
        Return False
      End If
    Next
    ' Views are paired with the original by element id, and the first difference in IsChecked or
    ' mode Value enables Save.
    For Each vm As ViewModel In IntAutoDimWallOverride.Views
      For Each ovm As ViewModel In OriginalIntAutoDimWallOverride.Views
        If vm.View.Id.IntegerValue = ovm.View.Id.IntegerValue Then
          If vm.IsChecked <> ovm.IsChecked OrElse vm.IntAutoDimWallMode.Value <> ovm.IntAutoDimWallMode.Value Then
            IsDirty = True
            IsValid = True
            ErrorMessage = ""
            Return True
          End If
          ' Each view id matches only once, so the search stops after the pair is found.
          Exit For
        End If
      Next
    Next
    ' Nothing changed, so the state is valid but not dirty and Save stays disabled.
    IsDirty = False
    IsValid = True
    ErrorMessage = ""
    Return False
  End Function
  Private Sub SaveCommand_Execute(obj As Object)
    ' The caller of ShowDialog reads DialogResult = True as a request to save.
    If IsModalDialog Then
      DialogResult = True
      Close()
      Return
    End If

    WaitingForRevit = True
    m_Handler.request = EditIntAutoDimWallOverrideRequest.Save
    m_ExEvent.Raise()
  End Sub

  Public ReadOnly Property CloseCommand As System.Windows.Input.ICommand
    Get
      Return New RelayCommand(AddressOf CloseCommand_Execute, AddressOf CloseCommand_CanExecute)
    End Get
  End Property
  Private Function CloseCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub CloseCommand_Execute(oo As ObjectOpt)
    If IsModalDialog Then
      DialogResult = False
      Close()
      Return
    End If

    ' A second close during a pending request is ignored; otherwise this takes the same prompt
    ' path as the title-bar close.
    If WaitingForRevit Then Return
    SaveAndClose()
  End Sub
#End Region
End Class
End Namespace
