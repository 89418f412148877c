' Opens the SolveBuilding window as a modal dialog and waits until it is closed before returning
' Succeeded; the application and document fetched beforehand are not passed to the window.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec_Common.Constants

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class SolveBuilding
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        ' A new window instance is created every time the command runs.
        Dim frmSolveBldg As LotSpec.Revit.Views.SolveBuilding = New Views.SolveBuilding()
        frmSolveBldg.ShowDialog()

        Return Result.Succeeded
    End Function
End Class
End Namespace
