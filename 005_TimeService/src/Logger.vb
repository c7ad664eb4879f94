' Writes entries to a Windows event log, registering the source under the Utilities log on first
' use and then reusing one shared writer.
Imports System.Diagnostics
Namespace TimeService
  Public Module Logger

    Private _log As EventLog
    Private Sub StartLogging()
      ' Registering a source that already exists throws, so the check comes first.
      If Not EventLog.SourceExists("TimeService") Then
        EventLog.CreateEventSource("TimeService", "Utilities")
      End If

      _log = New EventLog("Utilities")
      _log.Source = "TimeService"
      _log.Log = ""
    End Sub

    Public Sub LogEvent(ByVal message As String, ByVal type As EventLogEntryType)
      If _log Is Nothing Then StartLogging()
      _log.WriteEntry(message, type)
    End Sub
  End Module
End Namespace
