Imports LotSpec.Common.Models

Public Module OptionRule

    ''' <summary>
    ''' True when the rule holds for the selected codes (a code holds when a selection has it).
    ''' An empty rule holds; an invalid one does not.
    ''' </summary>
    Public Function SolveRule(sels As List(Of OptSel), rule As String) As Boolean
        Dim codes As New HashSet(Of String)(sels.Select(Function(s) s.Code), StringComparer.OrdinalIgnoreCase)
        Return New OptRule(CType(Nothing, Xml.Linq.XDocument), rule).Evaluate(Function(code) codes.Contains(code))
    End Function

End Module
