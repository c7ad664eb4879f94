''' <summary>
''' Wraps Win32 console calls on the standard output handle to read and change the title, the text
''' colors and the window and buffer sizes. Every color read or write goes through the private
''' Attributes property, which queries the screen buffer each time. The foreground sits in the low
''' four bits of the attribute word and the background in the next four. The constructor saves the
''' starting attributes, and Dispose writes them back, restoring the console's original colors.
''' </summary>
Public Class ExtendedConsole
	Implements IDisposable

	#Region "API Stuff"
	' Windows API Functions and Structures 
	Private Declare Function GetStdHandle Lib "kernel32.dll" (ByVal nStdHandle As StandardHandle) As IntPtr

	Private Declare Function SetConsoleTextAttribute Lib "kernel32.dll" (ByVal hConsoleOutput As IntPtr, ByVal wAttributes As Short) As Boolean

	''' <summary>
	''' The structure is filled in by native code through ByRef, so its field layout must match the
	''' native one.
	''' </summary>
	Private Declare Function GetConsoleScreenBufferInfo Lib "kernel32.dll" (ByVal hConsoleOutput As IntPtr, ByRef lpConsoleScreenBufferInfo As CONSOLE_SCREEN_BUFFER_INFO) As Boolean

	Private Declare Unicode Function SetConsoleTitleW Lib "kernel32.dll" (ByVal consoleTitle As String) As Boolean

	Private Declare Unicode Function GetConsoleTitleW Lib "kernel32.dll" (ByVal lpConsoleTitle As System.Text.StringBuilder, ByVal nSize As Integer) As UInteger

	''' <summary>
	''' Values use the foreground bit layout (blue 1, green 2, red 4, intensity 8); the background
	''' setter shifts them up four bits, so one enum serves both.
	''' </summary>
	Public Enum Color As Short
		White = &H2 Or &H4 Or &H1 Or &H8
		Gray = &H1 Or &H2 Or &H4
		Red = &H4 Or &H8
		Blue = &H1 Or &H8
		Green = &H2 Or &H8
		Yellow = &H4 Or &H2 Or &H8
		Black = &H0
		DarkRed = &H4
		DarkBlue = &H1
		DarkGreen = &H2
		DarkYellow = &H4 Or &H2
	End Enum

	<FlagsAttribute()> _
	Private Enum ConsoleAttribute
		FOREGROUND_MASK = &HF
		FOREGROUND_BLUE = &H1
		FOREGROUND_GREEN = &H2
		FOREGROUND_RED = &H4
		FOREGROUND_INTENSITY = &H8
		BACKGROUND_MASK = &HF0
		BACKGROUND_BLUE = &H10
		BACKGROUND_GREEN = &H20
		BACKGROUND_RED = &H40
		BACKGROUND_INTENSITY = &H80
	End Enum

	Private Enum StandardHandle
		InputHandle = -10
		OutputHandle = -11
		ErrorHandle = -12
	End Enum

	''' <summary>
	''' Follows the native layout: a COORDS for the buffer size, an Integer holding the cursor's two
	''' shorts, the attribute word, the visible window rectangle and an Integer for the maximum
	''' window size.
	''' </summary>
	Public Structure CONSOLE_SCREEN_BUFFER_INFO
		Public dwSize As COORDS
		Public dwCursorPosition As Integer
		Public wAttributes As Short
		Public srWindow As SMALL_RECT
		Public dwMaximumWindowSize As Integer
	End Structure

	''' <summary>
	''' Flat variant with scalar fields in place of the nested structures; Module1 prints its
	''' marshalled size next to the nested version's.
	''' </summary>
	<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)> _
	Public Structure CONSOLE_SCREEN_BUFFER_INFO2
		Public dwSize As Integer
		Public dwCursorPosition As Integer
		Public wAttributes As Short
		Public srWindow As Long
		Public dwMaximumWindowSize As Integer
	End Structure

	Public Structure COORDS
		Public x As Short
		Public y As Short
	End Structure

	Public Structure SMALL_RECT
		Public Left As Short
		Public Top As Short
		Public Right As Short
		Public Bottom As Short
	End Structure
