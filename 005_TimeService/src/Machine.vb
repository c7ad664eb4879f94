Namespace TimeService

  Public Class Machine
    Private _name As String

    Public ReadOnly Property Name()
      Get
        Return _name
      End Get
    End Property

    Sub New(ByVal machineName As String)
      _name = machineName
    End Sub

    ''' <summary>
    ''' Sets this machine's clock through WMI. Only a nonzero result is logged, and if WMI returns
    ''' no operating system instance, res stays 0 and nothing is logged.
    ''' </summary>
    Sub SetDateTime(ByVal LocalDateTime As DateTime)

      Dim CurrTime As DateTime = Now
      Dim res As UInt32

      Dim local As String = String.Format("\\{0}\root\CIMV2", _name)

      Dim os As WMI.OperatingSystem
      Dim o As WMI.OperatingSystem.OperatingSystemCollection = WMI.OperatingSystem.GetInstances(New System.Management.ManagementScope(local), "")

      ' Will only return one instance
      For Each os In o
        Dim s = Left(os.Version, 3)
        Select Case s
          Case "5.1" ' XP takes longer to set the time.  Need to account for that
            Dim dTimeSpan As TimeSpan
            Dim t As DateTime = Now
            ' Adds the time spent on the WMI query. For example, if the query took 2 seconds,
            ' 10:00:00 becomes 10:00:02.
            dTimeSpan = t.Subtract(CurrTime)
            LocalDateTime = LocalDateTime.Add(dTimeSpan)
            res = os.SetDateTime(LocalDateTime)
          Case Else
            res = NetSetTime()
        End Select
      Next

      If res <> 0 Then
        LogEvent(String.Format("Error Setting Time on {0}. Error Code = {1}", _name, res), EventLogEntryType.Error)
      End If
    End Sub

    Private Function NetSetTime() As UInt32

      Dim local As String = "\\" & _name & "\root\CIMV2"
      Dim returnvalue As UInt32
      Dim hostName As String = System.Net.Dns.GetHostName()
      Dim rc As UInt32

      ' Runs NET TIME on the machine _name names, so that it sets its clock from the service's host.
      ' Returns the Process.Create result code, which SetDateTime treats as a failure when it is
      ' nonzero. The scope is shared by all machines, so one machine at a time uses it.
      SyncLock GetType(WMI.Process)
        WMI.Process.StaticScope = New System.Management.ManagementScope(local)
        rc = WMI.Process.Create(String.Format("NET TIME \\{0} /SET /Y", hostName), "", Nothing, returnvalue)
      End SyncLock

      Return rc

    End Function

  End Class
End Namespace
