Imports Autodesk.Revit.DB

Public Module PurgeTools
    ' Revit's performance-adviser rule "Project contains unused families and types": what Purge Unused removes.
    Private ReadOnly UnusedElementsRuleId As New PerformanceAdviserRuleId(New Guid("e8c63650-70b7-435a-9010-ec97660c1bda"))

    ''' <summary>
    ''' Returns True and the purgeable element ids when the rule ran and reported any.
    ''' </summary>
    Public Function GetPurgeableElements(doc As Document, ByRef ids As ICollection(Of ElementId)) As Boolean
        Dim msgs = PerformanceAdviser.GetPerformanceAdviser().ExecuteRules(doc, New List(Of PerformanceAdviserRuleId) From {UnusedElementsRuleId})
        If msgs.Count = 0 Then Return False
        ids = msgs(0).GetFailingElements()
        Return True
    End Function
End Module
