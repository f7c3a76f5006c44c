''' <summary>
''' Sends a mail message with the given subject and body over SMTP, optionally with attachments. The
''' two-argument overload passes an empty attachment array to the three-argument one. That overload
''' first checks network availability, and if offline it only shows a message box and sends nothing.
''' Otherwise it builds the message, connects with SSL to the server and port read from application
''' settings, and sends synchronously.
''' </summary>
Public Class Data_Uploader_Eng
    Public Sub SendData(ByVal Subject As String, ByVal InText As String)
        ' An array declared with upper bound -1 has zero elements, so the full overload adds no
        ' attachments.
        Dim attachments(-1) As System.Net.Mail.Attachment
        SendData(Subject, InText, attachments)
    End Sub
    Public Sub SendData(ByVal Subject As String, ByVal InText As String, ByVal Attachments() As System.Net.Mail.Attachment)
        If Not My.Computer.Network.IsAvailable Then
            MsgBox("You are not connected to the Internet")
        Else
            Dim Message As New System.Net.Mail.MailMessage("senddata@mail.example", "developer@mail.example", Subject, InText)

            If Attachments.Length > 0 Then
                For Each Attachment As System.Net.Mail.Attachment In Attachments
                    Message.Attachments.Add(Attachment)
                Next
            End If

            Dim SmtpServ As New System.Net.Mail.SmtpClient(My.Settings.SmtpServer, My.Settings.SmtpPort)

            SmtpServ.Credentials = New System.Net.NetworkCredential("senddata@mail.example", "YOUR_SMTP_PASSWORD")
            SmtpServ.EnableSsl = True

            ' Send blocks until the server replies, and its exceptions reach the caller; the mail,
            ' its attachments and the connection are released either way.
            Try
                SmtpServ.Send(Message)
            Finally
                Message.Dispose()
                SmtpServ.Dispose()
            End Try
        End If
    End Sub
End Class
