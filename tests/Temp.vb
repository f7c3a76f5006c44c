' Windows, message boxes and the fresh HOME are shared by all tests: run them one at a time.
<Assembly: Xunit.v3.Parallelization(Mode:=Xunit.Sdk.ParallelMode.None)>
<Assembly: TestCollectionOrderer(GetType(UpdaterLast))>

''' <summary>Fresh folders for one test each, under the system's temporary folder.</summary>
Module Temp
    Function NewFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module

''' <summary>Runs UpdaterExitTests after all the others.</summary>
Public Class UpdaterLast
    Implements Xunit.v3.ITestCollectionOrderer
    Public Function OrderTestCollections(Of TTestCollection As Xunit.Sdk.ITestCollection)(ByVal TestCollections As IReadOnlyCollection(Of TTestCollection)) As IReadOnlyCollection(Of TTestCollection) Implements Xunit.v3.ITestCollectionOrderer.OrderTestCollections
        Return TestCollections.OrderBy(Function(C) C.TestCollectionDisplayName.Contains("UpdaterExitTests")).ToList()
    End Function
End Class
