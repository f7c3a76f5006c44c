' An uninstaller window that checks on load that the program's home folder still exists and asks
' for confirmation. It then ends running copies of the program, starts the uninstall, and exits
' once Setup reports completion.
Imports Uninstall_Image_Steganography.Setup

Public Class UIS_Win

    Dim AppName As String = "Image Steganography"
    Private WithEvents Setup_Loader As New Setup(AppName, "")

    Private Sub UIS_Win_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' This is the default home folder Setup builds when Home_Dir is empty, so its absence
        ' means nothing is left to remove.
        If Not IO.Directory.Exists(Setup_Loader.GetLoc(Setup.LocationOf.AppData) & "AlveRix\" & AppName & "\") Then
            MsgBox(AppName & " has already been uninstalled. Please delete the Uninstaller from the Programs menu.")
            Application.Exit()
            Exit Sub
        End If
        If MsgBox("Are you Sure you want to Uninstall " & AppName & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' Running instances are ended first, so their open files do not make the folder
            ' deletion fail.
            StopProcesses()
            ' The program ends when the uninstall has finished (Setup_Loader_UnInstall_Finish).
            Setup_Loader.Uninstall_Async()
            Exit Sub
        End If
        Application.Exit()

    End Sub

    Private Sub Setup_Loader_UnInstall_Finish(ByVal Successful As Boolean) Handles Setup_Loader.UnInstall_Finish
        ' A failed uninstall has already said so (Setup.Uninstall_BW_DoWork).
        If Successful Then MsgBox("Uninstall Successful!")
        Application.Exit()
    End Sub

    ''' <summary>
    ''' ProcessName omits ".exe", so this matches processes started from "&lt;AppName&gt;.exe";
    ''' WaitForExit makes sure each one has ended before the uninstall starts.
    ''' </summary>
    Public Sub StopProcesses()
        Dim Proc() As Process
        Dim AProc As Process
        Proc = Process.GetProcesses
        For Each AProc In Proc
            If AProc.ProcessName = AppName Then AProc.Kill() : AProc.WaitForExit()
        Next
    End Sub
End Class
