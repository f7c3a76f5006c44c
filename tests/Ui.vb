''' <summary>Answers message boxes as a user would, through xdotool on the Xvfb display.</summary>
Module Ui
    ''' <summary>Waits, in the background, for a window with the title and presses the key in it.</summary>
    Function Answer(ByVal Title As String, ByVal Key As String) As Process
        Return Process.Start("xdotool", "search --sync --limit 1 --name ""^" & Title & "$"" windowfocus --sync key " & Key)
    End Function

    ''' <summary>Waits for the condition, with the message loop running, for thirty seconds at most.</summary>
    Sub WaitFor(ByVal Done As Func(Of Boolean))
        Dim Watch = Stopwatch.StartNew()
        While Not Done() AndAlso Watch.Elapsed.TotalSeconds < 30
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(Done())
    End Sub
End Module
