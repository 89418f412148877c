' Runs a chosen Dynamo graph inside Revit's API context when an external event fires. The view
' sets request and vDynomite before raising the event. Execute reads the path of the file selected
' in the view's tree and builds journal data for a run with no UI. It passes that data to
' DynamoRevit, then clears the view's waiting flag.
Imports LotSpec.Revit
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Namespace Global.LotSpec.Revit
    Public Class DynomiteHandler
        Implements IExternalEventHandler
        Public request As DynomiteRequest
        Public vDynomite As Dynomite

        Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim doc As Autodesk.Revit.DB.Document = uidoc.Document
            If request = DynomiteRequest.Execute Then
                Try
                    ' If nothing is selected, or the item isn't a file model, this line or the
                    ' next throws, and the catch shows the message.
                    Dim fileSelected As Common.Models.FileModel = vDynomite.tvScripts.SelectedItem
                    Dim path As String = fileSelected.FileInfo.FullName


                    Dim dynamoRevit = New Dynamo.Applications.DynamoRevit()
                    'Add jounral data
                    Dim CommandData = New Dynamo.Applications.DynamoRevitCommandData
                    CommandData.Application = app

                    ' Journal data is a string dictionary, so the Boolean switches are stored as
                    ' their text forms.
                    Dim JournalData = New Dictionary(Of String, String) From {
                        {"dynShowUI", False.ToString()},
                        {"dynAutomation", True.ToString()},
                        {"dynPath", path},
                        {"dynPathExecute", True.ToString()},
                        {"dynForceManualRun", False.ToString()},
                        {"dynModelShutDown", True.ToString()},
                        {"dynModelNodesInfo", False.ToString()}
                    }

                    CommandData.JournalData = JournalData
                    'run the Dynamo
                    dynamoRevit.ExecuteCommand(CommandData)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If
            ' This flag is cleared on every pass, including failures and requests other than
            ' Execute, so the view never stays stuck waiting for Revit.
            vDynomite.WaitingForRevit = False
        End Sub

        Public Function GetName() As String Implements IExternalEventHandler.GetName
            Return Nothing
        End Function
    End Class
End Namespace
