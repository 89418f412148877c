' Code-behind for a WPF window that lists the worksets of a Revit document and lets the user edit
' the rule attached to one of them. Worksets holds every workset. FilterWorksets copies the ones
' whose kind has its Show flag set into WorksetsFiltered, sorted by name. A double-click or
' EditWorksetOptionCommand opens a modal EditObjectOpt dialog. If the user confirms, the new rule
' is written back, saved, and the list is reloaded from the document and filtered again.
Imports LotSpec.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows
Imports System.Windows.Input
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports LotSpec.Revit.Helpers

Namespace Global.LotSpec.Revit.Views
Public Class WorksetOptions
    ''' <summary>
    ''' Full, unfiltered list. Reloads replace the whole collection rather than changing it in
    ''' place.
    ''' </summary>
    Public Property Worksets As Collections.ObjectModel.ObservableCollection(Of WorksetModel)
        Get
            Return GetValue(WorksetsProperty)
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of WorksetModel))
            SetValue(WorksetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly WorksetsProperty As DependencyProperty = _
        DependencyProperty.Register("Worksets", _
                                     GetType(Collections.ObjectModel.ObservableCollection(Of WorksetModel)), _
                                     GetType(WorksetOptions))
    ''' <summary>
    ''' Filtered, name-sorted view of Worksets. FilterWorksets replaces it with a new collection
    ''' each time it runs.
    ''' </summary>
    Public Property WorksetsFiltered As Collections.ObjectModel.ObservableCollection(Of WorksetModel)
        Get
            Return GetValue(WorksetsFilteredProperty)
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of WorksetModel))
            SetValue(WorksetsFilteredProperty, value)
        End Set
    End Property
    Public Shared ReadOnly WorksetsFilteredProperty As DependencyProperty = _
        DependencyProperty.Register("WorksetsFiltered", _
                                     GetType(Collections.ObjectModel.ObservableCollection(Of WorksetModel)), _
                                     GetType(WorksetOptions))
    ''' <summary>
    ''' Changing a Show flag does not refilter by itself, so the visible list only changes when this
    ''' click handler runs.
    ''' </summary>
    Private Sub ShowWorksets_Click(sender As Object, e As RoutedEventArgs)
        FilterWorksets()
    End Sub
    ''' <summary>
    ''' Each workset is kept only when its kind's flag is true, and kinds outside these four are
    ''' dropped. For example, with only ShowUserWorksets true, a family workset matches no case and
    ''' is left out.
    ''' </summary>
    Private Sub FilterWorksets()
        Dim tList As New List(Of WorksetModel)
        For Each wsm As WorksetModel In Worksets
            ' Select Case True takes the first true case, and a workset has one kind, so each
            ' workset is added at most once.
            Select Case True
                Case wsm.Workset.Kind = WorksetKind.FamilyWorkset AndAlso ShowFamilyWorksets : tList.Add(wsm)
                Case wsm.Workset.Kind = WorksetKind.ViewWorkset AndAlso ShowViewWorksets : tList.Add(wsm)
                Case wsm.Workset.Kind = WorksetKind.StandardWorkset AndAlso ShowStandardWorksets : tList.Add(wsm)
                Case wsm.Workset.Kind = WorksetKind.UserWorkset AndAlso ShowUserWorksets : tList.Add(wsm)
            End Select
        Next
        WorksetsFiltered = New Collections.ObjectModel.ObservableCollection(Of WorksetModel)( _
            From wsmTmp In tList Order By wsmTmp.Workset.Name)

    End Sub
    ''' <summary>
    ''' Registered without metadata, so this flag and the other three default to False and have no
    ''' change callback.
    ''' </summary>
    Public Property ShowFamilyWorksets As Boolean
        Get
            Return GetValue(ShowFamilyWorksetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowFamilyWorksetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowFamilyWorksetsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowFamilyWorksets", _
                                     GetType(Boolean), _
                                     GetType(WorksetOptions))
    Public Property ShowViewWorksets As Boolean
        Get
            Return GetValue(ShowViewWorksetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowViewWorksetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowViewWorksetsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowViewWorksets", _
                                     GetType(Boolean), _
                                     GetType(WorksetOptions))
    Public Property ShowUserWorksets As Boolean
        Get
            Return GetValue(ShowUserWorksetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowUserWorksetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowUserWorksetsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowUserWorksets", _
                                     GetType(Boolean), _
                                     GetType(WorksetOptions))
    Public Property ShowStandardWorksets As Boolean
        Get
            Return GetValue(ShowStandardWorksetsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowStandardWorksetsProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ShowStandardWorksetsProperty As DependencyProperty = _
        DependencyProperty.Register("ShowStandardWorksets", _
                                     GetType(Boolean), _
                                     GetType(WorksetOptions))
    ''' <summary>
    ''' A double-click with no row selected is ignored.
    ''' </summary>
    Private Sub dgWorksets_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        If dgWorksets.SelectedItem Is Nothing Then Exit Sub
        EditWorksetOption()
    End Sub
    ''' <summary>
    ''' Edits the selected workset's rule through a modal dialog, then saves the rules and reloads
    ''' the list.
    ''' </summary>
    Private Sub EditWorksetOption()
        Try
            'Get UI aplication
            Dim uiapp As UIApplication = New UIDocument(doc).Application

            'Get selected workset
            Dim wsm As WorksetModel = dgWorksets.SelectedItem

            'Use EditOptions control to get input in WPF
            Dim win As New EditObjectOpt(doc.ActiveView)
            win.Title = "Workset Option : " & wsm.Workset.Name
            win.ShowSelectedObjectCount = False
            win.IsModalDialog = True
            win.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

            ' Two separate option objects get the same rule: one is edited by the dialog and the
            ' other is kept as the original.
            Dim opt1 As New ObjectOpt
            opt1.Rule = wsm.Rule

            Dim opt2 As New ObjectOpt
            opt2.Rule = wsm.Rule

            win.EditOpt = opt1
            win.OriginalOpt = opt2
            win.SelElemCount = 1

            ' Making the Revit main window the owner keeps the modal dialog tied to it.
            Dim helper As New Interop.WindowInteropHelper(win)
            helper.Owner = uiapp.MainWindowHandle

            If win.ShowDialog() = True Then
                'The dialog has been OK'd
                Dim wsmFromList = From wsmTmp In Worksets Where wsmTmp.Workset.Id.IntegerValue = wsm.Workset.Id.IntegerValue
                If wsmFromList.Count > 0 Then
                    wsmFromList(0).Rule = win.EditOpt.Rule
                End If

                'Save rules and assign rules
                OptionTools.SaveWorksetOptions(doc, Worksets.ToList, "")

                'Reload
                Worksets = New Collections.ObjectModel.ObservableCollection(Of WorksetModel)(ProjectTools.GetWorksets(doc))
                ' Refiltering after the reload rebuilds WorksetsFiltered from the new instances.
                FilterWorksets()

            End If
        Catch ex As Exception
            ' Any exception during the edit, save or reload is shown to the user as a message box.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each read of this property creates a new RelayCommand.
    ''' </summary>
    Public ReadOnly Property EditWorksetOptionCommand As ICommand
        Get
            Return New RelayCommand( _
            AddressOf EditWorksetOptionCommand_Execute, _
            AddressOf EditWorksetOptionCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' The command is enabled only while a row is selected.
    ''' </summary>
    Private Function EditWorksetOptionCommand_CanExecute(obj As Object) As Boolean
        If dgWorksets.SelectedItem Is Nothing Then Return False
        Return True
    End Function
    Private Sub EditWorksetOptionCommand_Execute(obj As Object)
        EditWorksetOption()
    End Sub
    ''' <summary>
    ''' doc must be set before GetWorksets runs. With ShowUserWorksets set to True, the first list
    ''' shows user worksets only.
    ''' </summary>
    Public Sub New(ByVal _doc As Document)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        doc = _doc
        ShowUserWorksets = True
        Worksets = New Collections.ObjectModel.ObservableCollection(Of WorksetModel)(ProjectTools.GetWorksets(doc))
        FilterWorksets()
        ' Binding the window to itself lets the XAML resolve these dependency properties and the
        ' command directly.
        Me.DataContext = Me
    End Sub
    Public lspecFile As String
    ''' <summary>
    ''' The Revit document used for every read, save and reload. It is assigned in the constructor.
    ''' </summary>
    Public doc As Document
End Class
End Namespace
