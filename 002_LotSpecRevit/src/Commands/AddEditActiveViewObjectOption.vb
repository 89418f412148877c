' Lets the user edit the object option of the active view in a modal window, and writes it back
' only when the window is confirmed. GetObjectOption supplies the option being edited and, through
' a second call, the baseline passed as OriginalOpt. SaveObjectOptions runs only after ShowDialog
' returns True.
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
Public Class AddEditActiveViewObjectOption
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result _
        Implements IExternalCommand.Execute

        Dim app As UIApplication = commandData.Application
        Dim uiApp As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim uidoc As Document = commandData.Application.ActiveUIDocument.Document

        Dim objectOption = GetObjectOption(uidoc.ActiveView)
        ' Adding the active view to Elems makes it one of the elements the option is saved
        ' against. SelElemCount below is read after this add, so it includes the view.
        objectOption.Elems.Add(uidoc.ActiveView)

        Dim editObjWindow As New EditObjectOpt(uidoc.ActiveView)
        editObjWindow.Title = "Object Option - Active View"
        editObjWindow.IsModalDialog = True
        editObjWindow.IsActiveViewObjectOpt = True
        editObjWindow.lspecFile = LotSpecDefaults.GetLotSpecXML(uidoc)
        editObjWindow.EditOpt = objectOption
        editObjWindow.OriginalOpt = GetObjectOption(editObjWindow.EditOpt.Elem)
        editObjWindow.SelElemCount = editObjWindow.EditOpt.Elems.Count
        Dim ui As New WindowInteropHelper(editObjWindow)
        ' Owning the WPF window by Revit's main window handle keeps the modal dialog above Revit.
        ui.Owner = app.MainWindowHandle

        If editObjWindow.ShowDialog Then
            SaveObjectOptions(uidoc, editObjWindow.EditOpt)
        End If

        Return Result.Succeeded
    End Function

End Class  ' class AddEditActiveViewObjectOption
End Namespace 'LotSpec.Revit.Commands
