''' <summary>
''' Names the console control signals passed to the registered handler.
''' </summary>
Public Enum ConsoleEventKey
	CTRL_C = 0
	CTRL_BREAK = 1
	CTRL_CLOSE = 2
	CTRL_LOGOFF = 5
	CTRL_SHUTDOWN = 6
End Enum
