' Stand-in for Dynamo for Revit (DynamoRevitDS.dll): starts a Dynamo model from journal data, opens a graph file and runs it.
Imports Autodesk.Revit.UI

Namespace Dynamo.Applications

    Public Class DynamoRevitCommandData
        Public Property Application As UIApplication
        Public Property JournalData As IDictionary(Of String, String)
    End Class

    Public Class DynamoRevit
        Private Shared model As Models.DynamoModel

        Public Shared ReadOnly Property RevitDynamoModel As Models.DynamoModel
            Get
                Return model
            End Get
        End Property

        ''' <summary>Starts the model; journal data with dynPath and dynPathExecute opens and runs that graph.</summary>
        Public Sub ExecuteCommand(commandData As DynamoRevitCommandData)
            model = New Models.DynamoModel(commandData.JournalData)
            Dim jd = commandData.JournalData
            If jd IsNot Nothing AndAlso jd.ContainsKey("dynPath") AndAlso Not String.IsNullOrEmpty(jd("dynPath")) Then
                model.OpenFileFromPath(jd("dynPath"), False)
                If jd.ContainsKey("dynPathExecute") AndAlso CBool(jd("dynPathExecute")) Then model.ForceRun()
            End If
        End Sub
    End Class

End Namespace

Namespace Dynamo.Models

    Public Class DynamoModel
        Private ReadOnly journal As IDictionary(Of String, String)
        Private graphText As String
        Private hasRun As Boolean

        Friend Sub New(journal As IDictionary(Of String, String))
            Me.journal = journal
        End Sub

        Public Sub OpenFileFromPath(path As String, forceManualExecutionMode As Boolean)
            graphText = IO.File.ReadAllText(path)
            hasRun = False
        End Sub

        Public Sub ForceRun()
            If graphText Is Nothing Then Throw New InvalidOperationException("No Dynamo graph is open.")
            ' This stub only sets a flag and evaluates no nodes, unlike Dynamo's ForceRun, which
            ' runs the open graph.
            hasRun = True
        End Sub
    End Class

End Namespace
