''' <summary>Answers message boxes as a user would, through xdotool on the Xvfb display.</summary>
Module Ui
    ''' <summary>Waits, in the background, for a visible window with the title and, once it has stood
    ''' for a second as a user reads it, presses the keys in it.</summary>
    Function Answer(ByVal Title As String, ByVal Keys As String) As Process
        Dim Search = "search --sync --onlyvisible --limit 1 --name ""^" & Title & "$"" "
        Return Process.Start("xdotool", Search & "sleep 1 " & Search & "windowfocus --sync key --delay 200 " & Keys)
    End Function

    ''' <summary>Answers each box in turn; fails when one does not come within thirty seconds.</summary>
    Sub AnswerEach(ByVal Title As String, ByVal Answers As String())
        For Each Keys In Answers
            Dim Answering = Answer(Title, Keys)
            Dim Answered = Answering.WaitForExit(30000)
            If Not Answered Then Answering.Kill()
            Assert.True(Answered)
        Next
    End Sub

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
