Imports Uninstall_Image_Steganography

''' <summary>Run with HOME set to a fresh folder (tests/run); Desktop and Programs are made as a user has them.</summary>
Public Class SetupTests
    ''' <summary>
    ''' HOME is read once, and the paths below are joined to it with forward slashes.
    ''' </summary>
    Private Shared ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME") & "/"
    Private Shared ReadOnly Desktop As String = Home & "Desktop/"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test first makes sure the Desktop and
    ''' applications folders exist.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Desktop)
        Directory.CreateDirectory(Home & ".local/share/applications")
    End Sub

    <Fact>
    Public Sub Install_Copies_ProgData_Makes_The_Shortcuts_And_Uninstall_Script_Keeps_The_Home_Folder()
        ' The installer is expected to copy from a ProgData folder beside the running assembly.
        ' Version() later reads back the text written to Version.txt.
        Dim Beside = AppDomain.CurrentDomain.BaseDirectory & "ProgData/"
        Directory.CreateDirectory(Beside)
        File.WriteAllText(Beside & "Image Steganography.exe", "program")
        File.WriteAllText(Beside & "Uninstall Image Steganography.exe", "uninstaller")
        File.WriteAllText(Beside & "Version.txt", "3.1.4")

        Dim Installer As New Setup("Image Steganography")
        Dim Results As New List(Of Boolean)
        AddHandler Installer.Install_Finish, Sub(Successful) Results.Add(Successful)
        ' Install_Async returns True when the install starts, and the outcome arrives later
        ' through Install_Finish, which WaitFor lets run by pumping messages.
        Assert.True(Installer.Install_Async())
        Ui.WaitFor(Function() Results.Count > 0)
        Assert.Equal({True}, Results)

        Dim ProgData = Installer.GetLoc(Setup.LocationOf.ProgData)
        Assert.Equal("uninstaller", File.ReadAllText(ProgData & "Uninstall Image Steganography.exe"))
        Assert.Equal("3.1.4", Installer.Version())
        Dim StartMenu = Installer.GetLoc(Setup.LocationOf.UserData) & "Start Menu\Programs\AlveRix\"
        For Each Shortcut In {Desktop & "Image Steganography.lnk", StartMenu & "Image Steganography.lnk"}
            ' Shortcuts are saved as key=value lines, so the TargetPath line is matched whole, up
            ' to its LF.
            Assert.Contains("TargetPath=" & ProgData & "Image Steganography.exe" & vbLf, File.ReadAllText(Shortcut))
        Next
        Assert.Contains("TargetPath=" & ProgData & "Uninstall Image Steganography.exe" & vbLf, File.ReadAllText(StartMenu & "Uninstall\Uninstall Image Steganography.lnk"))

        Dim Uninstalled As New List(Of Boolean)
        AddHandler Installer.UnInstall_Finish, Sub(Successful) Uninstalled.Add(Successful)
        ' Uninstall_Async(True) is expected to remove the desktop shortcut and, as the last check
        ' shows, leave the program file in ProgData.
        Assert.True(Installer.Uninstall_Async(True))
        Ui.WaitFor(Function() Uninstalled.Count > 0)
        Assert.False(File.Exists(Desktop & "Image Steganography.lnk"))
        Assert.True(File.Exists(ProgData & "Image Steganography.exe"))
    End Sub

    <Theory>
    <InlineData("space|space", True)>
    <InlineData("Tab space", False)>
    Public Sub The_Uninstaller_Stops_The_Program_And_Removes_Home_Folder_And_Shortcut_Only_Once_Confirmed(ByVal Answers As String, ByVal Confirmed As Boolean)
        Dim HomeDir = Home & ".config/AlveRix/Image Steganography/"
        Directory.CreateDirectory(HomeDir & "ProgData")
        File.WriteAllText(Desktop & "Image Steganography.lnk", "shortcut")
        Dim Native = Temp.NewFolder() & "Image Steganography"
        ' A copy of sleep under the program's name gives the uninstaller a running process of that
        ' name. With 300 seconds it is still alive when the uninstaller looks.
        File.Copy("/bin/sleep", Native)
        Dim Running = Process.Start(Native, "300")

        Dim Uninstaller = Process.Start("mono", """" & AppDomain.CurrentDomain.BaseDirectory & "Uninstall Image Steganography.exe""")
        ' "space|space" presses space on two boxes in turn and confirms. "Tab space" moves focus
        ' before pressing on one box and declines.
        Ui.AnswerEach("Uninstall Image Steganography", Answers.Split("|"c))

        Assert.True(Uninstaller.WaitForExit(10000))
        ' Stopped, home folder gone, shortcut gone.
        Assert.Equal({Confirmed, Confirmed, Confirmed}, {Running.HasExited, Not Directory.Exists(HomeDir), Not File.Exists(Desktop & "Image Steganography.lnk")})
        ' When declined, the sleeping process is still alive and is ended here so it does not
        ' outlast the test.
        If Not Confirmed Then Running.Kill()
    End Sub
End Class
