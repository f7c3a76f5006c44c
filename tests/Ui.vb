''' <summary>Answers message boxes as a user would, through xdotool on the Xvfb display.</summary>
Module Ui
    ''' <summary>Runs xdotool, for ten seconds at most, and gives what it prints.</summary>
    Private Function Xdotool(ByVal Arguments As String) As String
        Dim Run = Process.Start(New ProcessStartInfo("timeout", "10 xdotool " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Xdotool = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()
    End Function

    ''' <summary>Answers the boxes with the title in turn: each is read for a second, then its keys are
    ''' pressed, again while it still stands, since Mono can lose a press. Fails when a box does not
    ''' come, or does not go, within thirty seconds.</summary>
    Sub AnswerEach(ByVal Title As String, ByVal Answers As String())
        Dim Visible = Function() Xdotool("search --onlyvisible --name ""^" & Title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each Keys In Answers
            Dim Watch = Stopwatch.StartNew()
            Dim Box = Visible().FirstOrDefault()
            While Box Is Nothing AndAlso Watch.Elapsed.TotalSeconds < 30
                Threading.Thread.Sleep(100)
                Box = Visible().FirstOrDefault()
            End While
            Assert.NotNull(Box)
            While Visible().Contains(Box) AndAlso Watch.Elapsed.TotalSeconds < 30
                Xdotool("sleep 1 windowfocus --sync " & Box & " key --delay 200 " & Keys)
                Threading.Thread.Sleep(500)
            End While
            Assert.DoesNotContain(Box, Visible())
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
