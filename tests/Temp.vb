''' <summary>Fresh folders for one test each, under the system's temporary folder.</summary>
Module Temp
    Function NewFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "\"
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
