Imports Image_Steganography

Public Class PackingTests

    <Fact>
    Public Sub Data_Compiler_Packs_Arrays_And_Reads_Them_Back()
        ' The empty middle array checks that a zero-length entry survives, and 3 + 0 + 7 gives the
        ' TotalLength of 10 asserted below.
        Dim Arrays()() As Byte = {New Byte() {1, 2, 3}, New Byte() {}, New Byte() {0, 255, 7, 9, 10, 0, 42}}
        Dim Packer As New Data_Compiler
        For Each Arr In Arrays
            Packer.AddData(Arr)
        Next
        Dim Reader As New Data_Compiler
        ' A second, fresh instance reads the packed bytes, so the results cannot come from the
        ' packer's own state.
        Reader.Decompile(Packer.Compile())
        Assert.Equal(3, Reader.GetLength())
        Assert.Equal(10L, Reader.TotalLength())
        For i = 0 To 2
            Assert.Equal(Arrays(i), Reader.GetData(i))
        Next
    End Sub

    <Fact>
    Public Sub Data_Compiler_Says_Array_Full_At_The_1001st_Array_And_Adds_Nothing()
        Dim Packer As New Data_Compiler
        For i = 1 To 1000
            Packer.AddData(New Byte() {1})
        Next
        ' The 1001st AddData is expected to show a blocking message box titled ImageSteganography,
        ' so space is pressed on it from another task.
        Dim Answering = Task.Run(Sub() Ui.AnswerEach("ImageSteganography", {"space"}))
        Packer.AddData(New Byte() {2})
        Answering.Wait()
        ' Count and byte total both stay at 1000, so the refused array was not added.
        Assert.Equal(1000, Packer.GetLength())
        Assert.Equal(1000L, Packer.TotalLength())
    End Sub

    <Fact>
    Public Sub Dir_Compiler_Packs_A_Folder_To_A_File_And_Unpacks_The_Same_Tree()
        Dim Root = Temp.NewFolder()
        Dim Source = Root & "source\"
        ' A non-ASCII folder name, an empty file and bytes including 0 and 255 check that names
        ' and contents come back unchanged.
        Directory.CreateDirectory(Source & "süb")
        File.WriteAllText(Source & "a.txt", "hello")
        File.WriteAllBytes(Source & "empty.bin", New Byte() {})
        Dim Binary As Byte() = {0, 1, 0, 255, 0, 62, 0}
        File.WriteAllBytes(Source & "süb\b.bin", Binary)

        Dim Packer As New Dir_Compiler
        Packer.CompileDirData(Source, Root & "packed.dat")
        Directory.CreateDirectory(Root & "out")
        Call New Dir_Compiler().Unpack(Root & "packed.dat", Root & "out\")

        Assert.Equal("hello", File.ReadAllText(Root & "out\a.txt"))
        Assert.Empty(File.ReadAllBytes(Root & "out\empty.bin"))
        Assert.Equal(Binary, File.ReadAllBytes(Root & "out\süb\b.bin"))
        ' Exactly three files means unpacking creates nothing beyond the packed ones.
        Assert.Equal(3, Directory.GetFiles(Root & "out", "*", SearchOption.AllDirectories).Length)
    End Sub
End Class
