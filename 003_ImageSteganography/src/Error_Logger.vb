''' <summary>
''' Records and reports errors for a named application. The constructor fixes the log path, name and
''' version. ErrLog appends each exception under a header giving the name, version and local date
''' and time. ErrMsg shows a warning box titled with the name, and Del_ErrLog removes the log file.
''' </summary>
Public Class Error_Logger
    Dim Loc, Name, Version As String
    Public Sub New(ByVal Log_Location As String, ByVal Software_Name As String, ByVal Software_Version As String)
        Loc = Log_Location
        Name = Software_Name
        Version = Software_Version
    End Sub
    Public Sub ErrLog(ByVal Ex As System.Exception)
        ' Any failure while opening or writing the log is caught and dropped, so ErrLog does not
        ' throw back to its caller.
        Try
            Dim TodayDate As String = My.Computer.Clock.LocalTime.ToShortDateString
            Dim TodayTime As String = My.Computer.Clock.LocalTime.ToLongTimeString
            Using ErrWrite As New System.IO.StreamWriter(Loc, True)
                ErrWrite.WriteLine("<" & Name & " - " & Version & "><" & TodayDate & ", " & TodayTime & ">")
                ErrWrite.WriteLine("")
                ErrWrite.WriteLine(Ex.ToString)
                ErrWrite.WriteLine("")
            End Using
        Catch ex2 As Exception
        End Try
    End Sub
    Public Sub ErrMsg(ByVal Message As String)
        MsgBox("Error - " & Message, MsgBoxStyle.Exclamation, Name & " - Error")
    End Sub
    Public Sub Del_ErrLog()
        If IO.File.Exists(Loc) Then My.Computer.FileSystem.DeleteFile(Loc)
    End Sub
End Class
