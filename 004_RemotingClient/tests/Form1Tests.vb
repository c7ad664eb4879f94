Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Runs the stand-in Machine server and the client's Form1 as the program starts it; needs a
''' display (Xvfb).
''' </summary>
Public Class ClientWindow
    Implements IDisposable

    ''' <summary>
    ''' Public so that tests can compare the process id the client shows with this process's Id.
    ''' </summary>
    Public ReadOnly Server As Process
    ''' <summary>
    ''' Created on the UI thread and touched from test threads only through Invoke and BeginInvoke.
    ''' </summary>
    Private window As Form

    Public Sub New()
        Server = Process.Start(New ProcessStartInfo("mono", "MachineServer.exe") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so the form cannot call the server before
        ' its channel is registered.
        Server.StandardOutput.ReadLine() ' printed once it serves
        Dim loaded As New ManualResetEvent(False)
        ' The form runs its own message loop on a separate STA thread, as Windows Forms needs.
        ' IsBackground keeps that thread from holding the test process open.
        Dim ui As New Thread(Sub()
                                 window = New Remoting_Client.Form1()
                                 AddHandler window.Load, Sub() loaded.Set()
                                 Application.Run(window)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ' The constructor returns only after the form's Load event, so window is set before any
        ' Click uses it.
        loaded.WaitOne()
    End Sub

    ''' <summary>Clicks the button, reads the message box that it opens and closes the box.</summary>
    Public Function Click(ByVal buttonName As String) As String
        ' BeginInvoke rather than Invoke, because the click opens a modal message box that holds
        ' the UI thread until it closes, and Invoke would wait for that.
        window.BeginInvoke(New MethodInvoker(AddressOf CType(window.Controls(buttonName), Button).PerformClick))
        Dim box As Form = Nothing
        ' Polls up to 400 times, 50 ms apart, so about 20 seconds, for the box to appear.
        For tries As Integer = 1 To 400
            box = OpenMessageBox()
            If box IsNot Nothing Then Exit For
            Thread.Sleep(50)
        Next
        Assert.NotNull(box)
        ' The text is read by reflection from the box's non-public instance field msgbox_text.
        Dim text As String = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        ' Waits until the box is gone, so the next Click cannot find this one.
        Do While OpenMessageBox() IsNot Nothing
            Thread.Sleep(50)
        Loop
        Return text
    End Function

    Private Shared Function OpenMessageBox() As Form
        ' ToArray copies the open forms first, so the search does not walk the collection while
        ' the UI thread opens or closes a form.
        Return Application.OpenForms.Cast(Of Form)().ToArray().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form through its own thread ends Application.Run there; the server is killed
        ' after that.
        window.Invoke(New MethodInvoker(AddressOf window.Close))
        Server.Kill()
    End Sub
End Class

''' <summary>
''' With IClassFixture, xUnit makes one ClientWindow for all tests in this class and disposes it
''' after the last one, so they share one server and one window.
''' </summary>
Public Class Form1Tests
    Implements IClassFixture(Of ClientWindow)

    Private ReadOnly client As ClientWindow

    Public Sub New(ByVal client As ClientWindow)
        Me.client = client
    End Sub

    <Fact>
    Public Sub MachineNameButtonShowsTheServersName()
        Assert.Equal(Environment.MachineName, client.Click("MachineButton"))
    End Sub

    <Fact>
    Public Sub AddressButtonShowsTheServersAddresses()
        ' Contains rather than Equal, because the server joins every address with commas.
        Assert.Contains("127.0.0.1", client.Click("AddressButton"))
    End Sub

    <Fact>
    Public Sub ProcessButtonShowsTheServersProcessId()
        Assert.Equal(client.Server.Id.ToString(), client.Click("ProcessButton"))
    End Sub

    <Fact>
    Public Sub EverythingButtonShowsTheMachineData()
        Dim data As String = client.Click("EverythingButton")
        Assert.Contains(Environment.MachineName, data)
        Assert.Contains("127.0.0.1", data)
        Assert.Contains(client.Server.Id.ToString(), data)
    End Sub

    <Fact>
    Public Sub MessageButtonShowsTheServersCallback()
        Assert.Equal("Hello from the Machine server on " & Environment.MachineName, client.Click("MessageButton"))
    End Sub
End Class
