Imports Microsoft.Win32

''' <summary>
''' Launching a game (from -launch and as the hidden app), reloading after a file change, the
''' window state and bounds, and the file jobs, run through the program.
''' </summary>
<Collection("MainForm")>
Public Class LaunchTests
    ''' <summary>
    ''' Each test instance gets its own temp folder for scripts, tables and output files.
    ''' </summary>
    Private ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This is the key under HKEY_CURRENT_USER that launches write per-ROM display settings into.
    ''' </summary>
    Private Const Machine As String = "software\freeware\visual pinMAME"

    Public Sub New()
        Directory.CreateDirectory(Temp)
        ' With False, DeleteSubKeyTree does not throw when the key is absent, so every test starts
        ' with no key.
        Registry.CurrentUser.DeleteSubKeyTree(Machine, False)
    End Sub

    ''' <summary>A database of two games: Space Race with a ROM, Comet with a table path and an alternate program.</summary>
    Private Sub WriteGames(ByVal settings As String)
        WriteBaseFolder(settings)
        ' The second game is named by a table path and has no rom element, so launching it gives
        ' the registry nothing to write.
        WriteFile("Databases/Visual Pinball/Visual Pinball.xml",
            "<menu>" & vbLf &
            "<game name=""Space Race (Acme 1980)"">" & vbLf & "<description>Space Race (Acme 1980)</description>" & vbLf & "<rom>spcrace</rom>" & vbLf & "</game>" & vbLf &
            "<game name=""C:\Tables\Comet.vpx"">" & vbLf & "<description>Comet (Orbit 1985)</description>" & vbLf & "<alternateexe>" & Temp & "/run.exe</alternateexe>" & vbLf & "</game>" & vbLf &
            "</menu>" & vbLf)
    End Sub

    ''' <summary>Runs Main with the arguments; action runs once the window is up, then the window is closed.</summary>
    Private Shared Sub RunMain(ByVal action As Action(Of MainForm), ByVal ParamArray args As String())
        ' The timer fires once Main's message loop runs; it stops itself so the action runs once,
        ' then closes the window so Main can return.
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   action(AppConstants.MainForm)
                                   AppConstants.MainForm.Close()
                               End Sub
        timer.Start()
        Try
            MainForm.Main(args)
        Finally
            ' AppPaths holds shared values that Main sets from its arguments; they are reset so a
            ' later test does not start in launch mode or with this table.
            timer.Dispose()
            AppPaths.LaunchMode = False
            AppPaths.TableName = ""
            AppPaths.GameName = ""
            AppPaths.DmdArea = New Drawing.Rectangle()
        End Try
    End Sub

    ''' <summary>
    ''' The script can be set as a system's program so its output records how it was called; chmod
    ''' makes it executable for /bin/sh.
    ''' </summary>
    Private Function Script(ByVal name As String, ByVal body As String) As String
        Dim file As String = Path.Combine(Temp, name)
        IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & body & vbLf)
        Process.Start("chmod", "+x " & file).WaitForExit()
        Return file
    End Function

    <Fact>
    Public Sub LaunchRunsTheSystemsProgramOnTheTableFileAndWritesTheDmdPlacement()
        Dim tables As String = Path.Combine(Temp, "Tables")
        Directory.CreateDirectory(tables)
        IO.File.WriteAllText(Path.Combine(tables, "Space Race (Acme 1980).vpx"), "")
        Dim output As String = Path.Combine(Temp, "launched.txt")
        ' These lines go right after Enabled=true in the system section; with sh -c, $0 is the
        ' first argument after the command string, which is the table file the program appends.
        WriteGames(VisualPinballOnly.Replace("Enabled=true", "Enabled=true" & vbLf & "tablepath=" & tables & vbLf & "Executable=/bin/sh" & vbLf &
                   "WorkingPath=" & Temp & vbLf & "Parameters=-c ""echo $0 > " & output & """"))
        Dim dmd As Drawing.Rectangle
        ' The DMD screen bounds are captured while the window is up so they can be compared with
        ' the registry after Main returns.
        RunMain(Sub(form) dmd = MainHost.Screens.Dmd.Bounds, "-launch", "Space Race (Acme 1980)", "Space Race")

        ' The table file is tablepath, a backslash, the game name and .vpx.
        Assert.Equal(tables & "\Space Race (Acme 1980).vpx", IO.File.ReadAllText(output).Trim())
        ' The same placement is expected under the game's ROM key spcrace and under the default
        ' key.
        For Each key As String In {"spcrace", "default"}
            Using values As RegistryKey = Registry.CurrentUser.OpenSubKey(Machine & "\" & key)
                Assert.Equal(dmd.Left, values.GetValue("dmd_pos_x"))
                Assert.Equal(dmd.Top, values.GetValue("dmd_pos_y"))
                Assert.Equal(dmd.Width, values.GetValue("dmd_width"))
                Assert.Equal(dmd.Height, values.GetValue("dmd_height"))
                Assert.Equal(1, values.GetValue("cabinet_mode"))
                Assert.Equal(0, values.GetValue("rol"))
                Assert.Equal(0, values.GetValue("autoror"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub LaunchFindsTheGameByDescriptionAndRunsItsAlternateProgramWithoutARomNothingForAnUnknownGame()
        Dim output As String = Path.Combine(Temp, "launched.txt")
        ' The run.exe script writes its arguments to the output file; the database names it as
        ' Comet's alternate program.
        Script("run.exe", "echo ""$@"" > " & output)
        WriteGames(VisualPinballOnly.Replace("Enabled=true", "Enabled=true" & vbLf & "Executable=/bin/false" & vbLf & "Parameters=--table"))
        RunMain(Sub(form) Return, "-launch", "Comet", "Comet (Orbit 1985)")
        ' The alternate program runs in place of Executable=/bin/false, with Parameters first and
        ' then the game name, which here is the table path.
        Assert.Equal("--table C:\Tables\Comet.vpx", IO.File.ReadAllText(output).Trim())
        ' Without a ROM, not even the parent registry key is created.
        Assert.Null(Registry.CurrentUser.OpenSubKey(Machine))

        IO.File.Delete(output)
        ' An unknown game runs nothing and only logs both arguments.
        RunMain(Sub(form) Return, "-launch", "Nothing", "Nothing")
        Assert.False(IO.File.Exists(output))
        Assert.Contains("No game to launch: Nothing Nothing", IO.File.ReadAllText(Path.Combine(BaseFolder, "LOG", "log.txt")))
    End Sub

    <Fact>
    Public Sub CreateVideosAllWithoutAnFfmpegFolderSetsItsFlagsAndStarts()
        WriteGames(VisualPinballOnly)
        ' The window must be shown during the run, and the flags set from the switch stay set
        ' after Main returns.
        RunMain(Sub(form) Assert.True(form.Visible), "-createVideosall", "Comet", "Comet", "Comet (Orbit 1985)", "yes")
        Assert.True(AppPaths.CreateVideos AndAlso AppPaths.ReencodeAll AndAlso AppPaths.DeleteExisting)
        ' No ffmpeg folder is configured, so FfmpegPath stays empty.
        Assert.Equal("", AppPaths.FfmpegPath)
        ' CreateVideos and ReencodeAll are shared values, so they are cleared for the tests that
        ' follow.
        AppPaths.CreateVideos = False
        AppPaths.ReencodeAll = False
    End Sub

    <Fact>
    Public Sub TheHiddenAppRunsItsOwnProgramAndTheListComesBack()
        Dim output As String = Path.Combine(Temp, "app.txt")
        ' With x as $0 and nothing after it, $# counts 0, so "tools 0" shows the hidden app was
        ' run with no added arguments.
        WriteBaseFolder(VisualPinballOnly & "[App_Tools]" & vbLf & "name=Tools" & vbLf & "Executable=/bin/sh" & vbLf & "Parameters=-c ""echo tools $# > " & output & """ x" & vbLf)
        Run(Sub(form)
                ' Tools matches the name= value of [App_Tools]; RunHiddenSession is private, so it
                ' is called through reflection.
                SetField(form, "HiddenAppKey", "Tools")
                CallMethod(form, "RunHiddenSession")
                ' When the session ends, the list must be back with both games and Comet first.
                Assert.Equal(2, form.GameCount)
                Assert.Equal("Comet (Orbit 1985)", form.GameList(0).Description)
            End Sub)
        Assert.Equal("tools 0", IO.File.ReadAllText(output).Trim())
    End Sub

    <Fact>
    Public Sub AChangedDatabaseIsLoadedAgain()
        WriteBaseFolder(VisualPinballOnly)
        ' Building the MainForm directly does not return until the window closes, so the database
        ' edit and the close both happen in the timer.
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        Dim ticks As Integer = 0
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   ' The first tick adds a third game to the database on disk;
                                   ' later ticks wait for a count of 3 and give up at tick 50,
                                   ' about 10 seconds in.
                                   If ticks = 1 Then
                                       Dim database As String = Path.Combine(BaseFolder, "Databases", "Visual Pinball", "Visual Pinball.xml")
                                       IO.File.WriteAllText(database, IO.File.ReadAllText(database).Replace("</menu>", "<game name=""Nova (Acme 1990)"">" & vbCrLf & "</game>" & vbCrLf & "</menu>"))
                                   ElseIf AppConstants.MainForm.GameCount = 3 OrElse ticks = 50 Then
                                       timer.Stop()
                                       AppConstants.MainForm.Close()
                                   End If
                               End Sub
        timer.Start()
        Dim program As New MainForm()
        timer.Dispose()
        Assert.Equal(3, program.GameCount)
        Assert.Contains("3 games loaded after a change", IO.File.ReadAllText(Path.Combine(BaseFolder, "LOG", "log.txt")))
    End Sub

    <Fact>
    Public Sub AWindowedRunKeepsItsBoundsAFullScreenRunDoesNot()
        WriteBaseFolder(VisualPinballOnly & "[Display]" & vbLf & "Windowed=true" & vbLf)
        ' With Windowed=true the bounds are stored on close as width, height, x and y: 640, 480,
        ' 10 and 20.
        Run(Sub(form) form.Bounds = New Drawing.Rectangle(10, 20, 640, 480))
        Dim settings As ConfigStore = AppConstants.MainForm.ConfigReader
        Assert.Equal("640 480 10 20", String.Join(" ", {"WindowWidth", "WindowHeight", "WindowX", "WindowY"}.Select(Function(key) settings.ReadString("Display", key, ""))))

        ' With the same bounds but no Windowed setting, no WindowWidth is stored.
        WriteBaseFolder(VisualPinballOnly)
        Run(Sub(form) form.Bounds = New Drawing.Rectangle(10, 20, 640, 480))
        Assert.Equal("", AppConstants.MainForm.ConfigReader.ReadString("Display", "WindowWidth", ""))
    End Sub

    <Fact>
    Public Sub ExtractsWith7zaAndDeletesAFolderTree()
        Dim output As String = Path.Combine(Temp, "7za.txt")
        ' The program looks for the extractor in its own folder, so the recording script is copied
        ' there under that name.
        Dim extractor As String = Path.Combine(BaseFolder, "7za.exe")
        Dim tree As String = Path.Combine(Temp, "tree")
        Directory.CreateDirectory(Path.Combine(tree, "a", "b"))
        IO.File.WriteAllText(Path.Combine(tree, "a", "b", "locked.txt"), "")
        ' The read-only file two levels down must not keep the tree from being removed.
        IO.File.SetAttributes(Path.Combine(tree, "a", "b", "locked.txt"), FileAttributes.ReadOnly)
        IO.File.WriteAllText(Path.Combine(tree, "top.txt"), "")
        WriteBaseFolder(VisualPinballOnly)
        Try
            ' Each call appends one line to the output file: its arguments, then the working
            ' folder.
            IO.File.Copy(Script("7za", "echo ""$@"" $(pwd) >> " & output), extractor, True)
            Run(Sub(form)
                    ' True must run the e command and False the x command, both with -bd -y, the
                    ' archive, and Temp as the working folder.
                    Assert.True(CBool(CallMethod(form, "ExtractArchive", "/x/tables.7z", Temp, True)))
                    Assert.True(CBool(CallMethod(form, "ExtractArchive", "/x/tables.7z", Temp, False)))
                    IO.File.Delete(extractor)
                    ' With the extractor gone, the call returns False and nothing is recorded.
                    Assert.False(CBool(CallMethod(form, "ExtractArchive", "/x/tables.7z", Temp, True)))
                    ' The tree is passed in the \\-prefixed, backslash form that the program uses
                    ' for its own paths.
                    CallMethod(form, "DeleteDirectoryTree", "\\" & tree.Replace("/", "\"))
                End Sub)
        Finally
            IO.File.Delete(extractor)
        End Try
        Assert.Equal({"e -bd -y /x/tables.7z " & Temp, "x -bd -y /x/tables.7z " & Temp}, IO.File.ReadAllLines(output))
        Assert.False(Directory.Exists(tree))
    End Sub
End Class
