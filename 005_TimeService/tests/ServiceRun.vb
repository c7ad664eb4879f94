Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Runs TimeService under Mono's mono-service as the README starts it, with its event log in a
''' folder of its own. Port 37 and the private mount namespace need root.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' The tests' base folder, where TimeService.exe and clients.txt sit and where helper commands
    ''' run.
    ''' </summary>
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A fresh random folder for each run, so runs never share event logs or lock files.
    ''' </summary>
    Private ReadOnly logFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly service As Process
    ''' <summary>
    ''' Filled from the output reader's thread and read by Printed from the test thread, hence the
    ''' SyncLock on both sides.
    ''' </summary>
    Private ReadOnly output As New Text.StringBuilder

    ''' <param name="clients">The lines of clients.txt, or Nothing for no file.</param>
    ''' <param name="timeServerHere">Points time.nist.gov at 127.0.0.1, where the service's own
    ''' listener answers.</param>
    Public Sub New(ByVal clients As String(), ByVal timeServerHere As Boolean)
        Dim clientsFile As String = Path.Combine(Folder, "clients.txt")
        ' Nothing removes any clients.txt left by an earlier run; File.Delete does not throw when
        ' the file is absent.
        If clients Is Nothing Then File.Delete(clientsFile) Else File.WriteAllLines(clientsFile, clients)
        Directory.CreateDirectory(logFolder)
        ' Links mono-service.exe into the folder so the command can name it relatively; -f
        ' replaces any earlier link.
        Run("ln", "-sf /usr/lib/mono/4.5/mono-service.exe mono-service.exe")
        ' -l: puts the service's lock file in the run's own folder.
        Dim command As String = "mono mono-service.exe -l:" & logFolder & "/lock TimeService.exe"
        If timeServerHere Then
            Dim hosts As String = Path.Combine(logFolder, "hosts")
            File.WriteAllText(hosts, File.ReadAllText("/etc/hosts") & vbLf & "127.0.0.1 time.nist.gov" & vbLf)
            ' unshare -m gives the service its own mount namespace, so the bind mount over
            ' /etc/hosts is seen only there. Each exec replaces its shell, so the process started
            ' here ends up as mono itself and Stop's kill reaches the service.
            command = "unshare -m sh -c ""mount --bind " & hosts & " /etc/hosts && exec " & command & """"
        End If
        Dim start As New ProcessStartInfo("sh", "-c 'exec " & command & "'") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP lets Mono resolve Windows-style paths; MONO_EVENTLOG_TYPE sends event log
        ' entries to files under logFolder, which Log reads.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & logFolder
        service = Process.Start(start)
        ' Registered before BeginOutputReadLine so no line is missed. At the end of the stream
        ' e.Data is Nothing, which appends only an empty line.
        AddHandler service.OutputDataReceived, Sub(sender, e)
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        service.BeginOutputReadLine()
        ' Up to 200 tries, 100 ms apart, so about 20 seconds, for port 37 to accept a connection.
        If Not Eventually(AddressOf Listening) Then Throw New TimeoutException("TimeService did not start")
    End Sub

    Public Shared Sub Run(ByVal command As String, ByVal arguments As String)
        Dim start As New ProcessStartInfo(command, arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        Process.Start(start).WaitForExit()
    End Sub

    Private Shared Function Listening() As Boolean
        Try
            ' Connecting and closing straight away is enough; a SocketException means nothing
            ' listens yet.
            Using probe As New TcpClient("127.0.0.1", 37)
                Return True
            End Using
        Catch e As SocketException
            Return False
        End Try
    End Function

    Private Shared Function Eventually(ByVal check As Func(Of Boolean)) As Boolean
        For tries As Integer = 1 To 200
            If check() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>The event log's entries, all in one text.</summary>
    Public ReadOnly Property Log() As String
        Get
            Dim entries As String = ""
            ' Joins every .log file at any depth under the folder, in the order GetFiles returns
            ' them.
            For Each entry As String In Directory.GetFiles(logFolder, "*.log", SearchOption.AllDirectories)
                entries &= File.ReadAllText(entry)
            Next
            Return entries
        End Get
    End Property

    Public Function Logged(ByVal text As String, Optional ByVal times As Integer = 1) As Boolean
        ' Escape makes the text literal, and the log is read again on each try; for example, times
        ' = 2 waits until the message is in the log twice.
        Return Eventually(Function() Regex.Matches(Log, Regex.Escape(text)).Count >= times)
    End Function

    Public Function Printed(ByVal text As String) As Boolean
        Return Eventually(Function()
                              SyncLock output
                                  Return output.ToString().Contains(text)
                              End SyncLock
                          End Function)
    End Function

    Public Sub [Stop]()
        ' kill sends a plain termination signal, so the service can log its stop; the wait is
        ' bounded at 10 seconds.
        Run("kill", service.Id.ToString())
        service.WaitForExit(10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stop is skipped when a test already stopped the service; the log folder then goes with
        ' everything in it.
        If Not service.HasExited Then [Stop]()
        Directory.Delete(logFolder, True)
    End Sub
End Class
