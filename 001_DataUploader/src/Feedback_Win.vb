''' <summary>
''' Builds and shows a feedback window entirely in code as soon as it is constructed, and mails the
''' typed text through Data_Uploader_Eng. The constructor sets texts and fixed positions, while the
''' Resize handler sets widths and heights from the current form size. The Send button is enabled
''' only while the text box is non-empty. Clicking Send prepends the application name, version and
''' computer information to the text, sends it, and closes the window.
''' </summary>
Public Class Feedback_Win
    Private WithEvents Send_Btn As New System.Windows.Forms.Button
    Private Label1 As New System.Windows.Forms.Label
    Private Label2 As New System.Windows.Forms.Label
    Private WithEvents Feedback_RTB As New System.Windows.Forms.RichTextBox
    Private WithEvents Form As New System.Windows.Forms.Form
    Private Version As String = "1.0.0.0"
    Private _AppName As String
    Private _AppInitials As String
    Private _AppVersion As String
    Private _CompInfo As String

    Public Sub New(ByVal Icon As System.Drawing.Icon, ByVal AppName As String, ByVal AppInitials As String, ByVal AppVersion As String, ByVal CompInfo As String)
        _AppName = AppName
        _AppInitials = AppInitials
        _AppVersion = AppVersion
        _CompInfo = CompInfo

        Send_Btn.Text = "Send"
        Send_Btn.Enabled = False

        Me.Label1.Text = "Here you can send comments, feature requests, or complaints directly to the developer."

        ' Point is a structure, so each Location assignment takes a copy; loc can then be changed
        ' for the next control without moving earlier ones.
        Dim loc As New System.Drawing.Point, Size As New System.Drawing.Size

        loc.X = 12
        loc.Y = 9
        Label1.Location = loc
        Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter

        Label2.Text = "Please do not use bad or offensive language"

        loc.Y = 22
        Label2.Location = loc
        Label2.ForeColor = System.Drawing.Color.FromName("ControlDark")
        Label2.TextAlign = System.Drawing.ContentAlignment.BottomCenter

        loc.Y = 43
        Feedback_RTB.Location = loc

        Size.Width = 458
        Size.Height = 444

        Form.Icon = Icon
        Form.Text = "Feedback"
        ' Changing the size from the form's default raises Resize, so Form_Resize lays out the
        ' controls before Show. Setting MinimumSize to the same value keeps the window from
        ' shrinking below 458 by 444.
        Form.Size = Size
        Form.MinimumSize = Size
        Form.Controls.Add(Label1)
        Form.Controls.Add(Label2)
        Form.Controls.Add(Feedback_RTB)
        Form.Controls.Add(Send_Btn)
        Form.Show()
        Form.TopMost = True
    End Sub
    Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Form.Resize
        Dim loc As New System.Drawing.Point, Size As New System.Drawing.Size

        Size.Height = 13
        ' For a 458-wide form, controls are 418 wide, and starting at X 12 this leaves a 28-pixel
        ' right margin.
        Size.Width = Me.Form.Width - 40
        Me.Label1.Size = Size

        Size.Height = 18
        Label2.Size = Size

        ' At height 444, the text box is 316 high starting at Y 43, so it ends at 359. The button
        ' starts at 365 and is 29 high.
        Size.Height = Me.Form.Height - 128
        Me.Feedback_RTB.Size = Size

        Size.Height = 29
        Send_Btn.Size = Size

        loc.X = 12
        loc.Y = Me.Form.Height - 79
        Send_Btn.Location = loc
    End Sub
    Private Sub Feedback_RTB_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Feedback_RTB.TextChanged
        If Feedback_RTB.Text = "" Then
            Send_Btn.Enabled = False
        Else
            Send_Btn.Enabled = True
        End If
    End Sub
    Private Sub Send_Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Send_Btn.Click
        ' The body holds the name and version, a blank line, the computer info, a blank line, then
        ' the text. A send exception propagates out of this handler before Close runs. When
        ' offline, SendData only shows its message and the window still closes.
        Call New Data_Uploader_Eng().SendData(_AppInitials + " Feedback", _AppName + " " + _AppVersion + vbCrLf + vbCrLf + "Feedback from " + _CompInfo + vbCrLf + vbCrLf + Me.Feedback_RTB.Text)

        Form.Close()
    End Sub
End Class
