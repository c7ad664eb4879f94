Imports System.net.Sockets
Imports System.Runtime.Remoting
Namespace TimeService

  ''' <summary>
  ''' Derives from MarshalByRefObject so remoting can pass it by reference, and calls then run
  ''' inside the service process.
  ''' </summary>
  Public Class Time
    Inherits MarshalByRefObject
    Implements TimeLib.ITime

    Private _localhost

    Public Sub New()

      _localhost = New Machine("localhost")
    End Sub

    Public Enum Status
      Listening
      Connected
    End Enum

    Public Sub Update() Implements TimeLib.ITime.Update

      ' Synchronize the local service with a server from the NIST
      ' SEE: http://tf.nist.gov/service/time-servers.htm

      Dim client As New TcpClient
      Dim stream As NetworkStream

      Dim data(3) As Byte
      Dim bytesRead As Int32
      Dim remoteTime As Long

      Try
        ' Start the socket connection
        client.Connect("time.nist.gov", 37)

        stream = client.GetStream()

        If stream.CanRead Then
          ' Read Four Bytes
          bytesRead = stream.Read(data, 0, 4)
          If bytesRead = 4 Then
            ' Convert to a number
            Array.Reverse(data)
            remoteTime = BitConverter.ToUInt32(data, 0)

            ' Convert number to a date time.
            ' Since we are only accurate to seconds, ignore milliseconds
            Dim datTime As DateTime
            datTime = New DateTime(1900, 1, 1, 0, 0, 0)
            ' The count is taken as UTC, and ToLocalTime converts it for the local clock.
            datTime = datTime.AddSeconds(remoteTime)

            System.Diagnostics.Trace.WriteLine(datTime.ToLocalTime)

            ' Set the time on the local machine
            _localhost.SetDateTime(datTime.ToLocalTime)

            LogEvent("Successfully Set the time on the local machine to " & datTime.ToLocalTime, EventLogEntryType.Information)
          Else
            LogEvent("Unable to Set the time on the local machine to the time on server time.nist.gov", EventLogEntryType.Error)
          End If
        End If

      Catch e As Exception
        LogEvent(String.Format("Unable to Update the Time on the Server. Error : {0}", e.Message), EventLogEntryType.Error)
      Finally
        If Not stream Is Nothing Then stream.Close()
        client.Close()
      End Try

    End Sub

    Public Function CurrentTime() As Date Implements TimeLib.ITime.CurrentTime
      Return Date.Now
    End Function

  End Class
End Namespace
