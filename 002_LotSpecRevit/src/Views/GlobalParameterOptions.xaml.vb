' Lists the global parameters of a Revit document in the dgGlobalParameters grid and lets the user
' edit the option attached to the selected one. A double-click and
' EditGlobalParameterOptionCommand both lead to EditGlobalParameterOption. That method loads the
' option through OptionTools, opens the edit dialog, saves on OK and reloads the list. The window
' is its own DataContext. The caller sets lspecFile, which is only passed on to the edit dialog.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI


Namespace Views
Public Class GlobalParameterOptions
    ''' <summary>
    ''' Path handed to each edit dialog; it stays Nothing unless the creator assigns it after
    ''' construction.
    ''' </summary>
    Public lspecFile As String

    Public doc As Document

    Public Shared ReadOnly GlobalParametersProperty As DependencyProperty = _
        DependencyProperty.Register("GlobalParameters", GetType(ObservableCollection(Of GlobalParameter)), GetType(GlobalParameterOptions))
    ''' <summary>
    ''' Dependency property, so the grid binding picks up the whole new collection when the list is
    ''' reloaded after a save.
    ''' </summary>
    Public Property GlobalParameters() As ObservableCollection(Of GlobalParameter)
        Get
            Return DirectCast(GetValue(Views.GlobalParameterOptions.GlobalParametersProperty), ObservableCollection(Of GlobalParameter))
        End Get
        Set(ByVal _RelDocs As ObservableCollection(Of GlobalParameter))
            SetValue(Views.GlobalParameterOptions.GlobalParametersProperty, _RelDocs)
        End Set
    End Property

    Private Sub dgGlobalParameters_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If dgGlobalParameters.SelectedItem Is Nothing Then Return
        EditGlobalParameterOption()
    End Sub

    Private Sub EditGlobalParameterOption()
        Dim globParam As GlobalParameter = dgGlobalParameters.SelectedItem
        Dim editGlobalParameterOptWin As New EditGlobalParameterOpt(OptionTools.GetGlobalParameterOption(doc, globParam))
        editGlobalParameterOptWin.lspecFile = lspecFile

        ' Seeds one condition with an empty string so the dialog always opens with at least one
        ' row to edit; it reaches the document only if the user confirms and the option is saved.
        If editGlobalParameterOptWin.EditOpt.Conditions.Count < 1 Then editGlobalParameterOptWin.EditOpt.Conditions.Add(New Models.GlobalParameterOptCond(editGlobalParameterOptWin.EditOpt, ""))

        If editGlobalParameterOptWin.ShowDialog = True Then
            OptionTools.SaveGlobalParameterOption(doc, editGlobalParameterOptWin.EditOpt)

            ' Rebuilds the collection from the document instead of patching the edited item, so
            ' the grid shows what was just saved.
            GlobalParameters = New ObservableCollection(Of GlobalParameter)(ProjectTools.GetGlobalParameters(doc))
        End If
    End Sub

    ''' <summary>
    ''' Each read creates a new RelayCommand; its CanExecute disables the command while nothing is
    ''' selected in the grid.
    ''' </summary>
    ReadOnly Property EditGlobalParameterOptionCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf EditGlobalParameterOptionCommand_Execute, AddressOf EditGlobalParameterOptionCommand_CanExecute)
        End Get
    End Property

    Private Function EditGlobalParameterOptionCommand_CanExecute(ByVal obj As Object) As Boolean
        If dgGlobalParameters.SelectedItem Is Nothing Then
            Return False
        End If

        Return True
    End Function

    Private Sub EditGlobalParameterOptionCommand_Execute(ByVal obj As Object)
        EditGlobalParameterOption()
    End Sub

    Public Sub New(_doc As Document)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.doc = _doc
        GlobalParameters = New ObservableCollection(Of GlobalParameter)(ProjectTools.GetGlobalParameters(doc))

        Me.DataContext = Me
    End Sub
End Class
End Namespace
