Imports Data_Uploader

Public Class MailTests

    ''' <summary>The one mail in the SMTP stand-in's Maildir whose subject is given.</summary>
    Private Shared Function MailWith(ByVal Subject As String) As String
        Dim Found As New List(Of String)
        For Each Name In Directory.GetFiles(Environment.GetEnvironmentVariable("SMTP_STUB_MAILDIR"), "*", SearchOption.AllDirectories)
            ' CRLF is turned into LF so that the subject line, matched with a trailing LF, is
            ' found whichever line ending the stored mail uses.
            Dim Text = File.ReadAllText(Name).Replace(vbCrLf, vbLf)
            If Text.Contains("Subject: " & Subject & vbLf) Then Found.Add(Text)
        Next
        ' A subject made unique by a GUID should match one mail only, so finding none or several
        ' fails the test.
        Assert.Single(Found)
        Return Found(0)
    End Function

    <Fact>
    Public Sub SendData_Mails_Subject_Text_And_Attachment_To_The_Developer()
        ' A fresh GUID keeps this mail apart from mails left in the same Maildir by earlier runs.
        Dim Subject = "Report " & Guid.NewGuid().ToString("N")
        ' Bytes above 127 make the attachment binary, and the last check looks for the base64 form
        ' of all six bytes in the mail.
        Dim Content As Byte() = {0, 1, 2, 250, 251, 252}
        Dim Attachment As New System.Net.Mail.Attachment(New MemoryStream(Content), "report.bin")
        Call New Data_Uploader_Eng().SendData(Subject, "Text of the mail", {Attachment})

        Dim Mail = MailWith(Subject)
        Assert.Contains("From: senddata@mail.example", Mail)
        Assert.Contains("To: developer@mail.example", Mail)
        Assert.Contains("Text of the mail", Mail)
        Assert.Contains("report.bin", Mail)
        Assert.Contains(Convert.ToBase64String(Content), Mail)
    End Sub

    <Fact>
    Public Sub Feedback_Win_Sends_The_Typed_Feedback_And_Closes()
        ' The initials start the subject of the mail that is sent, as "<initials> Feedback", so
        ' adding a GUID makes that mail findable on its own.
        Dim Initials = "IS" & Guid.NewGuid().ToString("N")
        Dim Feedback As New Feedback_Win(SystemIcons.Application, "Image Steganography", Initials, "1.0.2", "Unix tester")
        Dim Window = Application.OpenForms.Cast(Of Form)().Single(Function(F) F.Text = "Feedback")
        Dim Box = Window.Controls.OfType(Of RichTextBox)().Single()
        Dim Send = Window.Controls.OfType(Of Button)().Single()
        ' Send starts disabled and is expected to be enabled only once the box holds text.
        Assert.False(Send.Enabled)

        ' At a 500 by 600 window, the box is expected at 12,43 with size 460 by 472 and the button
        ' below it at 12,521, so the layout follows the window size.
        Window.Size = New Size(500, 600)
        Assert.Equal(New Rectangle(12, 43, 460, 472), Box.Bounds)
        Assert.Equal(New Point(12, 521), Send.Location)

        Box.Text = "Works well"
        Assert.True(Send.Enabled)
        Send.PerformClick()

        ' The window is expected to be disposed and the mail sent by the time PerformClick
        ' returns.
        Assert.True(Window.IsDisposed)
        Assert.Contains("Image Steganography 1.0.2" & vbLf & vbLf & "Feedback from Unix tester" & vbLf & vbLf & "Works well", MailWith(Initials & " Feedback"))
    End Sub
End Class
