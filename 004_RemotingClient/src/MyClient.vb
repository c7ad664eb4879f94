Imports RemoteInterfaces

''' <summary>
''' Passed to the server by reference, so its messages are shown in this client.
''' </summary>
Public Class MyClient
    Inherits MarshalByRefObject
    Implements IClient

    Public Sub ShowMessage(ByVal message As String) Implements IClient.ShowMessage
        MsgBox(message)
    End Sub
End Class
