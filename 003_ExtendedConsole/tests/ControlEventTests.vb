Imports Xunit

Public Class ControlEventTests
    Private Shared Sub Signal(name As String, program As Process)
        Process.Start("kill", "-" & name & " " & program.Id).WaitForExit()
    End Sub

    Private Shared Function Start() As Process
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", "ExtendedConsole.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' The last of the four sizes that it prints before it reads lines.
        Do Until program.StandardOutput.ReadLine() = "8"
        Loop
        Return program
    End Function

    <Fact>
    Public Sub CtrlBreakIsReportedAndCancelledThenCtrlCIsReportedAndEnds()
        Using program As Process = Start()
            Try
                Signal("QUIT", program)
                Assert.Equal("You hit CTRL_BREAK", program.StandardOutput.ReadLine())
                Assert.False(program.WaitForExit(500))

                Signal("INT", program)
                Assert.Equal("You hit CTRL_C", program.StandardOutput.ReadLine())
                Assert.True(program.WaitForExit(5000))
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub QStillEndsTheProgramAfterCtrlBreak()
        Using program As Process = Start()
            Try
                Signal("QUIT", program)
                Assert.Equal("You hit CTRL_BREAK", program.StandardOutput.ReadLine())
                program.StandardInput.WriteLine("q")
                Assert.True(program.WaitForExit(5000))
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub
End Class
