Imports System.Runtime.InteropServices.Marshal

Public Class Data_Compiler
    Private Data() As Byte = {}
    ''' <summary>
    ''' Each row holds one block's length as the 8 bytes BitConverter gives for a ULong, in the
    ''' platform's byte order.
    ''' </summary>
    Private Index(999, 7) As Byte
    ''' <summary>
    ''' Number of blocks in use and also the next free row of Index; Compile stores it as 2 bytes.
    ''' </summary>
    Private IndexCount As Short = 0

    Public Sub AddData(ByVal InData() As Byte)
        ' When the index is full the block is dropped after the message box, and the caller gets
        ' no error back.
        If IndexCount = 1000 Then MsgBox("Array Full!") : Exit Sub
        Dim LowerBound As Long = Data.Length
        Array.Resize(Data, Data.Length + InData.Length)
        Array.Copy(InData, 0L, Data, LowerBound, InData.Length)
        ' The length goes in the row matching the block's position, which keeps row order and data
        ' order aligned.
        SetIndex(IndexCount, InData.Length)
        IndexCount += 1
    End Sub

    Private Sub SetIndex(ByVal IndexNum As Integer, ByVal Num As ULong)
        Dim TempByteArr() As Byte = BitConverter.GetBytes(Num)
        For i As Integer = 0 To 7
            Index(IndexNum, i) = TempByteArr(i)
        Next
    End Sub

    Private Function GetIndex(ByVal IndexNum As Integer) As ULong
        Dim TempByteArr(7) As Byte
        For i As Integer = 0 To 7
            TempByteArr(i) = Index(IndexNum, i)
        Next
        ' The stored bytes are read back as a signed Int64 and widened to the ULong return.
        Return BitConverter.ToInt64(TempByteArr, 0)
    End Function

    Private Function GetIndex_Bytes(ByVal IndexNum As Integer) As Byte()
        Dim TempByteArr(7) As Byte
        For i As Integer = 0 To 7
            TempByteArr(i) = Index(IndexNum, i)
        Next
        Return TempByteArr
    End Function

    Public Function Compile() As Byte()
        ' The header starts as the 2 bytes of the Short count, and resizing keeps them and adds 8
        ' bytes per block; for example, 3 blocks give a 26-byte header with lengths at offsets 2,
        ' 10 and 18.
        Dim TempByteArr() As Byte = BitConverter.GetBytes(IndexCount)
        Array.Resize(TempByteArr, 2 + 8 * IndexCount)
        Dim Num As Long = 2
        For i As Short = 0 To IndexCount - 1
            Array.Copy(GetIndex_Bytes(i), 0L, TempByteArr, Num, 8)
            Num += 8
        Next
        Dim TempByteArr_2(TempByteArr.Length + Data.Length - 1) As Byte
        Array.Copy(TempByteArr, TempByteArr_2, TempByteArr.Length)
        Array.Copy(Data, 0, TempByteArr_2, TempByteArr.Length, Data.Length)
        Return TempByteArr_2
    End Function

    Public Function TotalLength() As Long
        Dim Length As Long = 0
        For i As Integer = 0 To IndexCount - 1
            Length += GetIndex(i)
        Next
        Return Length
    End Function

    Public Function RunningLength(ByVal IndexNum As Integer) As Long
        Dim Length As Long = 0
        ' Sums the lengths of blocks 0 through IndexNum inclusive, which is the offset just past
        ' that block; lengths 5, 3, 7 give 5 for index 0 and 8 for index 1.
        If IndexNum = 0 Then
            Return GetIndex(0)
        Else
            For i As Integer = 0 To IndexNum
                Length += GetIndex(i)
            Next
            Return Length
        End If
    End Function

    Public Function GetData(ByVal IndexNum As Integer) As Byte()
        ' A block starts at the running length of the block before it. For index 0 this asks for
        ' -1, where the loop runs no times and 0 is returned. With lengths 5, 3, 7, block 2 starts
        ' at offset 8 and is 7 bytes long.
        Dim Offset As Integer = RunningLength(IndexNum - 1)
        Dim Length As Long = GetIndex(IndexNum)
        Dim TempByteArr(Length - 1) As Byte
        Array.Copy(Data, Offset, TempByteArr, 0L, Length)
        Return TempByteArr
    End Function

    Public Function GetLength() As Short
        Return IndexCount
    End Function

    Public Sub Decompile(ByVal InData() As Byte)
        ' Old state is cleared first so that rows beyond the new count hold no stale lengths.
        Array.Clear(Index, 0, Index.Length)
        Array.Resize(Data, 0)
        IndexCount = BitConverter.ToInt16(InData, 0)
        Dim TempInt As Integer = 0
        ' Reads one 8-byte length per block, starting after the 2-byte count; with a count of 0
        ' the upper bound is -6 and nothing is read.
        For i As Integer = 2 To 2 + 8 * (IndexCount - 1) Step 8
            SetIndex(TempInt, BitConverter.ToInt64(InData, i))
            TempInt += 1
        Next
        ' The size of Data comes from the lengths just loaded, and the blocks begin right after
        ' the header at 2 + 8 * count.
        Array.Resize(Data, TotalLength())
        Array.Copy(InData, 2 + 8 * IndexCount, Data, 0, Data.Length)
    End Sub

End Class
