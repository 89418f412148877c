' Lets the user pick a detail line and opens the edit dialog for the interior auto-dimension line
' built from it. Before the pick, two line styles (reference and offset) are checked for, each
' found through an element id stored in project settings and created on first use. Any exception,
' including cancelling the pick, is caught, and the command still returns Succeeded.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models
Imports LotSpec_Common.Models

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class AddEditInteriorAutoDimension
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        Dim uidoc As UIDocument = New UIDocument(doc)

        Try
            ' A missing stored id means the style was never set up in this project; the new
            ' style's id is saved so later runs find and reuse it instead of creating another.
            Dim autoDimRefLineStyleId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.IntAutoDimReferenceLineStyleSchema())
            If autoDimRefLineStyleId Is Nothing Then
                autoDimRefLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Line", 2, New Color(255, 0, 255), "Dash dot")
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.IntAutoDimReferenceLineStyleSchema(), autoDimRefLineStyleId)
            End If

            Dim autoDimOffsetLineStyleId = SettingTools.GetElemIdProjectSetting(doc, MySchemas.IntAutoDimOffsetLineStyleSchema())
            If autoDimOffsetLineStyleId Is Nothing Then
                autoDimOffsetLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Offset Line", 2, New Color(255, 0, 255), "")
                SettingTools.SaveElemIdProjectSetting(doc, MySchemas.IntAutoDimOffsetLineStyleSchema(), autoDimOffsetLineStyleId)
            End If

            Dim sel As Autodesk.Revit.UI.Selection.Selection = uidoc.Selection
            Dim selIntDimRefLineFilt = New SelIntDimRefLineFilter
            ' The filter limits which elements can be picked; pressing Esc throws, which ends the
            ' command through the empty catch below without opening the dialog.
            Dim selectedLine = uidoc.Selection.PickObject(ObjectType.Element, selIntDimRefLineFilt, "Select Detail Line")

            Dim intAutoDimLine As IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(selectedLine), True)

            ExtApp.thisApp.ShowEditIntAutoDimLineDialog(commandData.Application, intAutoDimLine)

        Catch ex As Exception
        End Try

        Return Result.Succeeded

    End Function
End Class
End Namespace
