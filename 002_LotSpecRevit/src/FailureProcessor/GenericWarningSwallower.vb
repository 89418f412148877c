' Failure preprocessor for Revit transactions that shows each failure message in its own task
' dialog titled "Failure", with the message's description text.
Imports LotSpec.Revit
Imports Autodesk.Revit.DB

Namespace Global.LotSpec.Revit.FailureProcessor
Public Class GenericWarningSwallower

    Implements IFailuresPreprocessor

    Public Function PreprocessFailures(failuresAccessor As FailuresAccessor) As FailureProcessingResult Implements IFailuresPreprocessor.PreprocessFailures

        Dim failures As IList(Of FailureMessageAccessor) = New List(Of FailureMessageAccessor)
        failures = failuresAccessor.GetFailureMessages()

        ' One dialog is shown per message, in the order GetFailureMessages returns them.
        For Each item As FailureMessageAccessor In failures
            Autodesk.Revit.UI.TaskDialog.Show("Failure", item.GetDescriptionText)
        Next

    End Function

End Class
End Namespace
