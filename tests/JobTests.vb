''' <summary>
''' Runs the built program end to end through the Unix script command, which gives it a
''' pseudo-terminal, and captures everything it prints, including ANSI colour escapes. RunProgram
''' answers its prompts and waits for the expected text, which a background task appends to a buffer
''' that Shown polls under the same lock. ColourOf then finds which colour escape came before each
''' host's line.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Each code is five characters long, the length that ColourOf cuts out.
    ''' </summary>
    Private Shared ReadOnly Green As String = ChrW(27) & "[32m"
    Private Shared ReadOnly Red As String = ChrW(27) & "[31m"

    <Fact>
    Public Sub PingsHostsFileAndShowsLiveGreenDeadRed()
        Dim folder = Path.Combine(Path.GetTempPath(), "asyncping hosts " & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim hostsFile = Path.Combine(folder, "hosts.txt")
        ' A blank line names no host; a dragged path arrives wrapped in quotes.
        File.WriteAllLines(hostsFile, {"127.0.0.1", "", "localhost", "no-such-host.invalid"})
        Dim output = RunProgram(ControlChars.Quote & hostsFile & ControlChars.Quote,
                                "127.0.0.1" & vbCrLf, "localhost" & vbCrLf, "no-such-host.invalid" & vbCrLf)
        ' The folder is deleted before the asserts, so a failing assert still leaves no temp
        ' folder behind.
        Directory.Delete(folder, True)
        Assert.Equal(Green, ColourOf(output, "127.0.0.1"))
        Assert.Equal(Green, ColourOf(output, "localhost"))
        Assert.Equal(Red, ColourOf(output, "no-such-host.invalid"))
    End Sub

    <Fact>
    Public Sub MissingHostsFilePingsNothing()
        ' The legend text is the only output waited for.
        Dim output = RunProgram("/no/such/hosts.txt", "Green=Live")
        ' After the legend only blank lines and colour codes follow.
        Assert.Matches("Green=Live(\s|\e\[[\d;?]*[a-zA-Z]|\e[=>])*$", output)
    End Sub

    ' The colour code in force where the host's line was printed.
    Private Shared Function ColourOf(output As String, host As String) As String
        ' The host's text followed by CR LF marks its own line. For "localhost", the code searches
        ' back from there for ESC "[3" and takes five characters, such as ESC "[32m".
        Dim line = output.IndexOf(host & vbCrLf, StringComparison.Ordinal)
        Return output.Substring(output.LastIndexOf(ChrW(27) & "[3", line, StringComparison.Ordinal), 5)
    End Function

    ' Runs the built program in a pseudo-terminal as a user would: answers its two questions,
    ' waits for the expected output, presses a key and checks that it exits 0.
    Private Shared Function RunProgram(hostsPath As String, ParamArray expected As String()) As String
        ' Under script, -q suppresses its banner, -e passes on the child's exit code and -c gives
        ' the command. /dev/null discards the typescript.
        Dim start As New ProcessStartInfo("script", {"-qec", "dotnet " & Path.Combine(AppContext.BaseDirectory, "asyncping.dll"), "/dev/null"}) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.Environment("TERM") = "xterm"
        Dim output As New StringBuilder
        Using program = Process.Start(start)
            ' The output is read one character at a time, so prompts that end without a newline
            ' still reach the buffer.
            Dim reader = Task.Run(Sub()
                                      Dim c = program.StandardOutput.Read()
                                      Do While c >= 0
                                          SyncLock output
                                              output.Append(ChrW(c))
                                          End SyncLock
                                          c = program.StandardOutput.Read()
                                      Loop
                                  End Sub)
            Dim waitFor = Sub(text As String)
                              Dim deadline = DateTime.Now.AddSeconds(60)
                              Do Until Shown(output, text)
                                  ' The assert fails with the missing text once 60 seconds pass.
                                  Assert.True(DateTime.Now < deadline, "not shown: " & text)
                                  Threading.Thread.Sleep(50)
                              Loop
                          End Sub
            program.StandardInput.AutoFlush = True
            waitFor("then press Enter")
            program.StandardInput.Write(hostsPath & vbLf)
            waitFor("milliseconds :")
            ' No value and a negative one are asked for again.
            program.StandardInput.Write(vbLf & "-1" & vbLf & "1000" & vbLf)
            For Each line As String In expected
                waitFor(line)
            Next
            ' A single key press ends the program.
            program.StandardInput.Write("x")
            Assert.True(program.WaitForExit(60000))
            ' Waiting for the reader means all output is captured before it is returned.
            reader.Wait()
            Assert.Equal(0, program.ExitCode)
        End Using
        Return output.ToString()
    End Function

    Private Shared Function Shown(output As StringBuilder, text As String) As Boolean
        SyncLock output
            Return output.ToString().Contains(text)
        End SyncLock
    End Function

End Class
