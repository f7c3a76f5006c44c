Imports Image_Steganography

Public Class UpdaterTests

    ''' <summary>Packs Root\package with Dir_Compiler into Root\served, writes the version file that
    ''' names it, serves Root\served on localhost with Python's own http.server, runs Check with the
    ''' version file's URL and stops the server.</summary>
    Friend Shared Sub Publish(ByVal Root As String, ByVal Version As String, ByVal Check As Action(Of String))
        Directory.CreateDirectory(Root & "served")
        Call New Dir_Compiler().CompileDirData(Root & "package\", Root & "served\package.dat")
        ' Binding port 0 lets the system choose a free port. The listener is stopped at once so
        ' that the Python server can bind it.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Dim Address = "http://localhost:" & Port & "/"
        ' The version file holds two LF-ended lines: the version, then the URL of the package.
        File.WriteAllText(Root & "served\version.txt", Version & vbLf & Address & "package.dat" & vbLf)
        Dim Server = Process.Start("/usr/bin/python3", "-m http.server " & Port & " --bind 127.0.0.1 --directory " & Root & "served")
        Try
            Dim Watch = Stopwatch.StartNew()
            ' For up to ten seconds, a connection is tried every 100 ms to learn when the server
            ' accepts. Check runs after the first success or once the time runs out.
            While Watch.Elapsed.TotalSeconds < 10
                Try
                    Call New Net.Sockets.TcpClient("127.0.0.1", Port).Close()
                    Exit While
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            End While
            Check(Address & "version.txt")
        Finally
            ' The server is killed in Finally, even when Check throws, so no process keeps the
            ' port after the test.
            Server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub The_Same_Version_Says_It_Is_The_Latest_And_Downloads_Nothing_More()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "package")
        Publish(Root, "1.0", Sub(VersionFile)
            ' Both sides are at 1.0, so one box is answered and a second of waiting lets any
            ' download finish. Afterwards, only the version file, saved as Ver.txt, should be in
            ' Download.
            Call New Updater().Start(Root & "work\", "Demo", VersionFile, "1.0")
            Ui.AnswerEach("ImageSteganography", {"space"})
            Threading.Thread.Sleep(1000)
        End Sub)
        Assert.Equal({"Ver.txt"}, Directory.GetFiles(Root & "work\Download").Select(Function(F) Path.GetFileName(F)))
    End Sub

    <Fact>
    Public Sub A_Package_Without_The_Setup_File_Is_Unpacked_And_Said_So()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "package")
        File.WriteAllText(Root & "package\readme.txt", "no setup here")
        Publish(Root, "10", Sub(VersionFile)
            ' Version 10 is newer than 9, so the download is offered. The package holds only
            ' readme.txt, which must then appear in Unpack.
            Call New Updater().Start(Root & "work\", "Demo", VersionFile, "9")
            ' Yes to the download, then OK to "Can't find the Setup file".
            Ui.AnswerEach("ImageSteganography", {"space", "space"})
        End Sub)
        Assert.Equal("no setup here", File.ReadAllText(Root & "work\Unpack\readme.txt"))
    End Sub

    <Fact>
    Public Sub A_Version_File_That_Cannot_Be_Downloaded_Is_Said_So()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "package")
        Publish(Root, "2.0", Sub(VersionFile)
            ' Appending .missing points at a file the server does not have, so after the one box
            ' is answered Download must stay empty.
            Call New Updater().Start(Root & "work\", "Demo", VersionFile & ".missing", "1.0")
            Ui.AnswerEach("ImageSteganography", {"space"})
        End Sub)
        Assert.Empty(Directory.GetFiles(Root & "work\Download"))
    End Sub
End Class

''' <summary>Updater.Start ends the program that it runs in (Application.Exit), and with it this
''' process's message loop: this class runs last.</summary>
Public Class UpdaterExitTests

    <Fact>
    Public Sub A_Newer_Version_Is_Downloaded_Unpacked_And_Its_Setup_Started_With_UPDT()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "package")
        ' FakeSetup.exe, copied under the name "Demo Setup.exe" to match the program name Demo,
        ' writes its arguments to the file named by FAKE_SETUP_ARGS. This shows how the updater
        ' started it.
        File.Copy(AppDomain.CurrentDomain.BaseDirectory & "FakeSetup.exe", Root & "package\Demo Setup.exe")
        Environment.SetEnvironmentVariable("FAKE_SETUP_ARGS", Root & "args.txt")
        UpdaterTests.Publish(Root, "2.0", Sub(VersionFile)
            Call New Updater().Start(Root & "work\", "Demo", VersionFile, "1.0")
            Ui.AnswerEach("ImageSteganography", {"space"})
            ' The setup runs as a separate process, so WaitFor holds until it has written a
            ' non-empty argument file.
            Ui.WaitFor(Function() File.Exists(Root & "args.txt") AndAlso File.ReadAllText(Root & "args.txt") <> "")
        End Sub)
        Assert.Equal("UPDT", File.ReadAllText(Root & "args.txt"))
        Assert.Equal(File.ReadAllBytes(Root & "package\Demo Setup.exe"), File.ReadAllBytes(Root & "work\Unpack\Demo Setup.exe"))
        ' The downloaded DATA.tmp must match the served package byte for byte, just as the
        ' unpacked setup must match the one that was packed.
        Assert.Equal(File.ReadAllBytes(Root & "served\package.dat"), File.ReadAllBytes(Root & "work\Download\DATA.tmp"))
    End Sub
End Class
