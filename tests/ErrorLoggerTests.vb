Imports Image_Steganography

Public Class ErrorLoggerTests

    <Fact>
    Public Sub ErrLog_Appends_Each_Entry_And_Del_ErrLog_Removes_The_File()
        Dim Log = Temp.NewFolder() & "err.log"
        Dim Logger As New Error_Logger(Log, "Image Steganography", "1.2.3")
        Logger.ErrLog(New ApplicationException("first fault"))
        Logger.ErrLog(New InvalidOperationException("second fault"))

        Dim Text = File.ReadAllText(Log)
        ' Each entry carries a header built from the program name and version. Splitting on that
        ' header and subtracting one from the piece count gives the number of entries, which must
        ' be two here.
        Assert.Equal(2, Text.Split({"<Image Steganography - 1.2.3><"}, StringSplitOptions.None).Length - 1)
        Assert.True(Text.IndexOf("first fault") < Text.IndexOf("second fault"))

        Logger.Del_ErrLog()
        Assert.False(File.Exists(Log))
    End Sub
End Class
