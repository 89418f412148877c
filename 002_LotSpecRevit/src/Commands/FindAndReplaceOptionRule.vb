Imports System.Windows
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec_Common.Constants

Namespace Commands
''' <summary>
''' Revit command that opens the option-rule find-and-replace tool in ProjectTools, but only if the
''' project's lotspec.xml path from LotSpecDefaults points to an existing file; in manual
''' transaction mode Revit opens no transaction for the command, so any model edits must start their
''' own.
''' </summary>
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class FindAndReplaceOptionRule
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

        Dim uiapp As UIApplication = commandData.Application
        ' When no project is open, ActiveUIDocument is Nothing and this line throws before the
        ' path check runs.
        Dim doc As Document = commandData.Application.ActiveUIDocument.Document
        Dim uidoc As UIDocument = New UIDocument(doc)

        Dim reportFilename = LotSpecDefaults.GetLotSpecXML(doc)
        ' Runs the tool only when a lotspec.xml path is configured and the file exists. Otherwise
        ' it shows a message and still returns Succeeded.
        If Not String.IsNullOrEmpty(reportFilename) AndAlso IO.File.Exists(reportFilename) Then
            ' Both string arguments are passed as empty strings.
            ProjectTools.FindReplaceOptionRules(uiapp, "", "")
        Else
            MessageBox.Show("Please use LotSpec Settings tool to establish lotspec.xml file prior to using this tool.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
        End If

        Return Result.Succeeded

    End Function
End Class
End Namespace
