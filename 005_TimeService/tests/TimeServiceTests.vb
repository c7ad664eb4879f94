Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports Xunit

Public Class TimeServiceTests
    <Fact>
    Public Sub StartAndStopAreLogged()
        ' Nothing means no clients.txt, and False leaves time.nist.gov unmapped.
        Using run As New ServiceRun(Nothing, False)
            Assert.True(run.Logged("The TimeService is Starting"))
            run.Stop()
            Assert.True(run.Logged("The TimeService is Stopping"))
        End Using
    End Sub

    <Fact>
    Public Sub AnswersWithWholeSecondsSince1900BigEndianAfterClientsThatReset()
        Using run As New ServiceRun(Nothing, False)
            ' Closing with linger on and a zero timeout resets each connection rather than closing
            ' it; the client after the loop checks that the listener still answers.
            For resets As Integer = 1 To 20
                Using reset As New TcpClient("127.0.0.1", 37)
                    reset.LingerState = New LingerOption(True, 0)
                End Using
            Next
            Using client As New TcpClient("127.0.0.1", 37)
                Dim data(3) As Byte, read As Integer
                ' Read may return fewer bytes than asked for, so it loops until all four have
                ' arrived.
                Do While read < 4
                    read += client.GetStream().Read(data, read, 4 - read)
                Loop
                ' The bytes arrive most significant first; reversing them lets BitConverter read
                ' them on a little-endian machine.
                Array.Reverse(data)
                Dim expected As Double = (DateTime.UtcNow - New DateTime(1900, 1, 1)).TotalSeconds
                ' Allows two seconds either side for rounding and the time the answer takes.
                Assert.InRange(BitConverter.ToUInt32(data, 0), expected - 2, expected + 2)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSetsTheLocalTimeThroughWmiFromTheTimeServer()
        ' True maps time.nist.gov to this machine, so the service's own listener answers the
        ' update and the new time reaches WMI.
        Using run As New ServiceRun(Nothing, True)
            Assert.True(run.Logged("Successfully Set the time on the local machine"))
            Assert.True(run.Printed("WMI: would"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreachableTimeServerAndAMissingClientsFileAreLogged()
        Using run As New ServiceRun(Nothing, False)
            Assert.True(run.Logged("Unable to Update the Time on the Server"))
            Assert.True(run.Logged("clients.txt does not exist."))
        End Using
    End Sub

    <Fact>
    Public Sub EachClientGetsTheLocalTimeThroughWmiAndAFailureIsLogged()
        ' localhost resolves, so it reaches WMI; the .invalid name cannot resolve, so GetInstances
        ' throws and the service logs that failure.
        Using run As New ServiceRun({"localhost", "no-such-machine.invalid"}, False)
            Assert.True(run.Logged("Setting Time on Machine localhost"))
            ' The time server can't be reached here, so only the client reaches WMI. The client
            ' sets its clock from this machine.
            Assert.True(run.Printed("WMI: would run NET TIME \\" & Net.Dns.GetHostName() & " /SET /Y on localhost"))
            Assert.True(run.Logged("An Exception was Thrown attempting to Set the Time on no-such-machine.invalid"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteCallerReachesTimeThroughTheConfiguredUrl()
        Using run As New ServiceRun(Nothing, False)
            ' A channel named "tcp" can be registered only once per process, so one registered by
            ' an earlier test is reused.
            If ChannelServices.GetChannel("tcp") Is Nothing Then ChannelServices.RegisterChannel(New TcpClientChannel(), False)
            Dim time As TimeLib.ITime = Activator.GetObject(GetType(TimeLib.ITime), "tcp://localhost:8087/Time")
            ' The remote time must be within five seconds of this machine's clock.
            Assert.InRange(time.CurrentTime(), Now.AddSeconds(-5), Now.AddSeconds(5))
            Assert.True(run.Logged("Unable to Update the Time on the Server"))
            time.Update()
            ' The remote Update tries the unreachable server again, so the message must now appear
            ' at least twice.
            Assert.True(run.Logged("Unable to Update the Time on the Server", 2))
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtilRunsTheProjectInstaller()
        ' installutil runs TimeService's installer; its output must mention OnCommitted and it
        ' must exit with 0.
        Dim start As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe TimeService.exe") With {
            .WorkingDirectory = ServiceRun.Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using installer As Process = Process.Start(start)
            ' Output is read to the end before WaitForExit, so a full pipe cannot block the
            ' installer.
            Assert.Contains("OnCommitted", installer.StandardOutput.ReadToEnd())
            installer.WaitForExit()
            Assert.Equal(0, installer.ExitCode)
        End Using
    End Sub
End Class
