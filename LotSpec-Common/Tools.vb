Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text

Public Module Tools

    ''' <summary>
    ''' The path of fullPath relative to baseDir, starting with ".\" or "..\". baseDir is a folder
    ''' when it ends with a separator, otherwise a file whose folder is used. For example
    ''' "C:\P\Sub\A.rvt" from "C:\P\" gives ".\Sub\A.rvt". A path on another root is returned as it is.
    ''' </summary>
    Public Function GetRelativePath(fullPath As String, baseDir As String) As String
        Dim seps = {"\"c, "/"c}
        Dim baseSegs = baseDir.Split(seps).ToList
        baseSegs.RemoveAt(baseSegs.Count - 1)
        Dim fullSegs = fullPath.Split(seps).ToList
        Dim common = 0
        While common < baseSegs.Count AndAlso common < fullSegs.Count - 1 AndAlso String.Equals(baseSegs(common), fullSegs(common), StringComparison.OrdinalIgnoreCase)
            common += 1
        End While
        If common = 0 Then Return fullPath
        Dim ups = Enumerable.Repeat("..", baseSegs.Count - common).ToList
        Dim rel = String.Join("\", ups.Concat(fullSegs.Skip(common)))
        Return If(ups.Count > 0, rel, ".\" & rel)
    End Function

    ''' <summary>
    ''' Sends an HTML e-mail with the given attachments through the SMTP server and port.
    ''' </summary>
    Public Sub SendMail(from As String, [to] As String, subject As String, body As String, attachments As List(Of String),
                        server As String, port As String, password As String, useSsl As Boolean)
        Using msg As New MailMessage(from, [to], subject, body)
            msg.IsBodyHtml = True
            If attachments IsNot Nothing Then
                For Each f In attachments.Where(Function(a) File.Exists(a))
                    msg.Attachments.Add(New Attachment(f))
                Next
            End If
            Using client As New SmtpClient(server, CInt(port))
                client.EnableSsl = useSsl
                If Not String.IsNullOrEmpty(password) Then client.Credentials = New NetworkCredential(from, password)
                client.Send(msg)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A secret such as the e-mail password, encrypted for the current Windows user before it is
    ''' written to a settings file.
    ''' </summary>
    Public Function ProtectSetting(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' The secret that ProtectSetting wrote. An empty value, or one saved as plain text before
    ''' secrets were encrypted, is returned as it stands.
    ''' </summary>
    Public Function UnprotectSetting(value As String) As String
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Return value
        End Try
    End Function

End Module
