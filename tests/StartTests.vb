''' <summary>
''' Each test writes a fresh base folder and runs the program on it. The first test checks that only
''' the two enabled games load, that the main and DMD windows are visible while running, and that
''' the log records the load and the close. The other two give an exit program that has /bin/sh
''' write into a unique temporary file. With -launchonexit, Main runs that program and no main
''' window is set. Otherwise the file appears only after the front end has closed.
''' </summary>
<Collection("MainForm")>
Public Class StartTests
    <Fact>
    Public Sub StartsLoadsTheListShowsTheWindowsAndCloses()
        WriteBaseFolder(VisualPinballOnly)
        Dim seen As Boolean = False
        Run(Sub(form)
                Assert.True(form.Visible)
                Assert.Equal(2, form.GameCount)
                Assert.True(MainHost.Screens.Dmd.Visible)
                seen = True
            End Sub)
        Assert.True(seen)
        ' Read after Run returns, because the closing line is written while the program shuts
        ' down.
        Dim log As String = IO.File.ReadAllText(Path.Combine(BaseFolder, "LOG", "log.txt"))
        Assert.Contains("2 games loaded", log)
        Assert.Contains("Closing", log)
    End Sub

    <Fact>
    Public Sub LaunchOnExitRunsTheExitProgramWithoutAWindow()
        Dim output As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' With sh -c, the words after the command string become $0 and $1, so the file must hold
        ' "first second" in that order.
        WriteBaseFolder("[ExitProgram]" & vbLf & "Executable=/bin/sh" & vbLf & "WorkingPath=" & Path.GetTempPath() & vbLf &
                        "Parameters=-c ""echo $0 $1 > " & output & """ first second" & vbLf)
        AppConstants.MainForm = Nothing
        MainForm.Main({"-launchonexit"})
        Assert.Null(AppConstants.MainForm)
        Assert.Equal("first second", IO.File.ReadAllText(output).Trim())
    End Sub

    <Fact>
    Public Sub ClosingTheFrontEndStartsTheExitProgram()
        Dim output As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        WriteBaseFolder(VisualPinballOnly & "[ExitProgram]" & vbLf & "Executable=/bin/sh" & vbLf & "Parameters=-c ""echo done > " & output & """" & vbLf)
        ' Checked while the window is still up: the exit program must not have run yet.
        Run(Sub(form) Assert.False(IO.File.Exists(output)))
        Dim waited As Integer = 0
        ' Polls every 200 ms for up to 20 seconds, because the exit program writes the file after
        ' Run has returned.
        Do While Not IO.File.Exists(output) AndAlso waited < 20000
            Threading.Thread.Sleep(200)
            waited += 200
        Loop
        Assert.Equal("done", IO.File.ReadAllText(output).Trim())
    End Sub
End Class
