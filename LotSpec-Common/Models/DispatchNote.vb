Imports System.IO
Imports System.Xml.Linq

Namespace Models

    Public Enum JobType
        SolveProject
        SolveOptSet
    End Enum

    Public Enum ServerType
        Revit
    End Enum

    ''' <summary>
    ''' A queued job: a "lotspec.dispatch.note.&lt;guid&gt;.xml" file with root LotSpecDispatchNote
    ''' (attributes IsRevit, JobId, JobName, JobType, ExportFBX, ExportIFC, ExportXray, MirrorPlan,
    ''' ExecuteRoutines, LotSpecFile, CreatedBy; optional NotifyEmailAddress, JobDirectory, JobFile
    ''' and, once failed, FailMessage). A project job's folder holds lotspec.xml and the models;
    ''' it defaults to the folder of LotSpecFile, and the job file defaults to the note itself.
    ''' </summary>
    Public Class DispatchNote

        Public Property DispatchNoteFile As FileInfo
        Public Property IsRevit As Boolean
        Public Property JobId As String
        Public Property JobName As String
        Public Property JobType As JobType
        Public Property CreatedBy As String
        Public Property NotifyEmailAddress As String
        Public Property ExportFBX As Boolean
        Public Property ExportIFC As Boolean
        Public Property ExportXray As Boolean
        Public Property MirrorPlan As Boolean
        Public Property ExecuteRoutines As Boolean
        Public Property LotSpecFile As FileInfo
        Public Property JobDirectory As DirectoryInfo
        Public Property FailMessage As String

        Private _jobFile As String

        Public ReadOnly Property JobFile As FileInfo
            Get
                Return If(String.IsNullOrEmpty(_jobFile), DispatchNoteFile, New FileInfo(_jobFile))
            End Get
        End Property

        ''' <summary>
        ''' Reads a note file; Nothing when it is not a readable dispatch note.
        ''' </summary>
        Public Shared Function Load(fi As FileInfo) As DispatchNote
            Try
                Dim root = XDocument.Load(fi.FullName).Root
                If root.Name.LocalName <> "LotSpecDispatchNote" Then Return Nothing
                Dim att = Function(n As String) CStr(root.Attribute(n))
                Dim flag = Function(n As String) String.Equals(att(n), "true", StringComparison.OrdinalIgnoreCase)
                Dim jt As JobType
                If Not [Enum].TryParse(att("JobType"), jt) Then Return Nothing
                Dim note As New DispatchNote With {
                    .DispatchNoteFile = fi, .IsRevit = flag("IsRevit"), .JobId = att("JobId"), .JobName = att("JobName"),
                    .JobType = jt, .CreatedBy = att("CreatedBy"), .NotifyEmailAddress = att("NotifyEmailAddress"),
                    .ExportFBX = flag("ExportFBX"), .ExportIFC = flag("ExportIFC"), .ExportXray = flag("ExportXray"),
                    .MirrorPlan = flag("MirrorPlan"), .ExecuteRoutines = flag("ExecuteRoutines"), .FailMessage = att("FailMessage")}
                note._jobFile = att("JobFile")
                If Not String.IsNullOrEmpty(att("LotSpecFile")) Then note.LotSpecFile = New FileInfo(att("LotSpecFile"))
                If Not String.IsNullOrEmpty(att("JobDirectory")) Then
                    note.JobDirectory = New DirectoryInfo(att("JobDirectory"))
                ElseIf note.LotSpecFile IsNot Nothing Then
                    note.JobDirectory = note.LotSpecFile.Directory
                Else
                    note.JobDirectory = fi.Directory
                End If
                Return note
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
