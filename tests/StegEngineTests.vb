Imports Image_Steganography

Public Class StegEngineTests

    Private Shared Function Picture(ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Picture = New Bitmap(Width, Height)
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                ' Colours vary with both x and y, so the engine works on an image whose
                ' neighbouring pixels differ.
                Picture.SetPixel(x, y, Color.FromArgb((x * 53 + y * 7) Mod 256, (y * 31) Mod 256, (x * 11 + y * 97) Mod 256))
            Next
        Next
    End Function

    Private Shared Function Letters(ByVal Count As Integer) As Byte()
        Dim Bytes(Count - 1) As Byte
        For i = 0 To Count - 1
            ' Capital letters A to Z repeat, so the data holds no zero byte unless a test puts one
            ' in.
            Bytes(i) = CByte(65 + i Mod 26)
        Next
        Return Bytes
    End Function

    ''' <summary>Saves the image as PNG and loads it back, as a user's file would be.</summary>
    Private Shared Function ThroughPng(ByVal Image As Bitmap) As Bitmap
        Dim Stream As New MemoryStream
        ' PNG is lossless, so the round trip keeps every pixel value the engine set.
        Image.Save(Stream, Imaging.ImageFormat.Png)
        Stream.Position = 0
        Return New Bitmap(Stream)
    End Function

    <Fact>
    Public Sub Difference_Hides_Data_And_Reveals_It_Given_The_Original()
        Dim Engine As New Steg_Engine
        Dim Original = Picture(12, 10)
        Dim Data = Letters(100)
        ' Difference decoding needs the unmodified original beside the encoded image, and the
        ' encoded image keeps the original's size.
        Dim Encoded = ThroughPng(Engine.Encode(Data, Original, Steg_Engine.Steg_Type.Difference))
        Assert.Equal(Original.Size, Encoded.Size)
        Assert.Equal(Data, Engine.Decode(Original, Steg_Engine.Steg_Type.Difference, Encoded))
    End Sub

    <Fact>
    Public Sub Difference_Reports_An_Error_When_The_Data_Is_Larger_Than_The_Image()
        Dim Engine As New Steg_Engine
        Dim Errors As New List(Of Exception)
        AddHandler Engine.Report_Error, Sub(Ex) Errors.Add(Ex)
        ' 121 bytes, one more than the 120 pixels of a 12 by 10 image, are expected to be refused:
        ' Encode returns Nothing and raises Report_Error once instead of throwing.
        Assert.Null(Engine.Encode(Letters(121), Picture(12, 10), Steg_Engine.Steg_Type.Difference))
        Assert.Single(Errors)
    End Sub

    <Theory>
    <InlineData(20, -1)>
    <InlineData(150, 99)>
    Public Sub Enlarge_Doubles_The_Image_And_Reveals_The_Data_From_It_Alone(ByVal Count As Integer, ByVal ZeroAt As Integer)
        Dim Engine As New Steg_Engine
        Dim Data = Letters(Count)
        ' With ZeroAt 99, the 150 letters hold a zero byte inside them that must also come back.
        ' With -1, the 20 letters stay as they are.
        If ZeroAt >= 0 Then Data(ZeroAt) = 0
        Dim Enlarged = ThroughPng(Engine.Encode(Data, Picture(10, 10), Steg_Engine.Steg_Type.Enlarge))
        ' A 10 by 10 image comes back as 20 by 20, and the data is revealed from that image
        ' without the original.
        Assert.Equal(New Size(20, 20), Enlarged.Size)
        Assert.Equal(Data, Engine.Decode(Enlarged, Steg_Engine.Steg_Type.Enlarge))
    End Sub

    <Fact>
    Public Sub Background_Coding_Raises_Its_Finished_Events_With_The_Results()
        Dim Engine As New Steg_Engine
        Dim Original = Picture(12, 10)
        Dim Data = Letters(100)
        Dim Encoded As Bitmap = Nothing, Decoded As Byte() = Nothing
        AddHandler Engine.Encode_Async_Finished, Sub(Image) Encoded = Image
        AddHandler Engine.Decode_Async_Finished, Sub(Bytes) Decoded = Bytes

        ' The finished events deliver the results, and WaitFor pumps messages so they can be
        ' raised.
        Engine.Encode_Async(Data, Original, Steg_Engine.Steg_Type.Enlarge)
        Ui.WaitFor(Function() Encoded IsNot Nothing)
        ' Enlarge doubles each side, so the 12 by 10 picture becomes 24 by 20.
        Assert.Equal(New Size(24, 20), Encoded.Size)
        Engine.Decode_Async(ThroughPng(Encoded), Steg_Engine.Steg_Type.Enlarge)
        Ui.WaitFor(Function() Decoded IsNot Nothing)
        Assert.Equal(Data, Decoded)
    End Sub

    <Fact>
    Public Sub Background_Coding_Refuses_A_Second_Call_Finishes_Nothing_After_CancelAsync_And_Reports_Progress()
        Dim Engine As New Steg_Engine
        Dim Progress As New List(Of Double), Finished As Boolean = False, Errors As New List(Of Exception)
        AddHandler Engine.Report_Progress, Sub(Percent) Progress.Add(Percent)
        AddHandler Engine.Encode_Async_Finished, Sub(Image) Finished = True
        AddHandler Engine.Report_Error, Sub(Ex) Errors.Add(Ex)
        ' A million bytes in a 1000 by 1000 image make a long run, so the second call and the
        ' cancel happen while the first is still working.
        Dim Data = Letters(1000 * 1000), Blank As New Bitmap(1000, 1000)

        Engine.Encode_Async(Data, Blank, Steg_Engine.Steg_Type.Difference, True)
        ' A decode started while the encode runs is expected to be refused with exactly one error
        ' report.
        Engine.Decode_Async(Blank, Steg_Engine.Steg_Type.Difference, Blank)
        Assert.Single(Errors)
        ' After CancelAsync, messages are pumped for 1.5 seconds, and the finished event must not
        ' have been raised in that time.
        Engine.CancelAsync()
        Dim Watch = Stopwatch.StartNew()
        While Watch.ElapsedMilliseconds < 1500
            Application.DoEvents()
        End While
        Assert.False(Finished)

        Progress.Clear()
        ' A fresh run after the cancel is accepted, reports progress and finishes without a
        ' further error.
        Engine.Encode_Async(Data, Blank, Steg_Engine.Steg_Type.Difference, True)
        Ui.WaitFor(Function() Finished)
        Assert.NotEmpty(Progress)
        Assert.Single(Errors)
    End Sub
End Class
