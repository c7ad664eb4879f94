''' <summary>
''' Hooks console control signals: the constructor registers a delegate with Windows, each signal
''' raises ConsoleEvent, and Dispose unregisters that same delegate.
''' </summary>
Public Class ConsoleControlEvents
	Implements IDisposable

	#Region "API Stuff for Ctrl Events"
	Private Delegate Function ControlHandler(ByVal key As ConsoleEventKey) As Integer
	''' <summary>
	''' Held in a field so the delegate handed to native code is not collected while it is
	''' registered.
	''' </summary>
	Private eventHandler As ControlHandler
	Public Delegate Sub ControlEventHandler(ByVal sender As Object, ByVal e As ControlEventArgs)
	Public Event ConsoleEvent As ControlEventHandler

	Private Declare Function SetConsoleCtrlHandler Lib "kernel32.dll" (ByVal e As ControlHandler, ByVal add As Boolean) As Boolean
	#End Region

	Public Sub New()
		eventHandler = New ControlHandler(AddressOf OnConsoleEvent)
		SetConsoleCtrlHandler(eventHandler, True)
	End Sub

	Protected Function OnConsoleEvent(ByVal eventKey As ConsoleEventKey) As Integer
		Dim args As New ControlEventArgs(eventKey)
		RaiseEvent ConsoleEvent(Me, args)
		' A nonzero return tells Windows the signal is handled, so later handlers, including the
		' default one that ends the process, are skipped.
		If args.Cancel Then Return 1
		Return 0
	End Function

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
	End Sub

	Public Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then System.GC.SuppressFinalize(Me)

		If Not eventHandler Is Nothing Then
			SetConsoleCtrlHandler(eventHandler, False)
			eventHandler = Nothing
		End If
	End Sub
End Class
