Imports Image_Steganography

Public Class UpdaterTests

    ''' <summary>Serves the folder over HTTP on localhost with Python's own http.server.</summary>
    Friend Shared Function Serve(ByVal Folder As String, ByRef Port As Integer) As Process
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Serve = Process.Start("/usr/bin/python3", "-m http.server " & Port & " --bind 127.0.0.1 --directory " & Folder)
        Dim Watch = Stopwatch.StartNew()
        While Watch.Elapsed.TotalSeconds < 10
            Try
                Call New Net.Sockets.TcpClient("127.0.0.1", Port).Close()
                Exit While
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        End While
    End Function

    <Fact>
    Public Sub The_Same_Version_Says_It_Is_The_Latest_And_Downloads_Nothing_More()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "served")
        File.WriteAllText(Root & "served\package.dat", "never fetched")
        Dim Port As Integer
        Dim Server = Serve(Root & "served", Port)
        Try
            File.WriteAllText(Root & "served\version.txt", "1.0" & vbLf & "http://localhost:" & Port & "/package.dat" & vbLf)
            Dim Answered = Ui.Answer("ImageSteganography", "space")
            Call New Updater().Start(Root & "work\", "Demo", "http://localhost:" & Port & "/version.txt", "1.0")
            Ui.WaitFor(Function() Answered.HasExited)
            Threading.Thread.Sleep(1000)
            Assert.Equal({"Ver.txt"}, Directory.GetFiles(Root & "work\Download").Select(Function(F) Path.GetFileName(F)))
        Finally
            Server.Kill()
        End Try
    End Sub
End Class

''' <summary>Updater.Start ends the program that it runs in (Application.Exit), and with it this
''' process's message loop: this class runs last.</summary>
Public Class UpdaterExitTests

    <Fact>
    Public Sub A_Newer_Version_Is_Downloaded_Unpacked_And_Its_Setup_Started_With_UPDT()
        Dim Root = Temp.NewFolder()
        Directory.CreateDirectory(Root & "package")
        Directory.CreateDirectory(Root & "served")
        File.Copy(AppDomain.CurrentDomain.BaseDirectory & "FakeSetup.exe", Root & "package\Demo Setup.exe")
        Call New Dir_Compiler().CompileDirData(Root & "package\", Root & "served\package.dat")
        Dim Port As Integer
        Dim Server = UpdaterTests.Serve(Root & "served", Port)
        Try
            File.WriteAllText(Root & "served\version.txt", "2.0" & vbLf & "http://localhost:" & Port & "/package.dat" & vbLf)
            Environment.SetEnvironmentVariable("FAKE_SETUP_ARGS", Root & "args.txt")
            Ui.Answer("ImageSteganography", "space")
            Call New Updater().Start(Root & "work\", "Demo", "http://localhost:" & Port & "/version.txt", "1.0")
            Ui.WaitFor(Function() File.Exists(Root & "args.txt") AndAlso File.ReadAllText(Root & "args.txt") <> "")
            Assert.Equal("UPDT", File.ReadAllText(Root & "args.txt"))
            Assert.Equal(File.ReadAllBytes(Root & "package\Demo Setup.exe"), File.ReadAllBytes(Root & "work\Unpack\Demo Setup.exe"))
            Assert.Equal(File.ReadAllBytes(Root & "served\package.dat"), File.ReadAllBytes(Root & "work\Download\DATA.tmp"))
        Finally
            Server.Kill()
        End Try
    End Sub
End Class
