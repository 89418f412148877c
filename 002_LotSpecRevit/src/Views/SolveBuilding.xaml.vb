Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models

Namespace Views
Partial Public Class SolveBuilding
    Inherits Window
    ''' <summary>
    ''' Edits the unit list of a BuildingModel. The constructor creates an empty model and binds the
    ''' window to itself. The add command appends a new BuildingUnit and makes it the selected unit.
    ''' The delete command removes the unit passed in as the command parameter. Delete is enabled
    ''' only while at least one unit exists.
    ''' </summary>
    Public Shared ReadOnly BuildingProperty As DependencyProperty = DependencyProperty.Register("Building", GetType(BuildingModel), GetType(SolveBuilding))
    Public Property Building As BuildingModel
        Get
            Return GetValue(BuildingProperty)
        End Get
        Set(value As BuildingModel)
            SetValue(BuildingProperty, value)
        End Set
    End Property

    Private Sub BuildingFile_Click(sender As Object, e As RoutedEventArgs)

    End Sub
    Public ReadOnly Property AddUnitCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddUnitCommand_Execute, AddressOf AddUnitCommand_CanExecute)
        End Get
    End Property
    Private Function AddUnitCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub AddUnitCommand_Execute()
        Dim bu As New BuildingUnit
        Building.Units.Add(bu)
        ' Selecting the new unit lets any view bound to SelUnit show it at once for editing.
        Building.SelUnit = bu
    End Sub
    Public ReadOnly Property DelUnitCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DelUnitCommand_Execute, AddressOf DelUnitCommand_CanExecute)
        End Get
    End Property
    Private Function DelUnitCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Only the count is checked, not which unit will be passed to Execute.
        If Building.Units.Count > 0 Then Return True
        Return False
    End Function
    Private Sub DelUnitCommand_Execute(bu As BuildingUnit)
        Building.Units.Remove(bu)
    End Sub

    Sub New()
        InitializeComponent()
        ' A fresh model gives the bindings and both commands a non-null Units list from the start.
        Building = New BuildingModel
        DataContext = Me
    End Sub
End Class
End Namespace
