Imports Xunit

Public Class ControlEventTests
    Private Shared Sub Signal(name As String, program As Process)
        ' Sends the named signal with the kill command; for example, name "INT" and id 1234 give
        ' "kill -INT 1234". WaitForExit waits only for kill itself, not for the program to react.
        Process.Start("kill", "-" & name & " " & program.Id).WaitForExit()
    End Sub

    ''' <summary>
    ''' Starts the program, takes the steps once it reads lines, and kills it if they leave it
    ''' running.
    ''' </summary>
    Private Shared Sub WithProgram(steps As Action(Of Process))
        Dim start As New ProcessStartInfo("mono", "ExtendedConsole.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program As Process = Process.Start(start)
            Try
                ' The last of the four sizes that it prints before it reads lines.
                Do Until program.StandardOutput.ReadLine() = "8"
                Loop
                ' The steps start only after the line "8" has been read, so the signals and input
                ' they send reach a program that is already reading lines.
                steps(program)
            Finally
                ' This runs even when an assertion inside the steps throws, so a failed test
                ' leaves no program behind.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CtrlBreakIsReportedAndCancelledAndQStillEnds()
        WithProgram(Sub(program)
                        ' QUIT is reported as CTRL_BREAK, and the program must not end on it: it
                        ' still reads "q" afterwards and exits with code 0.
                        Signal("QUIT", program)
                        Assert.Equal("You hit CTRL_BREAK", program.StandardOutput.ReadLine())
                        program.StandardInput.WriteLine("q")
                        Assert.True(program.WaitForExit(5000))
                        Assert.Equal(0, program.ExitCode)
                    End Sub)
    End Sub

    <Fact>
    Public Sub CtrlCIsReportedAndEnds()
        WithProgram(Sub(program)
                        ' INT is reported as CTRL_C. Unlike the break, it ends the program within
                        ' five seconds without any input.
                        Signal("INT", program)
                        Assert.Equal("You hit CTRL_C", program.StandardOutput.ReadLine())
                        Assert.True(program.WaitForExit(5000))
                    End Sub)
    End Sub
End Class
