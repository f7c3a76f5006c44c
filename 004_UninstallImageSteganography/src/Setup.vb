' Installs and uninstalls a program for the current user on background workers and reports the
' outcome through events. The constructor works out the roaming, profile, home and program-data
' folders once. Install_Async and Uninstall_Async each start one worker and refuse while either
' worker is busy, so the two never overlap. Install copies the ProgData folder from beside the
' running executable and places shortcuts on the desktop and in the Start Menu; uninstall deletes
' the home folder and the shortcuts. Success raises CustomSettings from the worker, then
' Install_Finish or UnInstall_Finish reports whether the worker was not cancelled.
Imports Uninstall_Image_Steganography.Setup.LocationOf
Imports System.Security.AccessControl


Public Class Setup
    ''' <summary>
    ''' CurrentUserApplicationData ends in the company, product and version folders, so three parent
    ''' steps reach the per-user roaming root; the trailing backslash lets later code append names
    ''' directly.
    ''' </summary>
    Dim AppData As String = GetParentDir(GetParentDir(GetParentDir(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData))) & "\"
    Dim UserData As String = GetParentDir(AppData) & "\"
    Dim HomeDir, Prog_Name, ProgData, AppPath As String
    ''' <summary>
    ''' Set in the constructor on Windows NT 6 or later, and used by install to pick which Start
    ''' Menu path it writes to.
    ''' </summary>
    Dim Win7 As Boolean = False
    Private WithEvents Install_BW As New System.ComponentModel.BackgroundWorker
    Private WithEvents Uninstall_BW As New System.ComponentModel.BackgroundWorker

    Public Sub New(Program_Name As String, Optional Home_Dir As String = "")

        ' From Vista on (Windows NT 6.0 and later) the roaming root sits one level deeper (Roaming
        ' under AppData), so one more parent reaches the profile. Older Windows and other systems
        ' take the older Start Menu layout.
        If Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major >= 6 Then
            UserData = GetParentDir(UserData) & "\"
            Win7 = True
        End If
        Prog_Name = Program_Name
        ' A caller-supplied Home_Dir must end in a backslash, because ProgData is built by plain
        ' concatenation onto it. With Program_Name "Image Steganography" the default becomes
        ' <roaming>\AlveRix\Image Steganography\.
        If Home_Dir = "" Then
            HomeDir = AppData & "AlveRix\" & Prog_Name & "\"
        Else
            HomeDir = Home_Dir
        End If
        ' The source ProgData folder that install copies is expected beside the running
        ' executable.
        AppPath = GetParentDir(Application.ExecutablePath) & "\"
        ProgData = HomeDir & "ProgData\"
    End Sub

    ''' <summary>
    ''' Returns True only when the install worker was actually started, and False if either worker
    ''' is already running.
    ''' </summary>
    Public Function Install_Async() As Boolean
        If Not Install_BW.IsBusy Then
            If Not Uninstall_BW.IsBusy Then
                Install_BW.RunWorkerAsync()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Event CustomSettings(ByVal Remove As Boolean)
    Private Sub Install_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Install_BW.DoWork
        Try


            ' The earlier copy is removed first, so files no longer shipped do not linger after a
            ' reinstall.
            If IO.Directory.Exists(ProgData) Then My.Computer.FileSystem.DeleteDirectory(ProgData, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

            My.Computer.FileSystem.CopyDirectory(AppPath & "ProgData\", ProgData)

            ' Writes <ProgData>\<Prog_Name>.lnk, which is then copied out; every copy passes
            ' overwrite True, so an existing shortcut is replaced.
            Create_ShortCut(ProgData & Prog_Name & ".exe", ProgData, Prog_Name, ProgData, 1, 0)

            My.Computer.FileSystem.CopyFile(ProgData & Prog_Name & ".lnk", My.Computer.FileSystem.SpecialDirectories.Desktop & "\" & Prog_Name & ".lnk", True)
            If Not Win7 Then
                My.Computer.FileSystem.CreateDirectory(UserData & "Start Menu\Programs\AlveRix\")
                My.Computer.FileSystem.CopyFile(ProgData & Prog_Name & ".lnk", UserData & "\Start Menu\Programs\AlveRix\" & Prog_Name & ".lnk", True)
            Else
                My.Computer.FileSystem.CreateDirectory(AppData & "Microsoft\Windows\Start Menu\Programs\AlveRix\")
                My.Computer.FileSystem.CopyFile(ProgData & Prog_Name & ".lnk", AppData & "Microsoft\Windows\Start Menu\Programs\AlveRix\" & Prog_Name & ".lnk", True)
            End If

            ' This writes to the same .lnk name in ProgData and overwrites it with a shortcut to
            ' the uninstaller, so it must run after the program shortcut has been copied out; the
            ' copies are named "Uninstall <name>.lnk".
            If IO.File.Exists(ProgData & "Uninstall " & Prog_Name & ".exe") Then
                Create_ShortCut(ProgData & "Uninstall " & Prog_Name & ".exe", ProgData, Prog_Name, ProgData, 1, 0)
                If Not Win7 Then
                    My.Computer.FileSystem.CreateDirectory(UserData & "Start Menu\Programs\AlveRix\Uninstall\")
                    My.Computer.FileSystem.CopyFile(ProgData & Prog_Name & ".lnk", UserData & "\Start Menu\Programs\AlveRix\Uninstall\Uninstall " & Prog_Name & ".lnk", True)
                Else
                    My.Computer.FileSystem.CreateDirectory(AppData & "Microsoft\Windows\Start Menu\Programs\AlveRix\Uninstall\")
                    My.Computer.FileSystem.CopyFile(ProgData & Prog_Name & ".lnk", AppData & "Microsoft\Windows\Start Menu\Programs\AlveRix\Uninstall\Uninstall " & Prog_Name & ".lnk", True)
                End If
            End If

            ' Raised on the worker thread, so handlers must not touch UI controls directly.
            RaiseEvent CustomSettings(False)


        Catch ex As Exception
            MsgBox("Install Failed.")
            MsgBox(ex.ToString)
            ' Setting Cancel makes RunWorkerCompleted see Cancelled, which becomes Successful =
            ' False.
            e.Cancel = True
        End Try
    End Sub
    Event Install_Finish(ByVal Successful As Boolean)
    Private Sub Install_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Install_BW.RunWorkerCompleted
        RaiseEvent Install_Finish(Not e.Cancelled)
    End Sub

    ''' <summary>
    ''' Returns the whole text of Version.txt unchanged, including any trailing newline, or "N/A"
    ''' when the file is absent.
    ''' </summary>
    Public Function Version() As String
        If IO.File.Exists(ProgData & "Version.txt") Then
            Return My.Computer.FileSystem.ReadAllText(ProgData & "Version.txt")
        Else
            Return "N/A"
        End If
    End Function

    ''' <summary>
    ''' A late-bound WScript.Shell COM object writes &lt;ShortCutPath&gt;\&lt;ShortCutname&gt;.lnk.
    ''' The icon is resource IconNum inside the target file, for example "&lt;target&gt;.exe,0".
    ''' </summary>
    Public Sub Create_ShortCut(ByVal TargetPath As String, ByVal ShortCutPath As String, ByVal ShortCutname As String, ByVal WorkPath As String, ByVal Window_Style As Integer, ByVal IconNum As Integer)
        Dim WshShell As Object
        WshShell = CreateObject("WScript.Shell")
        Dim MyShortcut As Object
        MyShortcut = WshShell.CreateShortcut(ShortCutPath + "\" + ShortCutname + ".lnk")
        MyShortcut.TargetPath = TargetPath
        MyShortcut.WorkingDirectory = WorkPath
        MyShortcut.WindowStyle = Window_Style
        MyShortcut.IconLocation = TargetPath & "," & IconNum
        MyShortcut.Save()
    End Sub

    Private Function GetParentDir(ByVal Loc As String) As String
        Return My.Computer.FileSystem.GetParentPath(Loc)
    End Function


    ''' <summary>
    ''' When Script is True the home folder is kept but the shortcuts are still removed; the busy
    ''' rules are the same as Install_Async.
    ''' </summary>
    Public Function Uninstall_Async(Optional Script As Boolean = False) As Boolean
        If Not Uninstall_BW.IsBusy Then
            If Not Install_BW.IsBusy Then
                Uninstall_BW.RunWorkerAsync(Script)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Sub Uninstall_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Uninstall_BW.DoWork
        Dim Script As Boolean

        Try
            ' The Boolean passed to RunWorkerAsync comes back as Object and is converted
            ' implicitly.
            Script = e.Argument
            If Not Script Then

                If IO.Directory.Exists(HomeDir) Then My.Computer.FileSystem.DeleteDirectory(HomeDir, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)

            End If

            ' Each shortcut is deleted only if it exists, so a missing one does not fail the
            ' uninstall.
            If (IO.File.Exists(My.Computer.FileSystem.SpecialDirectories.Programs & "\AlveRix\" + Prog_Name + ".lnk")) Then
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.SpecialDirectories.Programs & "\AlveRix\" + Prog_Name + ".lnk")
            End If

            If (IO.File.Exists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\" + Prog_Name + ".lnk")) Then
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.SpecialDirectories.Desktop & "\" + Prog_Name + ".lnk")
            End If

            ' ThrowIfDirectoryNonEmpty removes the shared AlveRix folder only when nothing else is
            ' left in it, and the exception for a non-empty or missing folder is swallowed.
            Try 'In case there a file still there
                My.Computer.FileSystem.DeleteDirectory(AppData & "AlveRix\", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch
            End Try

            Try 'In case there a file still there
                My.Computer.FileSystem.DeleteDirectory(My.Computer.FileSystem.SpecialDirectories.Programs & "\AlveRix\", Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch
            End Try
            ' Reached only when every earlier step succeeded; handlers get True to signal removal.
            RaiseEvent CustomSettings(True)

        Catch ex As Exception
            MsgBox("Uninstall Failed.")
            MsgBox(ex.ToString)
            e.Cancel = True
        End Try
    End Sub
    Event UnInstall_Finish(ByVal Successful As Boolean)
    Private Sub Uninstall_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Uninstall_BW.RunWorkerCompleted
        RaiseEvent UnInstall_Finish(Not e.Cancelled)
    End Sub

    Enum LocationOf
        ProgData = 0
        AppData = 1
        UserData = 2
    End Enum

    ''' <summary>
    ''' Returns "" for a value outside the enum; every returned path ends in a backslash.
    ''' </summary>
    Public Function GetLoc(ByVal Itm As LocationOf) As String
        If Itm = LocationOf.AppData Then
            Return AppData
        ElseIf Itm = LocationOf.ProgData Then
            Return ProgData
        ElseIf Itm = LocationOf.UserData Then
            Return UserData
        End If
        Return ""
    End Function
End Class
