' Windows, message boxes and the fresh HOME are shared by all tests: run them one at a time.
<Assembly: Xunit.v3.Parallelization(Mode:=Xunit.Sdk.ParallelMode.None)>

''' <summary>Fresh folders for one test each, under the system's temporary folder.</summary>
Module Temp
    Function NewFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "\"
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
