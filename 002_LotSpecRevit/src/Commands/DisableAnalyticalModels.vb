' Turns off the structural analytical model on every non-type element in the active document whose
' analytical setting reads 1, then reports how many were changed. All changes happen in one
' transaction, so they form a single undo step.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows

Namespace Commands
<Transaction(TransactionMode.Manual)>
<Regeneration(RegenerationOption.Manual)>
Public Class DisableAnalyticalModels
    Implements IExternalCommand
    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
        Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
        Dim uiapp As UIApplication = uidoc.Application
        Dim doc As Document = uidoc.Document

        Try
            Dim fec = New FilteredElementCollector(doc)
            fec.WhereElementIsNotElementType()

            Dim cnt = 0
            Using Trans As Transaction = New Transaction(doc, "Disable analytical model")
                Trans.Start()
                For Each e As Element In fec
                    If e.CanHaveAnalyticalModel Then
                        ' Elements that lack the parameter or reject the new value are skipped
                        ' silently, so one failure does not stop the sweep; such elements are not
                        ' counted.
                        Try
                            Dim Setting = e.Parameter(BuiltInParameter.STRUCTURAL_ANALYTICAL_MODEL).AsInteger
                            ' Only elements currently set to 1 are switched to 0 and counted, so a
                            ' second run reports (0) for elements already turned off.
                            If Setting = 1 Then
                                e.Parameter(BuiltInParameter.STRUCTURAL_ANALYTICAL_MODEL).Set(0)
                                cnt += 1
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                Trans.Commit()
            End Using

            MessageBox.Show($"Analytical Model disabled on ({cnt}) objects.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' Errors outside the per-element loop are shown to the user, but the command still
            ' returns Succeeded.
            MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Return Result.Succeeded
    End Function
End Class
End Namespace
