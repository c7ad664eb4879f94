Imports Xunit
Imports Color = ExtendedConsole.ExtendedConsole.Color

Public Class ExtendedConsoleTests
    <Fact>
    Public Sub EachColourSetterKeepsTheOtherAndWriteLineRestoresBoth()
        Using ec As New ExtendedConsole()
            ec.BackgroundColor = Color.DarkBlue
            ec.ForegroundColor = Color.Yellow
            ' Reading the background back after the foreground was set checks that one setter
            ' leaves the other colour as it was.
            Assert.Equal(Color.DarkBlue, ec.BackgroundColor)
            ec.BackgroundColor = Color.Red
            Assert.Equal(Color.Yellow, ec.ForegroundColor)

            ' WriteLine with its own colours must afterwards put back the Yellow on Red that was
            ' set just before it.
            ec.WriteLine("coloured", Color.White, Color.DarkGreen)
            Assert.Equal(Color.Yellow, ec.ForegroundColor)
            Assert.Equal(Color.Red, ec.BackgroundColor)
        End Using
    End Sub

    <Fact>
    Public Sub TheTitleThatIsSetIsReadBack()
        Using ec As New ExtendedConsole()
            ec.Title = "Welcome to the Extended Console Sample"
            Assert.Equal("Welcome to the Extended Console Sample", ec.Title)
        End Using
    End Sub

    <Fact>
    Public Sub RowsAndColumnsComeFromTheInclusiveWindowRectangle()
        ' Where the output is no terminal the stand-in gives a window from (0, 0) to (79, 24).
        Using ec As New ExtendedConsole()
            ' The window corners are inclusive, so columns are 79 - 0 + 1 = 80 and rows are 24 - 0
            ' + 1 = 25.
            Assert.Equal(80S, ec.Columns)
            Assert.Equal(25S, ec.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub DisposeRestoresTheColoursFoundAtConstruction()
        ' before is never disposed; it only reads the colours. After ec is disposed, reading them
        ' again must give the same values, which shows that ec's Dispose put back what it found.
        Dim before As New ExtendedConsole()
        Dim foreground As Color = before.ForegroundColor, background As Color = before.BackgroundColor
        Using ec As New ExtendedConsole()
            ec.ForegroundColor = Color.Black
            ec.BackgroundColor = Color.Yellow
        End Using
        Assert.Equal(foreground, before.ForegroundColor)
        Assert.Equal(background, before.BackgroundColor)
    End Sub
End Class
