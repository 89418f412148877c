' Stand-in for PRIDEREL.Tools (PRIDEREL.Tools.dll): Evaluator checks "number operator number" texts such as "34.5 <= 34".
Imports System.Data

Namespace PRIDEREL.Tools.Extensions

    Public Class Evaluator
        Private ReadOnly table As New DataTable

        Public Function Eval(expression As String) As Boolean
            Return CBool(table.Compute(expression, ""))
        End Function
    End Class

End Namespace
