''' <summary>
''' A caller of the three class libraries:
'''   hide FOLDER IMAGE OUTPUT.png   packs the folder and hides it in the image (Enlarge type)
'''   reveal OUTPUT.png FOLDER       reveals the packed folder and unpacks it
'''   feedback                       opens the feedback window until it is closed
''' </summary>
Module Example
    Private Logger As New Error_Logger(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Error.log"), "Image Steganography", My.Application.Info.Version.ToString)
    Private WithEvents Engine As New Steg_Engine

    Sub Main(ByVal Args As String())
        AddHandler Application.ThreadException, Sub(sender, e) Report(e.Exception)
        Try
            Select Case Args(0)
                Case "hide"
                    Dim Parameters As New Steg_Parameters(Steg_Engine.Steg_Type.Enlarge)
                    Parameters.Data = New Dir_Compiler().CompileDirData(Args(1) & "\")
                    Parameters.Image1 = New Bitmap(Args(2))
                    Dim Encoded = Engine.Encode(Parameters.Data, Parameters.Image1, Parameters.CodingType)
                    If Encoded IsNot Nothing Then Encoded.Save(Args(3), Imaging.ImageFormat.Png)
                Case "reveal"
                    Dim Data = Engine.Decode(New Bitmap(Args(1)), Steg_Engine.Steg_Type.Enlarge)
                    My.Computer.FileSystem.CreateDirectory(Args(2))
                    If Data IsNot Nothing Then Call New Dir_Compiler().Unpack(Data, Args(2) & "\")
                Case "feedback"
                    Dim Feedback As New Feedback_Win(SystemIcons.Application, "Image Steganography", "IS", My.Application.Info.Version.ToString, My.Computer.Info.OSFullName)
                    Application.Run(Application.OpenForms(0))
            End Select
        Catch ex As Exception
            Report(ex)
        End Try
    End Sub

    Private Sub Report(ByVal Ex As Exception) Handles Engine.Report_Error
        Logger.ErrLog(Ex)
        Logger.ErrMsg(Ex.Message)
    End Sub
End Module
