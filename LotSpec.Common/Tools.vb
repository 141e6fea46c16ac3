Imports System.Net
Imports System.Net.Mail

Public Module Tools
    ''' <summary>
    ''' Path of path relative to the folder of the file basePath, e.g. "..\Lots\Lot12.rvt"; path
    ''' itself when no relative path exists (another drive).
    ''' </summary>
    Public Function GetRelativePath(path As String, basePath As String) As String
        Dim rel = New Uri(basePath).MakeRelativeUri(New Uri(path))
        If rel.IsAbsoluteUri Then Return path
        Return Uri.UnescapeDataString(rel.OriginalString).Replace("/"c, IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Sends an HTML mail through the given SMTP server (port 25 when none is given), signed in as
    ''' from when a password is given. Attachments that do not exist are left out. Nothing is sent
    ''' when no recipient or server is set (mail is optional).
    ''' </summary>
    Public Sub SendMail(from As String, [to] As String, subject As String, body As String, attachments As List(Of String), server As String, port As String, password As String, ssl As Boolean)
        If String.IsNullOrEmpty([to]) OrElse String.IsNullOrEmpty(server) Then Return
        Using msg As New MailMessage(from, [to].Replace(";", ","), subject, body)
            msg.IsBodyHtml = True
            If attachments IsNot Nothing Then
                For Each f In attachments.Where(AddressOf File.Exists)
                    msg.Attachments.Add(New Attachment(f))
                Next
            End If
            Using client As New SmtpClient(server, If(String.IsNullOrEmpty(port), 25, CInt(port)))
                client.EnableSsl = ssl
                If Not String.IsNullOrEmpty(password) Then client.Credentials = New NetworkCredential(from, password)
                client.Send(msg)
            End Using
        End Using
    End Sub
End Module
