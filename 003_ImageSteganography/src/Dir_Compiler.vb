Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Turns a directory tree into nested Data_Compiler packages and writes them back to disk. Each
''' entry is a 3-byte tag, DAT for a file or DIR for a subdirectory, then its name in UTF-8, a
''' '&gt;' and the contents; a subdirectory's contents are themselves a package built by the same
''' recursion. Unpacking reverses this: DirCheck strips and reads the tag, GetName strips and
''' returns the name, and the remaining bytes are written as a file or unpacked into a new folder.
''' Both helpers replace the caller's array through ByRef, so they must run in that order on each
''' entry.
''' </summary>
Public Class Dir_Compiler

    Dim Top_DC As New Data_Compiler

    Public Sub CompileDirData(ByVal Loc As String, ByVal OutFile As String)
        ' Passing False to WriteAllBytes overwrites any existing OutFile.
        My.Computer.FileSystem.WriteAllBytes(OutFile, CompileDirData(Loc), False)
    End Sub

    ''' <summary>
    ''' Files come first, then subdirectories, each one a block of a new package; the root folder
    ''' gets no entry of its own, so its name is not stored.
    ''' </summary>
    Public Function CompileDirData(ByVal Loc As String) As Byte()
        Dim DC As New Data_Compiler
        For Each i As String In My.Computer.FileSystem.GetFiles(Loc, SearchOption.SearchTopLevelOnly)
            Dim InFile() As Byte = My.Computer.FileSystem.ReadAllBytes(i)
            Dim TempText As String = "DAT" & My.Computer.FileSystem.GetName(i) & ">"
            DC.AddData(AddMetaData(TempText, InFile))
        Next
        For Each i As String In My.Computer.FileSystem.GetDirectories(Loc, SearchOption.SearchTopLevelOnly)
            ' Each subdirectory becomes a whole package of its own, nested as the content of a DIR
            ' entry.
            Dim InData() As Byte = CompileDirData(i & "\")
            Dim TempText As String = "DIR" & My.Computer.FileSystem.GetName(i) & ">"
            DC.AddData(AddMetaData(TempText, InData))
        Next
        Return DC.Compile
    End Function

    Private Function AddMetaData(ByVal Text As String, ByVal InData() As Byte) As Byte()
        ' For example, a file a.txt holding bytes 1 2 becomes the UTF-8 bytes of DATa.txt>
        ' followed by 1 2.
        Dim TempByteArr_2() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
        Dim TempByteArr(TempByteArr_2.Length + InData.Length - 1) As Byte
        Array.Copy(TempByteArr_2, TempByteArr, TempByteArr_2.Length)
        Array.Copy(InData, 0, TempByteArr, TempByteArr_2.Length, InData.Length)
        Return TempByteArr
    End Function

    Public Sub Unpack(ByVal InFile As String, ByVal OutputLoc As String)
        Unpack(My.Computer.FileSystem.ReadAllBytes(InFile), OutputLoc)
    End Sub

    ''' <summary>
    ''' Top-level entries go straight into OutputLoc, which is joined to names without a separator
    ''' and so needs its own trailing backslash.
    ''' </summary>
    Public Sub Unpack(ByVal Data() As Byte, ByVal OutputLoc As String)
        Top_DC.Decompile(Data)
        For i As Integer = 0 To Top_DC.GetLength - 1
            Dim TempByteArr() As Byte = Top_DC.GetData(i)
            ' DirCheck has already removed the tag and GetName below removes the name, so only the
            ' file's contents are written.
            If DirCheck(TempByteArr) Then
                DecompileDirData(TempByteArr, OutputLoc)
            Else
                Dim TempString As String = GetName(TempByteArr)
                My.Computer.FileSystem.WriteAllBytes(InsideOf(OutputLoc, TempString), TempByteArr, False)
            End If
        Next
    End Sub

    Private Sub DecompileDirData(ByVal InData() As Byte, ByVal Loc As String)
        Dim DC As New Data_Compiler
        Dim TempString As String = GetName(InData)
        ' The folder is created before its entries are written, and the trailing backslash lets
        ' child names be joined directly.
        Loc = InsideOf(Loc, TempString) & "\"
        My.Computer.FileSystem.CreateDirectory(Loc)
        DC.Decompile(InData)
        For i As Integer = 0 To DC.GetLength - 1
            Dim ByteArr() As Byte = DC.GetData(i)
            If DirCheck(ByteArr) Then
                DecompileDirData(ByteArr, Loc)
            Else
                Dim TempString2 As String = GetName(ByteArr)
                My.Computer.FileSystem.WriteAllBytes(InsideOf(Loc, TempString2), ByteArr, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first '&gt;' ends the name, so the name is decoded from the bytes before it and InData
    ''' is replaced by the bytes after it; for example, a.txt&gt;12 returns a.txt and leaves 12.
    ''' </summary>
    Private Function GetName(ByRef InData() As Byte) As String
        Dim TempByteArr() As Byte
        Dim TempLong As Long = 0
        For i As Integer = 0 To &HFF Or InData.Length - 1
            If InData(i) = Asc(">") Then
                ' TempLong is the position just past the '>', so the name is TempLong - 1 bytes
                ' long.
                TempLong = i + 1
                Exit For
            End If
        Next
        Dim TempByteArr2(TempLong - 2) As Byte
        Array.Copy(InData, TempByteArr2, TempLong - 1)
        GetName = New String(System.Text.Encoding.UTF8.GetChars(TempByteArr2))
        ReDim TempByteArr(InData.Length - TempLong - 1)
        Array.Copy(InData, TempLong, TempByteArr, 0L, InData.Length - TempLong)
        InData = TempByteArr
    End Function

    ' Names come from the package; one that leads out of Loc, such as "..\x", is refused.
    Private Function InsideOf(ByVal Loc As String, ByVal Name As String) As String
        If Not IO.Path.GetFullPath(Loc & Name).StartsWith(IO.Path.GetFullPath(Loc), StringComparison.Ordinal) Then Throw New ApplicationException("Invalid name in package: " & Name)
        Return Loc & Name
    End Function

    ''' <summary>
    ''' Reads the first 3 bytes as ASCII and replaces InData with everything after them, whatever
    ''' the tag is; only DIR counts as a directory, and any other tag is handled as a file.
    ''' </summary>
    Private Function DirCheck(ByRef InData() As Byte) As Boolean
        Dim TempString As String = New String(System.Text.Encoding.ASCII.GetChars(InData, 0, 3))
        Dim TempByteArr(InData.Length - 4) As Byte
        Array.Copy(InData, 3, TempByteArr, 0, TempByteArr.Length)
        InData = TempByteArr
        If TempString = "DIR" Then DirCheck = True Else DirCheck = False
    End Function

End Class
