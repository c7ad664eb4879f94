''' <summary>
''' Demonstrates both classes: it sets the title, prints lines in custom and changed default colors,
''' shows the window and buffer sizes and the marshalled sizes of the interop structures, then waits
''' for Q or end of input while OnControlKeys reports control signals.
''' </summary>
Module Module1
	Dim ec As ExtendedConsole = New ExtendedConsole()
	''' <summary>
	''' WithEvents lets the Handles clause below subscribe, and construction registers the native
	''' handler as soon as the module initializes.
	''' </summary>
	Dim WithEvents cnslEvents As ConsoleControlEvents = New ConsoleControlEvents()
	Sub Main()
		ec.Title = "Welcome to the Extended Console Sample"

		Console.WriteLine("This is the default setting")
		ec.WriteLine("Blue on DarkRed", ExtendedConsole.Color.Blue, ExtendedConsole.Color.DarkRed)
		Console.WriteLine("This is the default setting")
		ec.WriteLine("White on DarkGreen", ExtendedConsole.Color.White, ExtendedConsole.Color.DarkGreen)

		Console.WriteLine("Setting the colors to Black on Yellow")
		ec.ForegroundColor = ExtendedConsole.Color.Black
		ec.BackgroundColor = ExtendedConsole.Color.Yellow

		Console.WriteLine("See?")
		Console.WriteLine("This is the default now...")

		Console.WriteLine("Window Settings")
		Console.WriteLine("Rows = {0}, Columns = {1}", ec.Rows, ec.Columns)
		Console.WriteLine("Buffer Settings")
		Console.WriteLine("Rows = {0}, Columns = {1}", ec.BufferRows, ec.BufferColumns)

		Dim quit As Boolean = False
		Dim probe As ExtendedConsole.CONSOLE_SCREEN_BUFFER_INFO = Nothing
		Dim probe2 As ExtendedConsole.CONSOLE_SCREEN_BUFFER_INFO2 = Nothing

		' Prints the marshalled byte sizes so the nested and flat buffer-info layouts can be
		' compared.
		Console.WriteLine(System.Runtime.InteropServices.Marshal.SizeOf(probe))
		Console.WriteLine(System.Runtime.InteropServices.Marshal.SizeOf(probe2))
		Console.WriteLine(System.Runtime.InteropServices.Marshal.SizeOf(New ExtendedConsole.COORDS()))
		Console.WriteLine(System.Runtime.InteropServices.Marshal.SizeOf(New ExtendedConsole.SMALL_RECT()))

		Do Until quit
			Dim line As String
			line = Console.ReadLine()
			' ReadLine gives Nothing at end of input, which ends the loop as Q does.
			If Not line Is Nothing Then
				If line.ToUpper() = "Q" Then quit = True
			Else
				quit = True
			End If
		Loop

	End Sub

	Public Sub OnControlKeys(ByVal sender As Object, ByVal e As ControlEventArgs) Handles cnslEvents.ConsoleEvent
		Console.WriteLine("You hit " + e.Key.ToString)
		' Only Ctrl+Break is cancelled, which keeps the program running; other signals return 0
		' and pass on to the next handler, which by default ends the process.
		If e.Key = ConsoleEventKey.CTRL_BREAK Then e.Cancel = True
	End Sub
End Module
