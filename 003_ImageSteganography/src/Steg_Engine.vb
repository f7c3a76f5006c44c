''' <summary>
''' Hides a byte array in a bitmap and recovers it, using one of two schemes. Difference shifts each
''' pixel's red and blue channels by the low and high nibble of one byte, so decoding needs the
''' untouched carrier to compare against. Enlarge doubles the image so each 2x2 block holds the
''' original pixel plus up to three encoded copies, which makes the output decodable on its own.
''' Encode and Decode run on the calling thread, while the _Async variants hand the same work to a
''' BackgroundWorker and report through finish events. Shared fields hold the cancel flag and
''' progress; a 100 ms timer publishes progress, and StartTimer(False) resets the shared state after
''' each run.
''' </summary>
Public Class Steg_Engine
    Private WithEvents Diff_BW As New ComponentModel.BackgroundWorker
    Private WithEvents Enlarge_BW As New ComponentModel.BackgroundWorker
    Private WithEvents Prog_Timer As New Timer
    Private ReportProg As Boolean
    ''' <summary>
    ''' When True, Diff reports its row progress as 0–100 directly; when False it reports a 0–20
    ''' share offset by EnlargePercent, as when Enlarge calls it.
    ''' </summary>
    Private Diff_ReportProg As Boolean
    ''' <summary>
    ''' Set by CancelAsync and checked once per image row; it stays set until StartTimer(False)
    ''' clears it at the end of a run.
    ''' </summary>
    Private Cancel As Boolean = False
    ''' <summary>
    ''' Latest percentage written by the work loops; only the timer tick reads it, so events arrive
    ''' at the timer's pace rather than once per row.
    ''' </summary>
    Private Progress As Double
    Public Enum Steg_Type
        Difference = 1
        Enlarge = 2
    End Enum
    ''' <summary>
    ''' Base percentage of the current Enlarge stage; EnlargeProg adds it to each stage's own share
    ''' so that the stages together span 0 to 100.
    ''' </summary>
    Private EnlargePercent As Double = 0
    Public Sub New()
        Enlarge_BW.WorkerSupportsCancellation = True
        Diff_BW.WorkerSupportsCancellation = True
        Prog_Timer.Stop()
        Prog_Timer.Interval = 100
    End Sub
    ''' <summary>
    ''' Returns the encoded bitmap, or Nothing if the data does not fit or any step throws, in which
    ''' case Report_Error is raised instead. Any CodingType other than Difference takes the Enlarge
    ''' path.
    ''' </summary>
    Public Function Encode(ByVal Data As Byte(), ByVal InImage As Bitmap, ByVal CodingType As Steg_Type, Optional ByVal ReportProgress As Boolean = False) As Bitmap
        Try
            ReportProg = ReportProgress
            ' The timer only runs when progress was requested; without it Progress is still
            ' written but never published.
            StartTimer(ReportProgress)
            If CodingType = Steg_Type.Difference Then
                Diff_ReportProg = ReportProgress
                Encode = Diff(Data, InImage)
            Else
                Diff_ReportProg = False
                Encode = Enlarge(Data, InImage)
            End If
        Catch ex As Exception
            RaiseEvent Report_Error(ex)
            Return Nothing
        Finally
            ' Runs on every exit path, stopping the timer and clearing Cancel and EnlargePercent
            ' for the next call.
            StartTimer(False)
        End Try
    End Function
    Public Sub Encode_Async(ByVal Data As Byte(), ByVal InImage As Bitmap, ByVal CodingType As Steg_Type, Optional ByVal ReportProgress As Boolean = False)
        Try
            ' Only one background run is allowed at a time, because both workers share the Cancel,
            ' Progress and EnlargePercent fields.
            If Diff_BW.IsBusy Or Enlarge_BW.IsBusy Then Throw New ApplicationException("Async Thread is alread running")
            ' Argument packet for DoWork: index 0 is the data, index 1 the carrier, and index 2 is
            ' True to mark an encode.
            Dim Args(2) As Object
            Args(0) = Data
            Args(1) = InImage
            Args(2) = True
            ReportProg = ReportProgress
            StartTimer(ReportProgress)
            If CodingType = Steg_Type.Difference Then
                Diff_ReportProg = ReportProgress
                Diff_BW.RunWorkerAsync(Args)
            Else
                Diff_ReportProg = False
                Enlarge_BW.RunWorkerAsync(Args)
            End If
        Catch ex As Exception
            RaiseEvent Report_Error(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Difference decoding compares InImage1 with InImage2, so it needs both images at equal size;
    ''' Enlarge decoding reads everything from InImage1 alone. Failures raise Report_Error and
    ''' return Nothing.
    ''' </summary>
    Public Function Decode(ByVal InImage1 As Bitmap, ByVal CodingType As Steg_Type, Optional ByVal InImage2 As Bitmap = Nothing, Optional ByVal ReportProgress As Boolean = False) As Byte()
        Try
            ReportProg = ReportProgress
            StartTimer(ReportProgress)
            If CodingType = Steg_Type.Difference Then
                Diff_ReportProg = ReportProgress
                Decode = Diff(InImage1, InImage2)
            Else
                Diff_ReportProg = False
                Decode = Enlarge(InImage1)
            End If
        Catch ex As Exception
            RaiseEvent Report_Error(ex)
            Return Nothing
        Finally
            StartTimer(False)
        End Try
    End Function
    Public Sub Decode_Async(ByVal InImage1 As Bitmap, ByVal CodingType As Steg_Type, Optional ByVal InImage2 As Bitmap = Nothing, Optional ByVal ReportProgress As Boolean = False)
        Try
            If Diff_BW.IsBusy Or Enlarge_BW.IsBusy Then Throw New ApplicationException("Async Thread is alread running")
            ' For decodes, indexes 0 and 1 hold the two images and index 2 is False, so the shared
            ' DoWork handlers can tell the direction.
            Dim Args(2) As Object
            Args(0) = InImage1
            Args(1) = InImage2
            Args(2) = False
            ReportProg = ReportProgress
            StartTimer(ReportProgress)
            If CodingType = Steg_Type.Difference Then
                Diff_ReportProg = ReportProgress
                Diff_BW.RunWorkerAsync(Args)
            Else
                Diff_ReportProg = False
                Enlarge_BW.RunWorkerAsync(Args)
            End If
        Catch ex As Exception
            RaiseEvent Report_Error(ex)
        End Try
    End Sub
    Public Event Encode_Async_Finished(ByVal OutImage As Bitmap)
    Public Event Decode_Async_Finished(ByVal OutData As Byte())
    ''' <summary>
    ''' Runs on a worker thread, so a Report_Error raised here reaches its handlers on that thread.
    ''' </summary>
    Private Sub Diff_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Diff_BW.DoWork
        Try
            Dim ThreadArgs As Object() = e.Argument
            Dim RetValue(1) As Object
            ' The encode/decode flag is echoed back in the result so RunWorkerCompleted knows
            ' which finish event to raise.
            RetValue(1) = ThreadArgs(2)
            Dim InImage As Bitmap = CType(ThreadArgs(1), Bitmap)
            If CType(ThreadArgs(2), Boolean) Then
                Dim Data() As Byte = CType(ThreadArgs(0), Byte())
                RetValue(0) = Diff(Data, InImage)
            Else
                Dim InImage1 As Bitmap = CType(ThreadArgs(0), Bitmap)
                RetValue(0) = Diff(InImage1, InImage, True)
            End If
            ' A cancelled run gets Nothing back from Diff; marking the event cancelled stops
            ' RunWorkerCompleted from raising a finish event with that value.
            If Cancel Then
                e.Cancel = True
            End If
            e.Result = RetValue
        Catch ex As Exception
            ' Flagging cancellation on failure suppresses the finish event, so the caller sees
            ' only Report_Error.
            e.Cancel = True
            RaiseEvent Report_Error(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the timer and resets shared state, then raises the finish event that matches the
    ''' echoed flag; nothing is raised for cancelled or failed runs.
    ''' </summary>
    Private Sub Diff_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Diff_BW.RunWorkerCompleted
        StartTimer(False)
        If Not e.Cancelled Then
            Dim ReturnValues As Object() = CType(e.Result, Object())
            If CType(ReturnValues(1), Boolean) Then
                RaiseEvent Encode_Async_Finished(CType(ReturnValues(0), Bitmap))
            Else
                RaiseEvent Decode_Async_Finished(CType(ReturnValues(0), Byte()))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unpacks the same argument packet as Diff_BW_DoWork but routes it to the Enlarge overloads.
    ''' </summary>
    Private Sub Enlarge_BW_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Enlarge_BW.DoWork
        Try
            Dim ThreadArgs As Object() = e.Argument
            Dim RetValue(1) As Object
            RetValue(1) = ThreadArgs(2)
            If CType(ThreadArgs(2), Boolean) Then
                RetValue(0) = Enlarge(CType(ThreadArgs(0), Byte()), CType(ThreadArgs(1), Bitmap))
            Else
                RetValue(0) = Enlarge(CType(ThreadArgs(0), Bitmap))
            End If
            If Cancel Then
                e.Cancel = True
            End If
            e.Result = RetValue
        Catch ex As Exception
            e.Cancel = True
            RaiseEvent Report_Error(ex)
        End Try
    End Sub
    Private Sub Enlarge_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Enlarge_BW.RunWorkerCompleted
        StartTimer(False)
        If Not e.Cancelled Then
            Dim ReturnValues As Object() = CType(e.Result, Object())
            If CType(ReturnValues(1), Boolean) Then
                RaiseEvent Encode_Async_Finished(CType(ReturnValues(0), Bitmap))
            Else
                RaiseEvent Decode_Async_Finished(CType(ReturnValues(0), Byte()))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only requests a stop: the loops notice the flag at their next row, and the run then returns
    ''' Nothing.
    ''' </summary>
    Public Sub CancelAsync()
        Cancel = True
    End Sub
    ''' <summary>
    ''' Starting only starts the timer; stopping also clears Cancel and EnlargePercent, which is why
    ''' each entry point calls it with False when done.
    ''' </summary>
    Public Sub StartTimer(ByVal Start As Boolean)
        If Start Then
            Prog_Timer.Start()
        Else
            Prog_Timer.Stop()
            Cancel = False
            EnlargePercent = 0
        End If
    End Sub
    Public Event Report_Progress(ByVal Progress As Double)
    Public Event Report_Error(ByVal Ex As Exception)
    ''' <summary>
    ''' Writes one byte per pixel, in row-major order, into a copy of InImage, so capacity is
    ''' Width*Height bytes. Returns Nothing if cancelled.
    ''' </summary>
    Private Function Diff(ByVal Data() As Byte, ByVal InImage As Bitmap) As Bitmap
        Dim Counter As Long = 0
        If Data.Length > InImage.Height * InImage.Width Then Throw New ApplicationException("Data Array too large; use larger image")
        Diff = New Bitmap(InImage)
        For y = 0 To InImage.Height - 1
            ' Run on its own, this call reports progress over 0–100; inside Enlarge it adds up to
            ' 20 on top of EnlargePercent.
            If Diff_ReportProg Then ReportThreadProgress(y / InImage.Height * 100) Else EnlargeProg(y / InImage.Height * 20)
            If Cancel Then Return Nothing
            For x = 0 To InImage.Width - 1
                If Counter < Data.Length Then
                    Diff.SetPixel(x, y, Gen_Colour(Data(Counter), InImage.GetPixel(x, y)))
                    Counter += 1
                Else
                    ' Returns the bitmap built so far; the pixels beyond the data remain unchanged
                    ' copies of InImage.
                    Exit Function
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Adds the byte's low nibble to red and its high nibble to blue, subtracting instead when a
    ''' channel is 128 or more so the result stays within 0–255. Example: byte 167 (high 10, low 7)
    ''' on R=200, B=50 gives R=193, B=60. Green is kept and the result is opaque.
    ''' </summary>
    Private Function Gen_Colour(ByVal InByte As Byte, ByVal InColour As Color) As Color
        Dim R_Val, B_Val As Byte
        If InColour.R < 128 Then R_Val = InColour.R + InByte Mod 16 Else R_Val = InColour.R - InByte Mod 16
        If InColour.B < 128 Then B_Val = InColour.B + ((InByte - (InByte Mod 16)) / 16) Else B_Val = InColour.B - ((InByte - (InByte Mod 16)) / 16)
        Gen_Colour = Color.FromArgb(R_Val, InColour.G, B_Val)
    End Function
    ''' <summary>
    ''' Recovers one byte per pixel in row-major order from two equal-size images. Identical pixels
    ''' yield 0, which matches encoding a 0 byte, since that leaves the pixel unchanged.
    ''' </summary>
    Private Function Diff(ByVal InImage1 As Bitmap, ByVal InImage2 As Bitmap, Optional ByVal AutoTrim As Boolean = True) As Byte()
        If Not InImage1.Height = InImage2.Height Or Not InImage1.Width = InImage2.Width Then Throw New ApplicationException("Images different sizes")
        Dim Counter As Long = 0
        Dim Last_Counter As Long = 0
        ' VB sizes arrays by upper bound, so this holds Width*Height+1 entries before trimming.
        Dim OutData(InImage1.Height * InImage1.Width) As Byte
        For y = 0 To InImage1.Height - 1
            If Diff_ReportProg Then ReportThreadProgress(y / InImage1.Height * 100) Else EnlargeProg(y / InImage1.Height * 20)
            If Cancel Then Return Nothing
            For x = 0 To InImage1.Width - 1
                Dim C1, C2 As Color
                C1 = InImage1.GetPixel(x, y)
                C2 = InImage2.GetPixel(x, y)
                If Not C1 = C2 Then
                    OutData(Counter) = GetData(C1, C2)
                    Last_Counter = Counter
                Else
                    OutData(Counter) = 0
                End If
                Counter += 1
            Next
        Next
        ' Trimming keeps bytes up to the last differing pixel, so trailing zero bytes are dropped,
        ' and a pair with no differences gives a single 0. Enlarge's end marker depends on this.
        If AutoTrim Then Array.Resize(OutData, Last_Counter + 1)
        Return OutData
    End Function
    ''' <summary>
    ''' Inverts Gen_Colour: the absolute red difference is the low nibble and the absolute blue
    ''' difference, times 16, is the high nibble. With R 200/193 and B 50/60 this gives 7 + 16*10 =
    ''' 167.
    ''' </summary>
    Private Function GetData(ByVal Col1 As Color, ByVal Col2 As Color) As Byte
        GetData = 0
        If Col1.R > Col2.R Then GetData = Col1.R - Col2.R Else GetData = Col2.R - Col1.R
        If Col1.B > Col2.B Then GetData = GetData + 16 * (Col1.B - Col2.B) Else GetData = GetData + 16 * (Col2.B - Col1.B)
    End Function
    ''' <summary>
    ''' Capacity is three bytes per carrier pixel, less one for the end marker.
    ''' </summary>
    Private Function Enlarge(ByVal Data() As Byte, ByVal InImage As Bitmap) As Bitmap
        If Data.Length + 1 > InImage.Width * InImage.Height * 3 Then Throw New ApplicationException("Data Array too large; use larger image")
        Dim DiffImage1 As Bitmap
        Dim DiffImage2 As Bitmap
        Dim DiffImage3 As Bitmap
        ' Appends a byte 1 as an end marker; decoding cuts the data at the last 1 it finds, which
        ' restores the exact length even though Diff drops trailing zeros.
        Array.Resize(Data, Data.Length + 1)
        Data(Data.Length - 1) = 1
        ' Short data fits in one encoded copy; the other two slots of each 2x2 block then hold
        ' plain copies of the carrier pixel.
        If Data.Length <= InImage.Width * InImage.Height Then
            DiffImage1 = Diff(Data, InImage)
            EnlargePercent = 60
            DiffImage2 = InImage
            DiffImage3 = InImage
        Else
            Dim Data1(InImage.Width * InImage.Height - 1) As Byte
            Dim Data2(InImage.Width * InImage.Height - 1) As Byte
            Dim Data3(InImage.Width * InImage.Height - 1) As Byte
            ' Example for a 10x10 carrier and 151 bytes including the marker: Data1 gets bytes
            ' 0–99, Data2 gets bytes 100–150 followed by zeros, and Data3 is emptied, so
            ' DiffImage3 is the carrier itself.
            SplitArray(Data, Data1, Data2, Data3)
            EnlargePercent = 0
            DiffImage1 = Diff(Data1, InImage)
            EnlargePercent = 20
            If Not Data2.Length = 0 Then DiffImage2 = Diff(Data2, InImage) Else DiffImage2 = InImage
            EnlargePercent = 40
            If Not Data3.Length = 0 Then DiffImage3 = Diff(Data3, InImage) Else DiffImage3 = InImage
            EnlargePercent = 60
        End If
        ' Each carrier pixel becomes a 2x2 block: original top-left, first copy top-right, second
        ' bottom-right, third bottom-left. The decoder reads the slots in this same layout.
        Dim OutImage As New Bitmap(InImage.Width * 2, InImage.Height * 2)
        Dim OutImagePixelCount_X As Long = 0
        Dim OutImagePixelCount_Y As Long = 0
        For OutY = 0 To OutImage.Height - 1 Step 2
            ' This assembly stage fills 60–100 of the progress range.
            If ReportProg Then EnlargeProg(OutY / OutImage.Height * 40)
            If Cancel Then Return Nothing
            For OutX = 0 To OutImage.Width - 1 Step 2
                OutImage.SetPixel(OutX, OutY, InImage.GetPixel(OutImagePixelCount_X, OutImagePixelCount_Y))
                OutImage.SetPixel(OutX + 1, OutY, DiffImage1.GetPixel(OutImagePixelCount_X, OutImagePixelCount_Y))
                OutImage.SetPixel(OutX + 1, OutY + 1, DiffImage2.GetPixel(OutImagePixelCount_X, OutImagePixelCount_Y))
                OutImage.SetPixel(OutX, OutY + 1, DiffImage3.GetPixel(OutImagePixelCount_X, OutImagePixelCount_Y))
                OutImagePixelCount_X += 1
            Next
            OutImagePixelCount_X = 0
            OutImagePixelCount_Y += 1
        Next
        Return OutImage
    End Function
    ''' <summary>
    ''' Cuts MainData into up to three chunks of Temp1's starting length. Temp1 shrinks to the data
    ''' length when the data is shorter; Temp2 and Temp3 keep their full length, padded with zeros,
    ''' when partly filled, and become empty when no data reaches them.
    ''' </summary>
    Private Sub SplitArray(ByVal MainData() As Byte, ByRef Temp1() As Byte, ByRef Temp2() As Byte, ByRef Temp3() As Byte)
        If MainData.Length >= Temp1.Length Then
            Array.Copy(MainData, Temp1, Temp1.Length)
        Else
            Array.Copy(MainData, Temp1, MainData.Length)
            Array.Resize(Temp1, MainData.Length)
        End If
        If MainData.Length > Temp1.Length Then
            If MainData.Length < Temp1.Length * 2 Then
                Array.Copy(MainData, Temp1.Length, Temp2, 0, MainData.Length - Temp1.Length)
            Else
                Array.Copy(MainData, Temp1.Length, Temp2, 0, Temp2.Length)
            End If
        Else
            Array.Resize(Temp2, 0)
        End If
        If MainData.Length > Temp1.Length * 2 Then
            If MainData.Length < Temp1.Length * 3 Then
                Array.Copy(MainData, Temp1.Length * 2, Temp3, 0, MainData.Length - Temp1.Length * 2)
            Else
                Array.Copy(MainData, Temp1.Length * 2, Temp3, 0, Temp3.Length)
            End If
        Else
            Array.Resize(Temp3, 0)
        End If
    End Sub
    ''' <summary>
    ''' Splits each 2x2 block back into four half-size images and diffs the top-left one against the
    ''' other three. It lays the three byte runs at offsets 0, PixelCount and 2*PixelCount, then
    ''' cuts the result at the end marker.
    ''' </summary>
    Private Function Enlarge(ByVal InImage As Bitmap) As Byte()
        Dim InImageHalf1 As New Bitmap(InImage.Width \ 2, InImage.Height \ 2)
        Dim InImageHalf2 As New Bitmap(InImage.Width \ 2, InImage.Height \ 2)
        Dim InImageHalf3 As New Bitmap(InImage.Width \ 2, InImage.Height \ 2)
        Dim InImageHalf4 As New Bitmap(InImage.Width \ 2, InImage.Height \ 2)
        Dim OutImagePixelCount As Long = 0
        Dim LineCount As Long = 0
        EnlargePercent = 0
        ' This splitting stage fills 0–40 of progress; the three Diff calls then take 20 each,
        ' starting at 40, 60 and 80.
        For NewY = 0 To InImage.Height - 1 Step 2
            If ReportProg Then EnlargeProg(NewY / InImage.Height * 40)
            If Cancel Then Return Nothing
            For NewX = 0 To InImage.Width - 1 Step 2
                InImageHalf1.SetPixel(OutImagePixelCount, LineCount, InImage.GetPixel(NewX, NewY))
                InImageHalf2.SetPixel(OutImagePixelCount, LineCount, InImage.GetPixel(NewX + 1, NewY))
                InImageHalf3.SetPixel(OutImagePixelCount, LineCount, InImage.GetPixel(NewX + 1, NewY + 1))
                InImageHalf4.SetPixel(OutImagePixelCount, LineCount, InImage.GetPixel(NewX, NewY + 1))
                OutImagePixelCount += 1
            Next
            OutImagePixelCount = 0
            LineCount += 1
        Next
        EnlargePercent = 40
        Dim Temp1() As Byte = Diff(InImageHalf1, InImageHalf2)
        If Cancel Then Return Nothing
        EnlargePercent = 60
        Dim Temp2() As Byte = Diff(InImageHalf1, InImageHalf3)
        If Cancel Then Return Nothing
        EnlargePercent = 80
        Dim Temp3() As Byte = Diff(InImageHalf1, InImageHalf4)
        If Cancel Then Return Nothing
        Dim PixelCount As Long = InImageHalf1.Width * InImageHalf1.Height
        InImageHalf1.Dispose()
        InImageHalf2.Dispose()
        InImageHalf3.Dispose()
        InImageHalf4.Dispose()
        ' The space between runs stays zero because each Diff result was trimmed; placing the runs
        ' at fixed offsets keeps every byte at its original position.
        Dim OutArray(PixelCount * 3) As Byte
        Array.Copy(Temp1, OutArray, Temp1.Length)
        Array.Copy(Temp2, 0, OutArray, PixelCount, Temp2.Length)
        Array.Copy(Temp3, 0, OutArray, PixelCount * 2, Temp3.Length)
        ' The marker is the last nonzero byte the encoder wrote, so the first 1 met when scanning
        ' from the end is the marker, and everything before it is the data.
        For X = OutArray.Length - 1 To 0 Step -1
            If OutArray(X) = 1 Then
                Array.Resize(OutArray, X)
                Return OutArray
            End If
        Next
        ' With no marker found, a single zero byte is returned rather than Nothing.
        Dim DefaultArray(0) As Byte
        Return DefaultArray
    End Function
    ''' <summary>
    ''' Offsets a stage's share by EnlargePercent; for example, half-way through the second Diff of
    ''' a decode this reports 60 + 10 = 70.
    ''' </summary>
    Private Sub EnlargeProg(ByVal Percent As Double)
        Percent += EnlargePercent
        ReportThreadProgress(Percent)
    End Sub
    ''' <summary>
    ''' Only stores the value; the timer tick is what publishes it.
    ''' </summary>
    Public Sub ReportThreadProgress(ByVal Prog As Double)
        Progress = Prog
    End Sub
    ''' <summary>
    ''' Fires every 100 ms while the timer runs and republishes the latest stored percentage, even
    ''' if it has not changed.
    ''' </summary>
    Private Sub Prog_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Prog_Timer.Tick
        RaiseEvent Report_Progress(Progress)
    End Sub
End Class
