' Opens a modal editor for the property option of the active view and saves it only when the user
' confirms. GetPropertyOption is called twice: with True for the option being edited and with
' False for the OriginalOpt baseline. Both options go through PrepareForEdit, so the window
' receives them in the same prepared state before it is shown.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Imports System.Runtime.ConstrainedExecution
Imports System.Windows.Interop

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditActiveViewPropertyOption
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute

        Dim app As UIApplication = commandData.Application
        Dim uiApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim uidoc As Document = commandData.Application.ActiveUIDocument.Document

        Dim propertyOption = GetPropertyOption(uidoc, uidoc.ActiveView, True)
        propertyOption.Elems.Add(uidoc.ActiveView)
        propertyOption.PrepareForEdit(uidoc)

        Dim editPropWindow As New EditPropertyOpt(uidoc.ActiveView)
        editPropWindow.EditOpt = propertyOption
        editPropWindow.OriginalOpt = GetPropertyOption(uidoc, propertyOption.Elem, False)
        editPropWindow.OriginalOpt.PrepareForEdit(uidoc)
        ' The first condition is preselected in the editor. This relies on Conditions holding at
        ' least one entry, otherwise the index lookup throws.
        editPropWindow.EditOpt.SelCond = propertyOption.Conditions(0)
        editPropWindow.SelElemCount = propertyOption.Elems.Count
        editPropWindow.IsModalDialog = True
        editPropWindow.Title = "Property Option - Active View"
        editPropWindow.IsActiveViewPropertyOpt = True
        editPropWindow.lspecFile = LotSpecDefaults.GetLotSpecXML(uidoc)
        Dim ui As New WindowInteropHelper(editPropWindow)
        ' Owning the window by Revit's main window handle keeps the modal dialog on top of Revit.
        ui.Owner = app.MainWindowHandle

        ' A False or unset dialog result skips SavePropertyOptions, yet the command still reports
        ' Succeeded.
        If editPropWindow.ShowDialog Then
            SavePropertyOptions(uidoc, editPropWindow.EditOpt)
        End If

        Return Result.Succeeded
    End Function

End Class  ' class AddEditActiveViewPropertyOption
End Namespace 'LotSpec.Revit.Commands