#End Region

	' we need to hold our handle
	Private outputHandle As IntPtr

	Public Sub New()
		outputHandle = GetStdHandle(StandardHandle.OutputHandle)
		' Needs outputHandle to be set first, because Attributes reads from it; the snapshot is
		' what Dispose restores.
		m_Attributes = Attributes
	End Sub

	Private m_Attributes As Short

	' setter and getters for Console Title
	Public Property Title() As String
		Get
			Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
			sb.Capacity = 256
			' Reads at most 256 characters into the builder; the returned length is not checked.
			GetConsoleTitleW(sb, 256)
			Return sb.ToString
		End Get
		Set(ByVal value As String)
			SetConsoleTitleW(value)

		End Set
	End Property


	' Get the Foreground color of the console
	Private Function GetConsoleFgColor() As Color
		Dim attr As Short = 0
		attr = Attributes
		' Keeps only the foreground bits; for example, attributes &H1E (Yellow on DarkBlue) give
		' &HE, which is Yellow.
		attr = attr And ConsoleAttribute.FOREGROUND_MASK
		Return attr
	End Function

	' Get the Background color of the console
	Private Function GetConsoleBgColor() As Color
		Dim attr As Short = 0
		attr = Attributes
		attr = attr And ConsoleAttribute.BACKGROUND_MASK
		' Integer division by &H10 shifts the background bits down into the Color range; &H1E And
		' &HF0 is &H10, and &H10 \ &H10 is 1, DarkBlue.
		Return attr \ &H10
	End Function

	' Sets the foreground color of the console, without zapping the background
	Private Sub SetConsoleFgColor(ByVal c As Color)
		Dim attr As Short = 0
		attr = Attributes
		' Clears the foreground bits and keeps the background; with &H1E and Red (&HC), this gives
		' &H10, and the OR below gives &H1C.
		attr = attr And Not ConsoleAttribute.FOREGROUND_MASK
		attr = attr Or c
		SetConsoleTextAttribute(outputHandle, attr)
	End Sub

	' Sets the background color of the console, without zapping the foreground color
	Private Sub SetConsoleBgColor(ByVal c As Color)
		Dim attr As Short = 0
		attr = Attributes
		attr = attr And Not ConsoleAttribute.BACKGROUND_MASK
		' Multiplying by &H10 moves the color into bits 4 to 7; DarkRed (&H4) becomes &H40, and
		' White (&HF) becomes &HF0, which still fits in a Short.
		attr = attr Or (c * &H10)
		SetConsoleTextAttribute(outputHandle, attr)
	End Sub

	' Get/set the current Console colors
	Private Property Attributes() As Short
		Get
			Dim probe As CONSOLE_SCREEN_BUFFER_INFO = Nothing
			' Queried on every read rather than cached, so the value reflects color changes made
			' since construction, including changes made outside this class.
			GetConsoleScreenBufferInfo(outputHandle, probe)
			Return probe.wAttributes
		End Get
		Set(ByVal value As Short)
			SetConsoleTextAttribute(outputHandle, value)
		End Set
	End Property

	Public Property ForegroundColor() As Color
		Get
			Return GetConsoleFgColor()
		End Get
		Set(ByVal value As Color)
			SetConsoleFgColor(value)
		End Set
	End Property

	Public Property BackgroundColor() As Color
		Get
			Return GetConsoleBgColor()
		End Get
		Set(ByVal value As Color)
			SetConsoleBgColor(value)
		End Set
	End Property

	Public ReadOnly Property BufferColumns() As Short
		Get
			Dim probe As CONSOLE_SCREEN_BUFFER_INFO = Nothing
			GetConsoleScreenBufferInfo(outputHandle, probe)
			' Buffer dimensions can exceed the visible window, because the buffer also holds the
			' scrollback.
			Return probe.dwSize.x
		End Get
	End Property

	Public ReadOnly Property BufferRows() As Short
		Get
			Dim probe As CONSOLE_SCREEN_BUFFER_INFO = Nothing
			GetConsoleScreenBufferInfo(outputHandle, probe)
			Return probe.dwSize.y
		End Get
	End Property

	Public ReadOnly Property Columns() As Short
		Get
			Dim probe As CONSOLE_SCREEN_BUFFER_INFO = Nothing
			GetConsoleScreenBufferInfo(outputHandle, probe)
			' The window rectangle's edges are inclusive, hence the +1; Left 0 and Right 79 give
			' 80 columns.
			Return probe.srWindow.Right - probe.srWindow.Left + 1S
		End Get
	End Property

	Public ReadOnly Property Rows() As Short
		Get
			Dim probe As CONSOLE_SCREEN_BUFFER_INFO = Nothing
			GetConsoleScreenBufferInfo(outputHandle, probe)
			Return probe.srWindow.Bottom - probe.srWindow.Top + 1S
		End Get
	End Property

	Public Sub WriteLine(ByVal value As String, ByVal fgColor As Color, ByVal bgColor As Color)
		Dim CurrentBgColor, CurrentFgColor As Color
		CurrentFgColor = ForegroundColor
		CurrentBgColor = BackgroundColor
		ForegroundColor = fgColor
		' Each setter re-reads the current attributes, so setting the background keeps the
		' foreground that was just set.
		BackgroundColor = bgColor
		Console.WriteLine(value)
		' Puts back the colors read before the write, so only this line uses the requested colors.
		ForegroundColor = CurrentFgColor
		BackgroundColor = CurrentBgColor
	End Sub

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
	End Sub


	Public Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then System.GC.SuppressFinalize(Me)
		' Writes back the colors captured in the constructor, undoing every color change made
		' since; calling it again simply writes them again.
		Attributes = m_Attributes
	End Sub
End Class
