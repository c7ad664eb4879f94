Imports Xunit

Public Class SwitchTests
    <Fact>
    Public Sub PrintsWhatTheShippedConfigSets()
        ' Runs SwitchExamples.exe under mono from the test's base directory, with its input and
        ' output redirected so the test can drive it.
        Dim start As New ProcessStartInfo("mono", "SwitchExamples.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program As Process = Process.Start(start)
            ' An empty line goes to its input. ReadToEnd returns only once the program closes its
            ' output, so it comes before WaitForExit, because waiting first could block on a full
            ' output pipe.
            program.StandardInput.WriteLine()
            Dim output As String = program.StandardOutput.ReadToEnd()
            Assert.True(program.WaitForExit(10000))
            ' The whole output must match exactly, with vbLf line ends and a trailing newline.
            Assert.Equal("The boolean switch is enabled: True" & vbLf &
                         "The trace switch level: Warning" & vbLf &
                         "Trace level allows errors" & vbLf &
                         "Trace level allows warnings" & vbLf, output)
        End Using
    End Sub
End Class
