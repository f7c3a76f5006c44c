''' <summary>Writes its arguments to the file that FAKE_SETUP_ARGS names.</summary>
Module FakeSetup
    Sub Main(ByVal Args As String())
        IO.File.WriteAllText(Environment.GetEnvironmentVariable("FAKE_SETUP_ARGS"), String.Join(" ", Args))
    End Sub
End Module
