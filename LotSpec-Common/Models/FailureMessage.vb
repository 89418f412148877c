Namespace Models

    ''' <summary>
    ''' A LotSpec error recorded in the solve log.
    ''' </summary>
    Public Class FailureMessage
        Public Sub New(stackTrace As String, message As String)
            Me.StackTrace = stackTrace
            Me.Message = message
        End Sub

        Public Property StackTrace As String
        Public Property Message As String
    End Class

End Namespace
