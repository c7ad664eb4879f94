''' <summary>
''' The remote Machine object that the Remoting Client calls at tcp://localhost:8085/Machine.
''' The client and the server both load this assembly.
''' </summary>
Public Interface IMachine
    ReadOnly Property Name() As String
    ReadOnly Property IPAddresses() As String
    ReadOnly Property ProcessID() As Integer
    Function GetMachineData() As String
    ''' <summary>The server calls back into the client's object with a message.</summary>
    Sub SendMeAMessage(ByVal client As IClient)
End Interface

''' <summary>
''' The client's object that the server calls back through the client's own channel.
''' </summary>
Public Interface IClient
    Sub ShowMessage(ByVal message As String)
End Interface
