Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Windows.Forms

Namespace TimeService
  Public Class TimeService
    Inherits System.ServiceProcess.ServiceBase

#Region " Service Implementation "

    Private _time As Time
    Private _tmr As System.Timers.Timer
    Private _listener As Thread

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
      MyBase.New()

      'This call is required by the Component Designer.
      InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
      MyBase.Dispose(disposing)
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
      Dim ServicesToRun() As System.ServiceProcess.ServiceBase

      ServicesToRun = New System.ServiceProcess.ServiceBase() {New TimeService}

      System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      '
      'TimeService
      '
      Me.AutoLog = False
      Me.ServiceName = "TimeService"

    End Sub

    'OnStart: Put start-up code here
    ' - Start threads, get inital data, etc.
    Protected Overrides Sub OnStart(ByVal args() As String)

      ' Path of the Configuration File
      Dim ConfigPath As String = Application.StartupPath & "\TimeService.exe.config"

      LogEvent("The TimeService is Starting", EventLogEntryType.Information)

      Try

        _time = New Time()
        ' Remoting settings are read from the config file next to the executable.
        RemotingConfiguration.Configure(ConfigPath)

        ' Start the Listener on a different thread
        _listener = New Thread(New ThreadStart(AddressOf Listen))
        ' Runs as a background thread so it cannot keep the process alive after the service stops.
        _listener.IsBackground = True
        _listener.Name = "Listener Thread created at " & DateTime.Now.ToString
        _listener.Start()

        'Create and start the timer
        _tmr = New System.Timers.Timer(1000)
        AddHandler _tmr.Elapsed, AddressOf OnTimer
        _tmr.Enabled = True

      Catch e As Exception
        LogEvent("The TimeService Encountered an Error: " & e.ToString, EventLogEntryType.Error)
      End Try

    End Sub

    'OnStop: Put your stop code here
    ' - Stop threads, set final data, etc.
    Protected Overrides Sub OnStop()
      If Not _tmr Is Nothing Then _tmr.Stop()
      LogEvent("The TimeService is Stopping", EventLogEntryType.Information)

    End Sub

#End Region

#Region " Service Logic "

    Public Sub Listen()
      Trace.WriteLine("Listen Starting")
      Dim server As Socket
      Dim sock As Socket
      Try
        ' Setup a server for the Time Protocol (RFC 868). Elapsed # of seconds since Jan 1, 1900
        Dim localEP As New IPEndPoint(Dns.Resolve("127.0.0.1").AddressList(0), 37)
        server = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        server.Blocking = True
        server.Bind(localEP)
        server.Listen(10)

        Do While True
          ' Wait for a connection
          sock = server.Accept()

          If Not sock Is Nothing Then
            ' A client that closes or resets its connection ends only that connection.
            Try
              Trace.WriteLine("Remote socket connection on port 37. AddressFamily = " & sock.RemoteEndPoint.AddressFamily.ToString)

              ' The reply is whole seconds since 1900 UTC as four big-endian bytes. For example,
              ' 3,600 seconds is sent as 00 00 0E 10. Convert.ToUInt32 rounds the fraction and
              ' throws OverflowException once the count exceeds UInt32.MaxValue.
              Dim delta As TimeSpan = DateTime.UtcNow.Subtract(New DateTime(1900, 1, 1, 0, 0, 0))
              Dim datArray() As Byte = BitConverter.GetBytes(Convert.ToUInt32(delta.TotalSeconds))
              Array.Reverse(datArray)

              sock.Send(datArray)
              sock.Shutdown(SocketShutdown.Both)
            Catch e As SocketException
              Trace.WriteLine("The connection on port 37 failed: " & e.Message)
            End Try
            sock.Close()
          End If
        Loop
        server.Close()

      Catch e As ThreadAbortException
        LogEvent("The Listener Thread is being Aborted", EventLogEntryType.Information)
      Catch e As Exception
        LogEvent("An exception occurred in Listen() : " & e.ToString, EventLogEntryType.Error)
      Finally
        If Not sock Is Nothing Then sock.Close()
        If Not server Is Nothing Then server.Close()
      End Try
    End Sub

    Private Sub UpdateClients()

      Dim clientsfile As String = Application.StartupPath & "\clients.txt"
      Dim fileReader As StreamReader
      Dim reader As StringReader
      Dim line As String
      Dim client As Machine

      ' A missing clients.txt is logged as information, and the service keeps running.
      If File.Exists(clientsfile) Then
        Trace.WriteLine("Loading Clients from file " & clientsfile)
        Try
          fileReader = File.OpenText(clientsfile)
          ' Each line, including a blank one, becomes a Machine. A failure for any machine is
          ' logged later by ThreadFunc.
          reader = New StringReader(fileReader.ReadToEnd)
          line = reader.ReadLine
          Do While (Not line Is Nothing)
            client = New Machine(line)
            ' Each machine is updated on a thread-pool thread, so an unreachable machine does not
            ' delay the others. UpdateClients returns before the updates finish.
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ThreadFunc), client)
            line = reader.ReadLine
          Loop
        Catch e As Exception
          LogEvent("An Error occurred in UpdateClients : " & e.ToString, EventLogEntryType.Error)
        Finally
          If Not reader Is Nothing Then reader.Close()
          If Not fileReader Is Nothing Then fileReader.Close()
        End Try
      Else
        LogEvent(clientsfile & " does not exist.", EventLogEntryType.Information)
      End If
    End Sub

    Public Sub ThreadFunc(ByVal obj As Object)
      Dim client As Machine = obj
      Try
        LogEvent("Setting Time on Machine " & client.Name, EventLogEntryType.Information)
        ' DateTime.Now is read when the work item runs, so time spent waiting in the queue does
        ' not make the value stale.
        client.SetDateTime(DateTime.Now)
      Catch e As Exception
        LogEvent("An Exception was Thrown attempting to Set the Time on " & client.Name & " Details : " & e.ToString, EventLogEntryType.Error)
      End Try
    End Sub

    Public Sub OnTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
      ' Update the Time and Clients once a day
      _tmr.Interval = 24 * 60 * 60 * 1000

      If _time Is Nothing Then _time = New Time()

      ' The local clock is set before clients read it. If Update fails, it only logs, and clients
      ' still receive the local time unchanged.
      _time.Update()

      'Update all of the Client Machines with the local time
      UpdateClients()

    End Sub

#End Region

  End Class
End Namespace
