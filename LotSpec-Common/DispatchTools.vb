Imports System.IO
Imports System.Xml.Linq
Imports LotSpec.Common.Models

''' <summary>
''' The dispatch queue folder: pending notes lie in its root; a server session claims a note by
''' moving it into its own folder under InProcess; done notes go to Complete or Failed.
''' </summary>
Public Module DispatchTools

    Private Const NotePattern As String = "lotspec.dispatch.note.*.xml"

    Private Function ReadNotes(dir As DirectoryInfo, recurse As Boolean) As List(Of DispatchNote)
        If Not dir.Exists Then Return New List(Of DispatchNote)
        Return dir.GetFiles(NotePattern, If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).
            OrderBy(Function(f) f.LastWriteTimeUtc).Select(Function(f) DispatchNote.Load(f)).Where(Function(n) n IsNot Nothing).ToList
    End Function

    Private Function SubDir(queueDir As DirectoryInfo, name As String) As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(queueDir.FullName, name))
    End Function

    ''' <summary>
    ''' The oldest pending note for the server, or Nothing when there is none.
    ''' </summary>
    Public Function GetNextDispatchNote(server As ServerType, queueDir As DirectoryInfo) As DispatchNote
        Return ReadNotes(queueDir, False).FirstOrDefault(Function(n) n.IsRevit = (server = ServerType.Revit))
    End Function

    ''' <summary>
    ''' This server session's folder: InProcess\&lt;machine&gt;-&lt;process id&gt;.
    ''' </summary>
    Public Function GetServerSessionDispatchDir(queueDir As DirectoryInfo, create As Boolean) As DirectoryInfo
        Dim dir = New DirectoryInfo(Path.Combine(queueDir.FullName, "InProcess", Environment.MachineName & "-" & Process.GetCurrentProcess.Id))
        If create Then
            dir.Create()
            dir.Refresh()
        End If
        Return dir
    End Function

    ''' <summary>
    ''' Claims the job by moving its note into the session folder; False when the note is gone.
    ''' </summary>
    Public Function DispatchJob(note As DispatchNote, sessionDir As DirectoryInfo) As Boolean
        Try
            If Not sessionDir.Exists Then sessionDir.Create()
            note.DispatchNoteFile.MoveTo(Path.Combine(sessionDir.FullName, note.DispatchNoteFile.Name))
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Private Sub MoveNote(note As DispatchNote, dir As DirectoryInfo)
        If Not dir.Exists Then dir.Create()
        Dim target = Path.Combine(dir.FullName, note.DispatchNoteFile.Name)
        If String.Equals(note.DispatchNoteFile.FullName, target, StringComparison.OrdinalIgnoreCase) Then Return
        If File.Exists(target) Then File.Delete(target)
        note.DispatchNoteFile.MoveTo(target)
    End Sub

    Public Sub CompleteJob(note As DispatchNote, queueDir As DirectoryInfo)
        MoveNote(note, SubDir(queueDir, "Complete"))
    End Sub

    ''' <summary>
    ''' Moves the note to Failed and records the message in its FailMessage attribute.
    ''' </summary>
    Public Sub FailJob(note As DispatchNote, queueDir As DirectoryInfo, message As String)
        MoveNote(note, SubDir(queueDir, "Failed"))
        Dim xDoc = XDocument.Load(note.DispatchNoteFile.FullName)
        xDoc.Root.SetAttributeValue("FailMessage", message)
        xDoc.Save(note.DispatchNoteFile.FullName)
        note.FailMessage = message
    End Sub

    Public Function GetPendingJobs(queueDir As DirectoryInfo) As IEnumerable(Of DispatchNote)
        Return ReadNotes(queueDir, False)
    End Function

    Public Function GetInProcessJobs(queueDir As DirectoryInfo) As IEnumerable(Of DispatchNote)
        Return ReadNotes(SubDir(queueDir, "InProcess"), True)
    End Function

    Public Function GetCompleteJobs(queueDir As DirectoryInfo) As IEnumerable(Of DispatchNote)
        Return ReadNotes(SubDir(queueDir, "Complete"), False)
    End Function

    Public Function GetFailedJobs(queueDir As DirectoryInfo) As IEnumerable(Of DispatchNote)
        Return ReadNotes(SubDir(queueDir, "Failed"), False)
    End Function

End Module
