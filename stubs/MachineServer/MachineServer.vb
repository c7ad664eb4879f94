' Stand-in for the remote Machine server that 004_RemotingClient calls, which is another program
' and not among these files. It serves the well-known Machine object at
' tcp://localhost:8085/Machine and computes each answer on this machine.
Imports System.Net.NetworkInformation
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports RemoteInterfaces

Public Class Machine
    Inherits MarshalByRefObject
    Implements IMachine

    Public ReadOnly Property Name() As String Implements IMachine.Name
        Get
            Return Environment.MachineName
        End Get
    End Property

    Public ReadOnly Property IPAddresses() As String Implements IMachine.IPAddresses
        Get
            Return String.Join(", ", From nic In NetworkInterface.GetAllNetworkInterfaces()
                                     From unicast In nic.GetIPProperties().UnicastAddresses
                                     Select ip = unicast.Address.ToString())
        End Get
    End Property

    Public ReadOnly Property ProcessID() As Integer Implements IMachine.ProcessID
        Get
            Return Process.GetCurrentProcess().Id
        End Get
    End Property

    Public Function GetMachineData() As String Implements IMachine.GetMachineData
        Return String.Format("Machine: {0}" & vbLf & "IP addresses: {1}" & vbLf & "Process ID: {2}", Name, IPAddresses, ProcessID)
    End Function

    Public Sub SendMeAMessage(ByVal client As IClient) Implements IMachine.SendMeAMessage
        client.ShowMessage("Hello from the Machine server on " & Name)
    End Sub
End Class

Module MachineServer
    Sub Main()
        ' Full type filtering lets the client hand over a reference to its own object.
        Dim formatter As New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
        Dim properties As New Hashtable From {{"port", 8085}}
        ChannelServices.RegisterChannel(New TcpChannel(properties, Nothing, formatter), False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(Machine), "Machine", WellKnownObjectMode.SingleCall)
        Console.WriteLine("Serving tcp://localhost:8085/Machine; Ctrl+C stops.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
