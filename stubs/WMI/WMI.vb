' Stand-in for WMI, the Windows management service that sets other machines' clocks and runs
' commands on them, which is not rebuilt here. It has only what TimeService's Machine calls:
' Win32_OperatingSystem (GetInstances, Version, SetDateTime) and Win32_Process.Create, reached
' through a ManagementScope. It changes no clock and runs no command: it says what it would do
' and answers 0, as WMI does on success.

Namespace Global.System.Management
  ''' <summary>
  ''' The namespace on a machine, such as \\name\root\CIMV2. Mono's own ManagementScope keeps no
  ''' path, so this one stands in for it.
  ''' </summary>
  Public Class ManagementScope
    Friend ReadOnly Path As String

    Public Sub New(ByVal path As String)
      Me.Path = path
    End Sub

    ''' <summary>The machine that the path names, such as name in \\name\root\CIMV2.</summary>
    Friend Function Machine() As String
      Return Path.TrimStart("\"c).Split("\"c)(0)
    End Function
  End Class
End Namespace

Public Class OperatingSystem
  Private ReadOnly _machine As String

  Private Sub New(ByVal machine As String)
    _machine = machine
  End Sub

  Public Class OperatingSystemCollection
    Inherits List(Of OperatingSystem)
  End Class

  ''' <summary>
  ''' The one operating system of the machine that the scope names. A machine name that does not
  ''' resolve throws, as WMI does when it can't reach the machine.
  ''' </summary>
  Public Shared Function GetInstances(ByVal scope As System.Management.ManagementScope, ByVal condition As String) As OperatingSystemCollection
    Dim machine As String = scope.Machine()
    Net.Dns.GetHostEntry(machine)
    Return New OperatingSystemCollection From {New OperatingSystem(machine)}
  End Function

  ''' <summary>This machine's operating system version.</summary>
  Public ReadOnly Property Version() As String
    Get
      Return Environment.OSVersion.Version.ToString()
    End Get
  End Property

  Public Function SetDateTime(ByVal LocalDateTime As DateTime) As UInt32
    Console.WriteLine("WMI: would set the time on {0} to {1:yyyy-MM-dd HH:mm:ss}", _machine, LocalDateTime)
    Return 0
  End Function
End Class

Public Class Process
  ''' <summary>The namespace of the machine that Create runs on; Nothing is this machine.</summary>
  Public Shared Property StaticScope() As System.Management.ManagementScope

  Public Shared Function Create(ByVal CommandLine As String, ByVal CurrentDirectory As String, ByVal ProcessStartupInformation As Object, ByRef ProcessID As UInt32) As UInt32
    Console.WriteLine("WMI: would run {0} on {1}", CommandLine, If(StaticScope Is Nothing, Environment.MachineName, StaticScope.Machine()))
    ProcessID = 0
    Return 0
  End Function
End Class
