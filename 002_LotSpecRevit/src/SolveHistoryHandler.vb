' Reads and rewrites a SolveHistory.xml log kept in the project directory, turning its entries
' into the solve-history window's collections while running inside Revit through an external
' event. The window sets the public request field and the vSolveHistory reference before raising
' the event. Execute then dispatches on the request: it reloads the log, selects or zooms to
' elements picked in the window's failure grids, or purges selected logs. Purging writes the
' remaining logs back in the same XML layout that RefreshSolveHistory reads and then reloads, so
' the writer and the reader must stay in step attribute by attribute.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports FailureMessage = LotSpec.Common.Models.FailureMessage
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views

Public Class SolveHistoryHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Read once per Execute call; a value matching none of the branches does nothing except clear
    ''' WaitingForRevit.
    ''' </summary>
    Public request As SolveHistoryRequest
    ''' <summary>
    ''' Serves as both input (grid selections, SelSolveLogs) and output (SolveLogs, SolveLogGroups)
    ''' of the handler; it must be set before the event is raised, since Execute dereferences it
    ''' after the Try as well as inside it.
    ''' </summary>
    Public vSolveHistory As SolveHistory

    ''' <summary>
    ''' Runs on Revit's thread when the external event is raised, which is what allows the document
    ''' and selection calls below. Any exception is shown in a message box rather than propagated,
    ''' and WaitingForRevit is cleared after the Try so the window is released on success and
    ''' failure alike.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Try
            Dim uiapp As UIApplication = app.ActiveUIDocument.Application
            Dim uidoc As UIDocument = app.ActiveUIDocument
            Dim doc As Document = uidoc.Document

            'Handle request
            If request = SolveHistoryRequest.Refresh Then
                RefreshSolveHistory(doc)
            ElseIf request = SolveHistoryRequest.SelectFailingElements Then
                Dim elids As New List(Of ElementId)
                ' Grid rows are Revit elements; IsValidObject drops any deleted since the history
                ' was loaded, so only live ids are passed on. An empty grid selection gives an
                ' empty list, which clears Revit's selection.
                For Each el As Element In vSolveHistory.dgFailingElements.SelectedItems
                    If el.IsValidObject Then
                        elids.Add(el.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(elids)
            ElseIf request = SolveHistoryRequest.SelectAdditionalElements Then
                Dim elids As New List(Of ElementId)
                ' Same filtering as for the failing grid, applied to the additional-elements grid.
                For Each el As Element In vSolveHistory.dgAdditionalElements.SelectedItems
                    If el.IsValidObject Then
                        elids.Add(el.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(elids)
            ElseIf request = SolveHistoryRequest.ShowFailingElements Then
                Dim elids As New List(Of ElementId)
                For Each el As Element In vSolveHistory.dgFailingElements.SelectedItems
                    If el.IsValidObject Then
                        elids.Add(el.Id)
                    End If
                Next
                ' ShowElements brings the valid elements into view instead of changing the
                ' selection.
                uidoc.ShowElements(elids)
            ElseIf request = SolveHistoryRequest.ShowAdditionalElements Then
                Dim elids As New List(Of ElementId)
                For Each el As Element In vSolveHistory.dgAdditionalElements.SelectedItems
                    If el.IsValidObject Then
                        elids.Add(el.Id)
                    End If
                Next
                uidoc.ShowElements(elids)
            ElseIf request = SolveHistoryRequest.PurgeSolveLogs Then
                PurgeSolveLogs(doc)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        vSolveHistory.WaitingForRevit = False
    End Sub

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the exact pattern the purge writer uses first; any other text goes to CDate, which
    ''' throws when it cannot parse it and so aborts the whole refresh through the caller's outer
    ''' Catch.
    ''' </summary>
    Private Function ReadLogTime(value As String) As Date
        Dim parsed As Date
        If Date.TryParseExact(value, "M/dd/yy HH:mm:ss", CultureInfo.CurrentCulture, DateTimeStyles.None, parsed) Then
            Return parsed
        End If
        Return CDate(value)
    End Function

    Private Sub RefreshSolveHistory(doc As Document)
        Dim LotSpecXML As String = GetLotSpecXML(doc)

        ' PurgeSolveLogs builds the same path, so reader and writer always work on one file beside
        ' the project.
        Dim ProjectPath As String = GetProjectDir(doc).FullName & "\SolveHistory.xml"

        ' Groups are reset before the existence check, so a missing file shows no groups.
        vSolveHistory.SolveLogGroups = New ObservableCollection(Of SolveLogGroup)

        If Not File.Exists(ProjectPath) Then
            Exit Sub
        End If

        Dim SolveLogs As New List(Of SolveLog)

        Try
            ' Each child of the root is one solve. Failed, User, StartTime, FinishTime, SolveTime,
            ' SolveType, ExportIFC, ExportXRAY and Mirror must be present, since reading Value of
            ' a missing attribute throws and the outer Catch abandons the load before any group is
            ' added or SolveLogs is assigned.
            Dim SolveHistoryDoc As XDocument = XDocument.Load(ProjectPath)
            For Each SolvedProject In SolveHistoryDoc.Root.Elements
                ' SolveType is stored as the integer value of the solve request and handed to the
                ' SolveLog constructor.
                Dim SolveLog As New SolveLog(CInt(SolvedProject.Attribute("SolveType").Value))
                SolveLog.Failed = CBool(SolvedProject.Attribute("Failed").Value)
                SolveLog.User = SolvedProject.Attribute("User").Value
                ' Times are written as "M/dd/yy HH:mm:ss" in the current culture and read back in that
                ' exact form, falling back to CDate. Fractional seconds do not survive a purge rewrite.
                SolveLog.StartTime = ReadLogTime(SolvedProject.Attribute("StartTime").Value)
                SolveLog.FinishTime = ReadLogTime(SolvedProject.Attribute("FinishTime").Value)
                ' Parsed with the invariant culture to match how XAttribute writes doubles, then
                ' rounded to two places, so 12.3456 becomes 12.35.
                SolveLog.SolveTime = Math.Round(Convert.ToDouble(SolvedProject.Attribute("SolveTime").Value, CultureInfo.InvariantCulture), 2)
                ' ProjectFileName, SolvedFilePath, ExportFBX and ExecuteSolveRoutines are
                ' optional: when absent, the SolveLog keeps whatever value it already had.
                If Not SolvedProject.Attribute("ProjectFileName") Is Nothing Then
                    SolveLog.ProjectFileName = SolvedProject.Attribute("ProjectFileName").Value
                End If
                If Not SolvedProject.Attribute("SolvedFilePath") Is Nothing Then
                    SolveLog.SolvedFilePath = SolvedProject.Attribute("SolvedFilePath").Value
                End If
                If Not SolvedProject.Attribute("ExportFBX") Is Nothing Then
                    SolveLog.ExportFBX = CBool(SolvedProject.Attribute("ExportFBX").Value)
                End If
                SolveLog.ExportIFC = CBool(SolvedProject.Attribute("ExportIFC").Value)
                SolveLog.ExportXray = CBool(SolvedProject.Attribute("ExportXRAY").Value)

                SolveLog.Mirror = CBool(SolvedProject.Attribute("Mirror").Value)

                If Not SolvedProject.Attribute("ExecuteSolveRoutines") Is Nothing Then
                    SolveLog.ExecuteRoutines = CBool(SolvedProject.Attribute("ExecuteSolveRoutines").Value)
                End If

                ' A missing OptSet attribute throws here and is swallowed, which covers the writer
                ' omitting OptSet when it is empty.
                Try
                    SolveLog.OptionSet = SolvedProject.Attribute("OptSet").Value
                Catch ex As Exception

                End Try

                ' The OptSels, RevitFailureMessages and LotSpecFailureMessages elements may be
                ' empty but not absent, since their Elements are read without a check.
                Dim OptSels As XElement = SolvedProject.Element("OptSels")
                For Each OptSel In OptSels.Elements
                    ' Only the selection text is stored; the second OptSel argument is always
                    ' empty when loading.
                    SolveLog.SelectedOptions.Add(New OptSel(OptSel.Value, ""))
                Next

                Dim RevitFailureMessages As XElement = SolvedProject.Element("RevitFailureMessages")
                For Each FMessage As XElement In RevitFailureMessages.Elements
                    Dim Rfm As New FailureMessageModel
                    Rfm.Severity = FMessage.Element("Severity").Value
                    Rfm.DefaultResolution = FMessage.Element("DefaultResolution").Value
                    Rfm.Description = FMessage.Element("Description").Value

                    Dim FailingElements As XElement = FMessage.Element("FailingElements")
                    ' Each id is kept as an integer even when the element no longer exists, so a
                    ' purge rewrites it unchanged. Only ids that still resolve in the open
                    ' document get an Element for the grids.
                    For Each FailingElement As XElement In FailingElements.Elements
                        Rfm.FailingElementIds.Add(Convert.ToInt32(FailingElement.Value))
                        Dim FailingId As New ElementId(Convert.ToInt32(FailingElement.Value))
                        Dim aElem As Element = doc.GetElement(FailingId)
                        If aElem IsNot Nothing Then Rfm.FailingElements.Add(aElem)
                    Next

                    Dim AdditionalElements As XElement = FMessage.Element("AdditionalElements")
                    For Each AdditionalElement As XElement In AdditionalElements.Elements
                        Rfm.AdditionalElementIds.Add(Convert.ToInt32(AdditionalElement.Value))
                        Dim AdditionalId As New ElementId(Convert.ToInt32(AdditionalElement.Value))
                        Dim aElem As Element = doc.GetElement(AdditionalId)
                        If aElem IsNot Nothing Then Rfm.AdditionalElements.Add(aElem)
                    Next

                    SolveLog.RevitFailureMessages.Add(Rfm)
                Next

                Dim LotSpecFailureMessages As XElement = SolvedProject.Element("LotSpecFailureMessages")
                For Each LotSpecFailureMessage In LotSpecFailureMessages.Elements
                    ' CStr on a missing StackTrace or Message element yields Nothing rather than
                    ' throwing.
                    Dim FMessage As New FailureMessage(CStr(LotSpecFailureMessage.Element("StackTrace")), CStr(LotSpecFailureMessage.Element("Message")))
                    SolveLog.LotSpecFailureMessages.Add(FMessage)
                Next

                SolveLogs.Add(SolveLog)
            Next

            ' The flat list is newest first, while the purge writer keeps the file itself oldest
            ' first.
            vSolveHistory.SolveLogs = New ObservableCollection(Of SolveLog)(From slTmp In SolveLogs Order By slTmp.StartTime Descending)

            ' Grouping is by the raw SolveType, ordered by its enum value, so SolveActiveProject
            ' and SolveMultipleProjects produce two separate groups that both carry the label
            ' Project.
            Dim SolveLogGroups = From sl In SolveLogs
                       Group sl By SolveLogType = sl.SolveType Into MySolveLogs = Group
                       Order By SolveLogType

            For Each SolveLogGroup In SolveLogGroups
                Dim SolveLogTypeDescription As String = ""
                If SolveLogGroup.SolveLogType = SolveRequest.PreviewSolve Then
                    SolveLogTypeDescription = "Preview"
                ElseIf SolveLogGroup.SolveLogType = SolveRequest.SolveActiveProject OrElse
                        SolveLogGroup.SolveLogType = SolveRequest.SolveMultipleProjects Then
                    SolveLogTypeDescription = "Project"
                ElseIf SolveLogGroup.SolveLogType = SolveRequest.SolveOptionSets Then
                    SolveLogTypeDescription = "Option Sets"
                Else
                    ' Solve types outside these four get no group but still appear in the flat
                    ' SolveLogs list.
                    Continue For
                End If

                Dim NewSolveLogGroup As New SolveLogGroup(SolveLogTypeDescription)
                For Each SolveLog In SolveLogGroup.MySolveLogs
                    NewSolveLogGroup.SolveLogs.Add(SolveLog)
                Next
                vSolveHistory.SolveLogGroups.Add(NewSolveLogGroup)
            Next
        Catch ex As Exception
            MessageBox.Show("Error reading SolveHistory.xml file. You may need to delete the file." & vbCrLf & vbCrLf &
                ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the window's selected logs by rebuilding SolveHistory.xml from what remains in
    ''' SolveLogs, then rereads the file. The file is written wholesale, so it holds exactly the
    ''' loaded logs minus the selected ones, apart from any that fail to serialize.
    ''' </summary>
    Private Sub PurgeSolveLogs(doc As Document)
        'Remove selected solve logs from UI.
        For Each SLog As SolveLog In vSolveHistory.SelSolveLogs
            vSolveHistory.SolveLogs.Remove(SLog)
        Next

        'Sort solve logs by start time.
        Dim SolveLogs = From slTmp In vSolveHistory.SolveLogs Order By slTmp.StartTime

        'Create XDocument to write solve logs to SolveHistory.xml file.
        Dim LotSpecLogXmlDoc As New XDocument
        LotSpecLogXmlDoc = Nothing
        ' The declaration carries only version 1.0; encoding and standalone are left out.
        LotSpecLogXmlDoc = New XDocument(
            New XDeclaration("1.0", Nothing, Nothing))

        LotSpecLogXmlDoc.Add(New XElement("SolveHistory"))

        For Each SolveLog In SolveLogs
            ' Each log is built in its own Try, so one that fails to serialize is reported and
            ' left out of the saved file while the rest are still written.
            Try
                Dim XSolveLog As New XElement("SolveLog")

                XSolveLog.Add(New XAttribute("Failed", SolveLog.Failed))
                XSolveLog.Add(New XAttribute("User", SolveLog.User))
                ' The slash in the pattern becomes the current culture's date separator, which
                ' ReadLogTime expects because it parses with the same culture.
                XSolveLog.Add(New XAttribute("StartTime", SolveLog.StartTime.ToString("M/dd/yy HH:mm:ss")))
                XSolveLog.Add(New XAttribute("FinishTime", SolveLog.FinishTime.ToString("M/dd/yy HH:mm:ss")))
                ' XAttribute writes numbers and booleans in XML form, such as true/false and a
                ' point decimal, which CBool and the invariant-culture double parse read back.
                XSolveLog.Add(New XAttribute("SolveTime", SolveLog.SolveTime))
                ' Written as the integer value that the reader passes to the SolveLog constructor.
                XSolveLog.Add(New XAttribute("SolveType", Convert.ToInt32(CInt(SolveLog.SolveType))))
                XSolveLog.Add(New XAttribute("Mirror", SolveLog.Mirror))
                XSolveLog.Add(New XAttribute("ExportXRAY", SolveLog.ExportXray))
                XSolveLog.Add(New XAttribute("ExportIFC", SolveLog.ExportIFC))
                ' ExportFBX and ExecuteSolveRoutines are always written, even though the reader
                ' treats them as optional.
                XSolveLog.Add(New XAttribute("ExportFBX", SolveLog.ExportFBX))
                XSolveLog.Add(New XAttribute("ExecuteSolveRoutines", SolveLog.ExecuteRoutines))
                If SolveLog.ProjectFileName IsNot Nothing Then
                    XSolveLog.Add(New XAttribute("ProjectFileName", SolveLog.ProjectFileName))
                End If
                If SolveLog.SolvedFilePath IsNot Nothing Then
                    XSolveLog.Add(New XAttribute("SolvedFilePath", SolveLog.SolvedFilePath))
                End If
                ' OptSet is skipped when empty; the reader's swallowed exception covers its
                ' absence.
                If String.IsNullOrEmpty(SolveLog.OptionSet) = False Then
                    XSolveLog.Add(New XAttribute("OptSet", SolveLog.OptionSet))
                End If

                Dim XOptSels As New XElement("OptSels")
                ' Selections are written sorted by Code, so their order in the file may differ
                ' from the order they were read in.
                For Each OptSel In (From osTmp In SolveLog.SelectedOptions Order By osTmp.Code).ToList
                    Dim XOptSel As New XElement("OptSel",
                        OptSel.Code)
                    XOptSels.Add(XOptSel)
                Next
                XSolveLog.Add(XOptSels)

                Dim XRevitFailureMessages As New XElement("RevitFailureMessages")
                For Each rfm In SolveLog.RevitFailureMessages
                    Dim XFailureMessage As New XElement("FailureMessage")
                    XFailureMessage.Add(New XElement("Severity", rfm.Severity.ToString))
                    XFailureMessage.Add(New XElement("DefaultResolution", rfm.DefaultResolution))
                    XFailureMessage.Add(New XElement("Description", rfm.Description))
                    Dim XFailingElements As New XElement("FailingElements")
                    ' The saved ids come from the integer lists, not the resolved elements, so ids
                    ' of deleted elements survive the rewrite.
                    For Each FailingElementId In rfm.FailingElementIds
                        XFailingElements.Add(New XElement("ElementId", FailingElementId))
                    Next
                    XFailureMessage.Add(XFailingElements)
                    Dim XAdditionalElements As New XElement("AdditionalElements")
                    For Each AdditionalElementId In rfm.AdditionalElementIds
                        XAdditionalElements.Add(New XElement("ElementId", AdditionalElementId))
                    Next
                    XFailureMessage.Add(XAdditionalElements)
                    XRevitFailureMessages.Add(XFailureMessage)
                Next
                XSolveLog.Add(XRevitFailureMessages)

                Dim XLotSpecFailureMessages As New XElement("LotSpecFailureMessages")
                For Each LotSpecFailureMessage In SolveLog.LotSpecFailureMessages
                    Dim XFailureMessage As New XElement("FailureMessage")
                    XFailureMessage.Add(New XElement("StackTrace", LotSpecFailureMessage.StackTrace))
                    XFailureMessage.Add(New XElement("Message", LotSpecFailureMessage.Message))
                    XLotSpecFailureMessages.Add(XFailureMessage)
                Next
                XSolveLog.Add(XLotSpecFailureMessages)

                LotSpecLogXmlDoc.Root.Add(XSolveLog)
            Catch ex As Exception
                MsgBox(ex.Message())
            End Try
        Next

        Dim ProjectPath As String = GetProjectDir(doc).FullName & "\SolveHistory.xml"
        ' Save replaces any existing file at this path, which is the same location
        ' RefreshSolveHistory reads.
        LotSpecLogXmlDoc.Save(ProjectPath)

        ' Reloading from disk rebuilds both collections and the resolved elements from the file
        ' just written.
        RefreshSolveHistory(doc)
    End Sub
End Class
