''' <summary>
''' Checks a remote version file on one background worker. If the user accepts a newer version, a
''' second worker downloads and unpacks the update package and then hands over to the package's
''' setup program. Start prepares the folders and fields that both workers read, so it must run
''' first. The check worker stores the new version and the package URL, which the completion handler
''' and the download worker then use.
''' </summary>
Public Class Updater
    Private WithEvents Processing_BW As New System.ComponentModel.BackgroundWorker
    Private WithEvents Check_BW As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' These fields are filled by Start and by the check worker, then read by the completion
    ''' handler and the download worker.
    ''' </summary>
    Private DownloadDir, UnpackDir, VerURL, DataURL, Prog_Name, New_Version, Curr_Ver As String

    Public Sub Start(ByVal WorkingDir As String, ByVal ProgName As String, ByVal VerFileURL As String, ByVal CurrVer As String)
        While Not IO.Directory.Exists(WorkingDir)
            My.Computer.FileSystem.CreateDirectory(WorkingDir)
        End While
        ' The subfolders are joined straight onto WorkingDir, so it needs a trailing backslash.
        DownloadDir = WorkingDir & "Download\"
        UnpackDir = WorkingDir & "Unpack\"
        My.Computer.FileSystem.CreateDirectory(DownloadDir)
        My.Computer.FileSystem.CreateDirectory(UnpackDir)
        VerURL = VerFileURL
        Prog_Name = ProgName
        Curr_Ver = CurrVer
        Check_BW.RunWorkerAsync()
    End Sub

#Region "Version Check"
    Private Sub Check_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Check_BW.DoWork
        ' Any old copy is removed first so that the download writes a fresh file.
        If IO.File.Exists(DownloadDir & "Ver.txt") Then My.Computer.FileSystem.DeleteFile(DownloadDir & "Ver.txt")
        My.Computer.Network.DownloadFile(VerURL, DownloadDir & "Ver.txt")
        Dim SR As New IO.StreamReader(DownloadDir & "Ver.txt")
        ' The version file's first line is the new version and its second line is the package URL.
        New_Version = SR.ReadLine
        DataURL = SR.ReadLine
        SR.Close()
        ' Result is set only when the version is newer; otherwise it stays Nothing, which the
        ' completion handler reads as False.
        If IsNewer(New_Version, Curr_Ver) Then e.Result = True
    End Sub

    ''' <summary>Compares the versions part by part as numbers, so 10 is newer than 9 and 1.10 than 1.9.</summary>
    Private Function IsNewer(ByVal NewVer As String, ByVal CurrVer As String) As Boolean
        Dim NewParts() As String = Split(NewVer, ".")
        Dim CurrParts() As String = Split(CurrVer, ".")
        ' Missing parts count as 0, so 1.2 and 1.2.0 are equal and not newer; Val reads each
        ' part's leading number.
        For i As Integer = 0 To Math.Max(NewParts.Length, CurrParts.Length) - 1
            Dim NewPart As Double = If(i < NewParts.Length, Val(NewParts(i)), 0)
            Dim CurrPart As Double = If(i < CurrParts.Length, Val(CurrParts(i)), 0)
            If NewPart <> CurrPart Then Return NewPart > CurrPart
        Next
        Return False
    End Function

    Private Sub Check_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Check_BW.RunWorkerCompleted
        ' Error is checked before Result, because reading Result after a failed worker throws.
        If e.Error IsNot Nothing Then
            MsgBox("Can't download the version file." & vbCrLf & "Please try again later.")
        ElseIf Not e.Cancelled Then
            Dim NewVerAvailable As Boolean = e.Result
            If NewVerAvailable Then
                ' The second worker starts only on Yes, and it reads the DataURL stored by the
                ' check.
                If MsgBox(Prog_Name & " " & New_Version & " is available." & vbCrLf & "Would you like to download it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Processing_BW.RunWorkerAsync()
            Else
                MsgBox("You already have the latest version of " & Prog_Name)
            End If
        End If
    End Sub
#End Region

#Region "Download and Unpack"
    Private Sub Processing_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Processing_BW.DoWork
        If IO.File.Exists(DownloadDir & "DATA.tmp") Then My.Computer.FileSystem.DeleteFile(DownloadDir & "DATA.tmp")
        My.Computer.Network.DownloadFile(DataURL, DownloadDir & "DATA.tmp")
        Dim DC As New Dir_Compiler
        ' The package uses the Dir_Compiler format, and its top-level entries land directly in
        ' UnpackDir.
        DC.Unpack(My.Computer.FileSystem.ReadAllBytes(DownloadDir & "DATA.tmp"), UnpackDir)
        ' The setup program is found by the program's name and started with the argument UPDT, and
        ' then this application exits.
        If IO.File.Exists(UnpackDir & Prog_Name & " Setup.exe") Then
            System.Diagnostics.Process.Start(UnpackDir & Prog_Name & " Setup.exe", "UPDT")
            Application.Exit()
        Else
            MsgBox("Can't find the Setup file in the downloaded package." & vbCrLf & "Please try again later.")
        End If
    End Sub
#End Region

End Class
