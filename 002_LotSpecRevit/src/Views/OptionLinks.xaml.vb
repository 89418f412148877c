' Manages the option links recorded in a LotSpec file from a WPF view. A TreeView double-click or
' the bound commands open dialogs that add, create, remove or edit links and their rules. Each
' change is first written to the file through LotSpecXml. RefreshOptionLinks then reloads the
' whole list from that file into the OptionLinks dependency property, so the displayed list
' mirrors the file instead of being patched in memory.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models
Imports System.Windows.Input
Imports LotSpec.Revit.Helpers


Namespace Views

    Partial Class OptionLinks

        ''' <summary>
        ''' Path of the LotSpec file that every handler reads and writes. The constructor leaves it
        ''' unset, so it must be assigned before the first refresh or action.
        ''' </summary>
        Public lspecFile As String

        Public Shared ReadOnly OptionLinksProperty As DependencyProperty =
            DependencyProperty.Register("OptionLinks", GetType(ObservableCollection(Of OptionLink)),
        GetType(OptionLinks))

        ''' <summary>
        ''' Bindings redraw because the whole collection is replaced: SetValue with a new instance
        ''' raises the dependency property change.
        ''' </summary>
        Public Property OptionLinks As ObservableCollection(Of OptionLink)
            Get
                Return CType(GetValue(OptionLinksProperty), ObservableCollection(Of OptionLink))
            End Get
            Set(value As ObservableCollection(Of OptionLink))
                SetValue(OptionLinksProperty, value)
            End Set
        End Property

        Private Sub OptionLinks_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            ' The sender is cast to TreeView, so this handler only works when attached to one. No
            ' selection, or a selected item that is not an OptionLink, does nothing.
            Dim obj = CType(sender, TreeView).SelectedItem
            If TypeOf obj Is OptionLink Then
                EditOptionLinkOptions(CType(obj, OptionLink))
            End If

        End Sub

        Private Sub EditOptionLinkOptions(ol As OptionLink)
            Dim dlg = New Common.EditOptionLink(ol.FilePath, lspecFile)
            dlg.ShowDialog()
            ' The list is reloaded whether the dialog was accepted or cancelled, because
            ' ShowDialog's result is not checked.
            RefreshOptionLinks()
        End Sub

        Private Sub AddOptionLink_Click(sender As Object, e As RoutedEventArgs)
            Dim win As New Forms.OpenFileDialog
            win.Filter = "xml files (*.xml)|*.xml"
            If win.ShowDialog() = Forms.DialogResult.OK Then
                ' The value GetOptionLink returns for the chosen file is appended to the LotSpec
                ' file. Cancelling the dialog leaves both the file and the list unchanged.
                Common.LotSpecXml.AddOptionLink(lspecFile, Common.LotSpecXml.GetOptionLink(lspecFile, win.FileName))
                RefreshOptionLinks()
            End If
        End Sub

        Private Sub CreateLinkFile_Click(sender As Object, e As RoutedEventArgs)
            Dim win As New Forms.SaveFileDialog
            win.Filter = "xml files (*.xml)|*.xml"
            win.Title = "New Option File"
            If win.ShowDialog() = Forms.DialogResult.OK Then
                ' The result of CreateNewOptionLinkFile for the chosen save path is registered as
                ' a link in the same way an existing file is added.
                Common.LotSpecXml.AddOptionLink(lspecFile, Common.LotSpecXml.CreateNewOptionLinkFile(win.FileName))
                RefreshOptionLinks()
            End If
        End Sub

        Public Sub RefreshOptionLinks()
            OptionLinks = New ObservableCollection(Of OptionLink)(
                LotSpec.Common.LotSpecXml.GetOptionLinks(lspecFile))
        End Sub

        Public ReadOnly Property RemoveOptionLinkCommand As ICommand
            Get
                ' Each read builds a new RelayCommand. The CanExecute check only passes an
                ' OptionLink, so Execute can cast its parameter.
                Return New RelayCommand(AddressOf RemoveOptionLinkCommand_Execute, AddressOf RemoveOptionLinkCommand_CanExecute)
            End Get
        End Property

        Private Function RemoveOptionLinkCommand_CanExecute(obj As Object) As Boolean
            If TypeOf obj Is OptionLink Then Return True
            Return False
        End Function

        Private Sub RemoveOptionLinkCommand_Execute(obj As Object)
            ' Nothing is deleted unless the user answers Yes.
            If MessageBox.Show("Remove Option Link?", "LotSpec",
            MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Common.LotSpecXml.DelOptionLink(lspecFile, CType(obj, OptionLink))
                RefreshOptionLinks()
            End If
        End Sub

        Public ReadOnly Property EditOptionLinkOptionsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptionLinkOptionsCommand_Execute, AddressOf EditOptionLinkOptionsCommand_CanExecute)
            End Get
        End Property

        Private Function EditOptionLinkOptionsCommand_CanExecute(obj As Object) As Boolean
            If TypeOf obj Is OptionLink Then Return True
            Return False
        End Function

        Private Sub EditOptionLinkOptionsCommand_Execute(ol As OptionLink)
            EditOptionLinkOptions(ol)
        End Sub

        Public ReadOnly Property EditOptionLinkRuleCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptionLinkRuleCommand_Execute, AddressOf EditOptionLinkRuleCommand_CanExecute)
            End Get
        End Property

        Private Function EditOptionLinkRuleCommand_CanExecute(obj As Object) As Boolean
            If TypeOf obj Is OptionLink Then Return True
            Return False
        End Function

        Private Sub EditOptionLinkRuleCommand_Execute(ol As OptionLink)
            Dim win As New Common.Views.RuleBuilder(lspecFile)
            ' The rule editor starts from the link's current rule string, parsed against the
            ' LotSpec file.
            win.Rule = New Common.Models.OptRule(lspecFile, ol.Rule)
            win.OptGroups = Common.LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)

            If win.ShowDialog Then
                ' Only an accepted dialog writes back. The rule string is stored on the link
                ' itself, the same object is passed as both arguments of EditOptionLink, and the
                ' list is then reloaded from the file.
                ol.Rule = win.Rule.GetRuleString
                Common.LotSpecXml.EditOptionLink(lspecFile, ol, ol)
                RefreshOptionLinks()
            End If

        End Sub

        ''' <summary>
        ''' DataContext is set to the control itself so XAML binds to OptionLinks and the command
        ''' properties. The empty collection gives bindings a list rather than Nothing until the
        ''' first refresh.
        ''' </summary>
        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            OptionLinks = New ObservableCollection(Of OptionLink)

            ' allow window to update
            DataContext = Me

        End Sub

    End Class

End Namespace
