Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Imports RemoteInterfaces

Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Port 8086 makes this client channel also listen, which lets the server call back into
        ' objects passed to it by reference. rejectRemoteRequests limits that listener to
        ' connections from this machine.
        Dim channelProperties As New Hashtable()
        channelProperties("port") = 8086
        channelProperties("rejectRemoteRequests") = True
        Dim objChannel As New TcpChannel(channelProperties, Nothing, Nothing)
        ChannelServices.RegisterChannel(objChannel)

        Dim typeMachine As Type = GetType(IMachine)
        RemotingConfiguration.RegisterWellKnownClientType(typeMachine, "tcp://localhost:8085/Machine")
    End Sub

    Private Sub MachineButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MachineButton.Click
        ' Get Server Object
        Dim server As IMachine = CType(Activator.GetObject(GetType(IMachine), "tcp://localhost:8085/Machine"), IMachine)
        MsgBox(server.Name)
    End Sub

    Private Sub AddressButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddressButton.Click
        Dim server As IMachine = CType(Activator.GetObject(GetType(IMachine), "tcp://localhost:8085/Machine"), IMachine)
        MsgBox(server.IPAddresses)

    End Sub

    Private Sub ProcessButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProcessButton.Click
        Dim server As IMachine = CType(Activator.GetObject(GetType(IMachine), "tcp://localhost:8085/Machine"), IMachine)
        MsgBox(server.ProcessID)

    End Sub

    Private Sub EverythingButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EverythingButton.Click
        Dim server As IMachine = CType(Activator.GetObject(GetType(IMachine), "tcp://localhost:8085/Machine"), IMachine)
        MsgBox(server.GetMachineData.ToString)
    End Sub

    Private Sub MessageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MessageButton.Click
        Dim server As IMachine = CType(Activator.GetObject(GetType(IMachine), "tcp://localhost:8085/Machine"), IMachine)
        Dim mc As MyClient = New MyClient
        server.SendMeAMessage(mc)

    End Sub
End Class
