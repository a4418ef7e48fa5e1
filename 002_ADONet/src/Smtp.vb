Imports System
Imports System.Text
Imports System.Net
Imports System.Net.Mail
''' <summary>
''' setSmtp must run before subMailTo, because SmtpServer stays Nothing until then.
''' </summary>
Public Class Smtp
    Public SmtpServer As SmtpClient

    '#####################################################################
    '> set up smtp server
    '>
    '> parameters: strSmptServer: present smpt server ip
    '#####################################################################
    Public Sub setSmtp(ByVal strSmptServer As String, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing, Optional ByVal blnSsl As Boolean = False, Optional ByVal intPort As Integer = 25)
        ' Each call builds a new client, so settings from an earlier call do not carry over.
        SmtpServer = New SmtpClient
        SmtpServer.Host = strSmptServer
        SmtpServer.Port = intPort
        ' A Nothing string compares equal to "" here, so an empty user name also skips the
        ' credentials.
        If strUserName <> Nothing Then
            SmtpServer.UseDefaultCredentials = False
            SmtpServer.Credentials = New Net.NetworkCredential(strUserName, strPassword)
            ' SSL is set only when a user name is given and SSL is asked for.
            If blnSsl = True Then
                SmtpServer.EnableSsl = blnSsl
            End If
        End If
        SmtpServer.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
    End Sub
    '#####################################################################
    '> send test message
    '>
    '> parameters: strFrom      : from smtp e-mail and person name
    '              strTo        : to smtp e-mail and person name
    '              strSubject   : mail subject
    '              strBody      : mail message
    '              strFile      : attach files
    '#####################################################################
    Public Sub subMailTo(ByVal strFrom As String, ByVal strTo As String, Optional ByVal strSubject As String = Nothing, Optional ByVal strBody As String = Nothing, Optional ByVal strFile As String = Nothing, Optional ByVal IsBodyHtml As Boolean = True)
        Dim message As New MailMessage
        ' An empty sender falls back to a fixed address, but a sender of Nothing does too, since
        ' it also equals "".
        If strFrom = "" Then strFrom = "Sender<sender@mail.example>"
        Dim fromAddress As New MailAddress(strFrom)
        message.From = fromAddress

        ' Recipients are split on ";" and empty entries are skipped, so "a@x;b@y;" gives two
        ' recipients.
        For Each toSmtp As String In strTo.Split(";"c)
            If toSmtp <> "" Then message.To.Add(toSmtp)
        Next
        message.SubjectEncoding = System.Text.Encoding.GetEncoding("Big5")
        message.Subject = strSubject
        message.IsBodyHtml = IsBodyHtml
        message.BodyEncoding = System.Text.Encoding.GetEncoding("Big5")
        message.Body = strBody
        ' File.Exists is False for Nothing, an empty path or a missing file, and then the mail
        ' goes out with no attachment.
        If System.IO.File.Exists(strFile) Then
            Dim myAttachment As New Net.Mail.Attachment(strFile, "application/octet-stream")
            message.Attachments.Add(myAttachment)
            Try
                SmtpServer.Send(message)
            Finally
                ' The attachment is disposed after Send, even one that failed, which releases the file.
                myAttachment.Dispose()
            End Try
        Else
            SmtpServer.Send(message)
        End If
    End Sub
End Class
