Partial Public Class MainForm

#Region "Start"
    ''' <summary>The watcher that raises ConfigChanged when the settings change.</summary>
    Private SettingsWatcher As IO.FileSystemWatcher

    ''' <summary>
    ''' The program's run: sets up the window, the render context, the game list, the selected game's
    ''' table video and DMD window, audio, input and the handlers, then draws and pumps the window's
    ''' messages until it is closed.
    ''' </summary>
    Private Sub RunFrontEnd()
        InitializeComponent()
        AppConstants.MainForm = Me
        EnsureDirectory(AppPaths.AppDirectory & "\LOG")
        LogMessage("Starting")
        AppArgs.ScreenWidth = ClientSize.Width
        AppArgs.ScreenHeight = ClientSize.Height
        ' The screen size the drawing scales by, unless the second constructor gave one.
        If AppArgs.DrawingWidth = 0 Then AppArgs.DrawingWidth = ClientSize.Width
        If AppArgs.DrawingHeight = 0 Then AppArgs.DrawingHeight = ClientSize.Height
        Device = New RenderContext(Me)
        ApplyRotation()
        ScreenTextRenderer = New D3DTextRenderer(Font.Name, Device, Me, Font.Name, Font.Height, False, FontStyle.Regular)

        Dim started As Date = Now
        LoadGamesFiltered(YearPrefixFilter, ManufacturerFilter, CategoryFilter)
        LogMessage(GameCount & " games loaded in " & CInt((Now - started).TotalMilliseconds) & " ms")
        RefreshOverlays(True)
        SelectedGamePosition = 0
        If GameCount > 0 Then
            SelectedIndex = SelectedGamePosition
            RefreshOverlays(False)
            OpenMedia(GameList(SelectedGamePosition).TableVideo)
            MainHost.Screens.Dmd.Show()
            MainHost.Screens.Dmd.PlayMedia(If(GameList(SelectedGamePosition).DmdVideo <> "", GameList(SelectedGamePosition).DmdVideo, GameList(SelectedGamePosition).ImageDMD))
        End If

        InitAudio(False)
        Joystick.LoadButtonMappings()
        Joystick.InitializeDevices()
        AddHandler InputTimer.Tick, AddressOf OnInputTick
        AddHandler AudioEngine.Tick, AddressOf AdvancePlaylist
        AddHandler AudioEngine.Tick, AddressOf OnVolumeFadeTick
        AddHandler Resize, AddressOf OnFormResized
        DisplayConfig.Windowed = ParseBoolean(ConfigReader.ReadString("Display", "Windowed", "False"))
        AddHandler Resize, Sub() HandleWindowStateChanged()
        AddHandler FormClosing, Sub() SaveWindowBounds()
        SettingsWatcher = New IO.FileSystemWatcher(StringHelper.ReplaceAll(AppPaths.AppDirectory & "\Config", "\", AppConstants.PathSeparator), "*.ini")
        AddHandler SettingsWatcher.Changed, AddressOf OnConfigChanged
        SettingsWatcher.EnableRaisingEvents = True

        SetTaskbar(False)
        Show()
        WindowReady = True
        PaintEnabled = True
        RenderReady = True
        InputTimer.Enabled = True
        If AppPaths.LaunchMode Then LaunchFromCommandLine()
        Do While Visible
            If ConfigChanged Then ReloadGames()
            UpdateDisplayFrame(True, False, False)
            DrawSplashImage()
            DrawFadeOverlay()
            Application.DoEvents()
            Threading.Thread.Sleep(1000 \ FramesPerSecond)
        Loop
        ' The closed window's timers stop with the run, so they no longer act on keys and sounds.
        InputTimer.Enabled = False
        AudioEngine.Enabled = False
        LogMessage("Closing")
        SetTaskbar(True)
        StopBackgroundWork()
        StopWatchers()
        ' What the run wrote to the settings ([Display] Rotate, ...) goes to the settings file.
        ConfigReader.SaveToFile()
    End Sub

    ''' <summary>Each InputTimer tick reads the controllers, then the shortcut and navigation keys.</summary>
    Private Sub OnInputTick(ByVal sender As Object, ByVal e As EventArgs)
        Joystick.PollInput()
        HandleShortcutKeys()
    End Sub
#End Region

#Region "DMD window"
    ''' <summary>The option every DMD player is opened with (read by PinballDmdForm when it loads).</summary>
    Friend DmdVideoWithAudio As Boolean
    ''' <summary>The DMD scrolls the selected game's manufacturer logo only while both DmdLogoEnabled and DmdLogoScrollEnabled are set.</summary>
    Friend DmdLogoEnabled As Boolean
    Friend DmdLogoScrollEnabled As Boolean
    ''' <summary>Tick count at the end of the last logo scroll.</summary>
    Friend LastLogoScrollTicks As Integer

    ''' <summary>The logo key of the selected game: its manufacturer.</summary>
    Friend ReadOnly Property SelectedManufacturer As String
        Get
            If SelectedGamePosition < 0 OrElse SelectedGamePosition > UBound(GameList) Then Return ""
            Return GameList(SelectedGamePosition).Manufacturer
        End Get
    End Property

    ''' <summary>The logo picture for a key, from Media\Company Logos; Nothing when there is none.</summary>
    Friend Function LoadCompanyLogo(ByVal key As String) As Bitmap
        For Each extension As String In New String() {".png", ".gif", ".jpg"}
            Dim file As String = AppPaths.BaseDirectory & "\Media\Company Logos\" & key & extension
            If key <> "" AndAlso FileExistsAt(file) Then Return LoadBitmapFile(file)
        Next
        Return Nothing
    End Function
#End Region

#Region "Main screen drawing"
    ''' <summary>The render context every layer of the main screen is made on and drawn through.</summary>
    Friend Device As RenderContext
    ''' <summary>True once the render device is ready; nothing is drawn before.</summary>
    Friend RenderReady As Boolean
    Private WindowReady As Boolean
    Private PaintEnabled As Boolean
    ''' <summary>Selected position in GameList.</summary>
    Friend SelectedGamePosition As Integer
    ''' <summary>The table video; also the player that feeds the VideoFrameSlots.</summary>
    Private Player As MediaPlayer
    Private LoaderWorker As MediaPlayer
    Private MediaWorker As MediaPlayer
    Private DmdWorker As MediaPlayer
    Private LoadThread As Threading.Thread
    ''' <summary>Loader thread; while it runs, fades wait and centred drawing is skipped.</summary>
    Private MediaLoaderThread As Threading.Thread
    Private LoaderBusy As Boolean
    ''' <summary>The three video frame slots and their frame sizes (also used for stills).</summary>
    Private VideoFrameSlots As AnimatedLayer() = New AnimatedLayer(2) {}
    Private FrameSizes As Size() = New Size(2) {}
    ''' <summary>Next video slot to fill (OpenMedia); DrawnFrameSlot is the slot drawn, in the same terms.</summary>
    Private FrameSlot As Integer
    Private DrawnFrameSlot As Integer
    ''' <summary>The ring of three stills; StillIndex is the last loaded, DrawnStillIndex the one drawn.</summary>
    Private StillSlots As AnimatedLayer() = New AnimatedLayer(2) {}
    Private StillIndex As Integer
    Private DrawnStillIndex As Integer
    ''' <summary>What OpenMedia left for the next frame: 1 a video, 2 cleared, 3 a still, 0 nothing.</summary>
    Private PreviewState As Integer
    Private CurrentMediaPath As String = ""
    Private VideoFailed As Boolean
    Private FadeStep As Integer
    Private FadeDone As Boolean
    Private HideStill As Boolean
    Private VideoFrameArrived As Boolean
    Private LastFrameTicks As Integer
    ''' <summary>The fade alpha of the main picture and the alpha it fades to.</summary>
    Private PictureAlpha As Integer
    Private PictureTargetAlpha As Integer = 255
    Private NoLoop As Boolean
    Private AttractMode As Boolean
    Private AttractLoop As Boolean
    Private MediaIndex As Integer
    Private MainImage As AnimatedLayer

    ''' <summary>The bottom fade band (FadeBandImage), its alpha (FadeBandAlpha), and the layout values it is placed by.</summary>
    Private FadeBandImage As AnimatedLayer
    Private ListRowImage As AnimatedLayer
    Private FadeBandLines As Integer
    Private FadeBandAlpha As Integer
    Private FadeBandFullScreen As Boolean
    ''' <summary>The splash layers, their alphas, and the entry they belong to.</summary>
    Private SplashForeground As AnimatedLayer
    Private SplashBackground As AnimatedLayer
    Private SplashForegroundAlpha As Integer
    Private SplashBackgroundAlpha As Integer
    Private SplashGamePosition As Integer
    ''' <summary>The popup menu: background, selected and normal row, selected item, fade, text.</summary>
    Private MenuBackground As AnimatedLayer
    Private MenuSelectedRow As AnimatedLayer
    Private MenuRow As AnimatedLayer
    Private MenuSelectedItem As Integer
    Private MenuFade As Double
    ''' <summary>Frames per second of the drawing loop.</summary>
    Private FramesPerSecond As Integer = 60
    Private ScreenTextRenderer As D3DTextRenderer
    Private TextEffectsEnabled As Boolean = True
    Private PrivateFonts As System.Drawing.Text.PrivateFontCollection

    Private MusicImage As AnimatedLayer
    Private LauncherImage As AnimatedLayer
    Private PowerImage As AnimatedLayer
    Private SplashImage As AnimatedLayer
    Private GameEndedState As Integer
    Private GameEndedImage As AnimatedLayer
    Private JoyLabel As AnimatedLayer
    Private JoyLabel2 As AnimatedLayer
    Private JoyLabelBack As AnimatedLayer
    Private JoyLabelBack2 As AnimatedLayer
    Private JoyLabelBack3 As AnimatedLayer
    Private JoyLabelBackRed As AnimatedLayer
    Private JoyLabelBackYellow As AnimatedLayer
    Private NotesImage As AnimatedLayer
    Private DmdPicture As AnimatedLayer
    Private TableImage As AnimatedLayer
    Private InstructionsImage As AnimatedLayer
    Private TurnImage As AnimatedLayer
    Private EffectImages As AnimatedLayer()

    ''' <summary>System art around the playfield (RefreshOverlays).</summary>
    Private UnderlayImage As AnimatedLayer
    Private OverlayImage As AnimatedLayer
    Private CurrentDatabase As String = ""
    Private CurrentUnderlay As String = ""
    Private CurrentOverlay As String = ""
    Private DefaultUnderlay As String = ""
    Private DefaultOverlay As String = ""
    Private DefaultUnderlayHoriz As String = ""
    Private DefaultOverlayHoriz As String = ""
    Private UnderlayChecked As Boolean
    Private UnderlayExists As Boolean
    Private OverlayChecked As Boolean
    Private OverlayExists As Boolean
    Private UnderlayFrame As Integer
    Private OverlayFrame As Integer

    Private Function CreateTexture(ByVal image As Bitmap) As AnimatedLayer
        Return New AnimatedLayer(image, Device)
    End Function

    ''' <summary>Brightness of the main screen, 0 to 255: the global alpha of the render context.</summary>
    Private Function GetBrightness() As Integer
        Return Device.GlobalAlpha
    End Function

    Private Sub SetBrightness(ByVal value As Integer)
        Device.GlobalAlpha = value
    End Sub

    ''' <summary>Takes [Display] Rotate from the settings into AppArgs.Rotation and the render context.</summary>
    Private Sub ApplyRotation()
        Dim rotation As Integer = ConfigReader.ReadInt("Display", "Rotate", 0)
        If rotation <> 90 AndAlso rotation <> 270 Then rotation = 0
        AppArgs.Rotation = rotation
        If Device IsNot Nothing Then Device.Rotation = rotation
    End Sub

    ''' <summary>Puts the cabinet window back over the whole screen it is on.</summary>
    Private Sub RestoreWindow()
        FormBorderStyle = FormBorderStyle.None
        Bounds = Screen.FromControl(Me).Bounds
        BringToFront()
    End Sub

    Private Sub RedrawScreen()
        Invalidate()
    End Sub

    Private Sub StopVideo()
        If Player IsNot Nothing Then Player.Stop()
    End Sub
#End Region

#Region "Input"
    Private ProgressPosition As Integer
    Private InputDelay As Integer

    ''' <summary>On user activity: with leaveAttract, attract mode ends.</summary>
    Private Sub ResetIdleTimer(ByVal leaveAttract As Boolean)
        If leaveAttract Then AttractMode = False
    End Sub

    Private Function JoyLeft() As Boolean
        Return Joystick.IsButtonPressed(Joystick.ButtonMap.Left) OrElse Joystick.IsPovLeft(Joystick.GetJoystickState(0).PointOfViewControllers(0))
    End Function

    Private Function JoyRight() As Boolean
        Return Joystick.IsButtonPressed(Joystick.ButtonMap.Right) OrElse Joystick.IsPovRight(Joystick.GetJoystickState(0).PointOfViewControllers(0))
    End Function

    Private Function JoyUp() As Boolean
        Return Joystick.IsPovUp(Joystick.GetJoystickState(0).PointOfViewControllers(0))
    End Function

    Private Function JoyDown() As Boolean
        Return Joystick.IsPovDown(Joystick.GetJoystickState(0).PointOfViewControllers(0))
    End Function
#End Region

#Region "Audio"
    Private AudioAvailable As Boolean
    Private AudioInitialized As Boolean
    Private StreamVolume As Integer
    Private SampleVolume As Integer
    Private CurrentStreamVolume As Integer
    Private LastSoundTick As Integer
    Private LastSoundCode As Integer
    Private SelectChannel As Integer
    Private SelectSample As Integer
    Private LeftFlipperChannel As Integer
    Private LeftFlipperSample As Integer
    Private RightFlipperChannel As Integer
    Private RightFlipperSample As Integer
    Private LaunchChannel As Integer
    Private LaunchSample As Integer
    Private LoginChannel As Integer
    Private LoginSample As Integer
    Private MusicChannel As Integer
    Private IntroChannel As Integer
    Private AttractChannel As Integer
    Private IntroPlaying As Boolean
    Private ChannelLocked As Boolean
    Private IsBusy As Boolean
    ''' <summary>Music volume now and the volume the fade moves it to.</summary>
    Private CurrentVolume As Integer
    Private TargetVolume As Integer
    Private FadingOut As Boolean
    ''' <summary>Music entries, "file||tag"; a "startup" tag plays once.</summary>
    Private Playlist As ArrayList = New ArrayList()
    ''' <summary>The entry playing; AdvancePlaylist steps it before it plays, so the first entry plays first.</summary>
    Private PlaylistIndex As Integer = -1
    Private CurrentStream As Integer
    Private PreviousStream As Integer
    Private StartupState As Integer

    ''' <summary>
    ''' Loads the sound whose file is basePath with the first audio extension found, and takes a
    ''' channel for it; both handles stay 0 when there is none.
    ''' </summary>
    Private Function LoadSound(ByVal basePath As String, ByRef channel As Integer, ByRef sample As Integer) As Boolean
        channel = 0
        sample = 0
        For Each extension As String In New String() {".wav", ".mp3", ".ogg"}
            If IO.File.Exists(basePath & extension) Then
                sample = OutputDevice.LoadSample(basePath & extension)
                If sample <> 0 Then channel = OutputDevice.SampleGetChannel(sample)
                Exit For
            End If
        Next
        Return channel <> 0
    End Function

    Private Sub FreeSound(ByRef sample As Integer, ByRef channel As Integer)
        If sample <> 0 Then OutputDevice.FreeSample(sample)
        sample = 0
        channel = 0
    End Sub

    Private Sub PlayChannel(ByVal channel As Integer)
        OutputDevice.ChannelPlay(channel, False)
    End Sub

    Private Sub PauseChannel(ByVal channel As Integer)
        OutputDevice.ChannelPause(channel)
    End Sub

    Private Sub ResumeChannel(ByVal channel As Integer)
        OutputDevice.ChannelPlay(channel, False)
    End Sub

    Private Sub PlayStream(ByVal stream As Integer, ByVal restart As Integer)
        OutputDevice.ChannelPlay(stream, restart <> 0)
    End Sub

    Private Function GetChannelState(ByVal channel As Integer) As OutputDevice.DeviceKind
        Return OutputDevice.ChannelState(channel)
    End Function

    Private Function GetStreamState(ByVal stream As Integer) As OutputDevice.DeviceKind
        Return OutputDevice.ChannelState(stream)
    End Function

    Private Sub WaitForChannel(ByVal milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub

    Private Sub WaitBriefly(ByVal milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub
#End Region

#Region "Commands, files and launching"
    Private CommandQueue As List(Of PendingCommand) = New List(Of PendingCommand)()
    ''' <summary>4 while the program shuts down; no command is queued then.</summary>
    Private RunState As Integer
    Private ConfigChanged As Boolean

    Private LogWriter As IO.StreamWriter
    Private LogLock As Object = New Object()

    ''' <summary>The folder caches of TryFindFile and TryLoadDirectoryIndex.</summary>
    Private DirectoryKeys As String() = New String(-1) {}
    Private DirectoryKeyOrder As String() = New String(-1) {}
    Private DirectoryOrder As Integer() = New Integer(-1) {}
    Private DirectoryEntries As String() = New String(-1) {}
    Private DirectoryKeyList As ArrayList = New ArrayList()
    Private DirectoryFileLists As ArrayList = New ArrayList()
    Private DirectorySearchLists As ArrayList = New ArrayList()
    Private LastDirectoryIndex As Integer = -1
    Private LastDirectory As String = ""
    Private IndexedDirectories As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private IndexedFiles As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private IndexedEntries As String() = New String(-1) {}
    Private LastCheckedDirectory As String
    Private LastDirectoryAccessible As Boolean
    Private TriedDrives As String = ""

    ''' <summary>
    ''' The files directly in folder, each as the folder as given, a backslash and the file name:
    ''' the form the folder index looks files up by, whatever spelling the platform returns.
    ''' </summary>
    Private Function ListFiles(ByVal folder As String) As String()
        Dim files As String() = IO.Directory.GetFiles(folder)
        For index As Integer = 0 To UBound(files)
            files(index) = folder.TrimEnd("\"c, "/"c) & "\" & IO.Path.GetFileName(files(index))
        Next
        Return files
    End Function

    ''' <summary>A title reduced to its lower-case letters and digits, for the file search.</summary>
    Private Function CleanTitle(ByVal title As String) As String
        Dim result As New System.Text.StringBuilder()
        For Each c As Char In LCase(title)
            If Char.IsLetterOrDigit(c) Then result.Append(c)
        Next
        Return result.ToString()
    End Function

    Private HiddenAppKey As String = ""
    Private SessionStarted As Boolean
    Private SessionPaused As Boolean
    Private ResumeVideoAfterGame As Boolean
    Private StoppingVideo As Boolean
    Private GameRunning As Boolean
    Private SavedPriorityClass As ProcessPriorityClass
    Private SavedPriorityBoost As Boolean
    ''' <summary>After a launch, write the DMD window's placement for CurrentRom.</summary>
    Private UpdateDmdSettings As Boolean
    Private RotateDmd As Boolean
    Private CurrentRom As String = ""

    ''' <summary>
    ''' Runs the program of the selected game and waits until it exits. The program is given by the
    ''' keys [ExitProgram] has (WorkingPath, Executable, Parameters, HideWindow), read from the
    ''' game's system section; the game's AlternateEXE replaces Executable, and the table file, in
    ''' quotes, follows the Parameters. An "App_" entry (RunHiddenSession) runs the program of its
    ''' own section as given. A game with a ROM has its DMD placement written afterwards.
    ''' </summary>
    Private Sub LaunchSelected()
        Dim entry As GameEntry = GameList(CurrentGameIndex)
        Dim section As String = entry.SystemSection
        If StringHelper.InLowerCase(entry.TableName).StartsWith("app_") Then section = entry.TableName
        Dim executable As String = ConfigReader.ReadString(section, "Executable", "")
        Dim parameters As String = ConfigReader.ReadString(section, "Parameters", "")
        If section = entry.SystemSection Then
            If entry.AlternateEXE <> "" Then executable = entry.AlternateEXE
            parameters = Trim(parameters & " " & Chr(34) & TableFile(entry) & Chr(34))
        End If
        CurrentRom = entry.Rom
        UpdateDmdSettings = CurrentRom <> ""
        LaunchProcess(ConfigReader.ReadString(section, "WorkingPath", ""), executable, ParseBoolean(ConfigReader.ReadString(section, "HideWindow", "False")), parameters, True)
    End Sub

    ''' <summary>
    ''' The table file of a game: the full path its database name or the folder scan gave, or else
    ''' its name in the system's tablepath, with the first of the table extensions the folder scan
    ''' knows (.vpt, .vpx, .fpt) under which a file exists where the bare name is none.
    ''' </summary>
    Private Function TableFile(ByVal entry As GameEntry) As String
        If entry.m_manualtablename <> "" Then Return entry.m_manualtablename
        Dim file As String = ConfigReader.ReadString(entry.SystemSection, "tablepath", "") & "\" & entry.TableName
        For Each extension As String In New String() {".vpt", ".vpx", ".fpt"}
            If Not IO.File.Exists(file) AndAlso IO.File.Exists(file & extension) Then Return file & extension
        Next
        Return file
    End Function

    ''' <summary>
    ''' -launch: the game whose table name is AppPaths.TableName, or whose description is
    ''' AppPaths.GameName, is selected and launched (RunGameSession); the front end then runs
    ''' on. When no game matches, nothing is launched.
    ''' </summary>
    Private Sub LaunchFromCommandLine()
        For i As Integer = 0 To GameCount - 1
            If StrComp(GameList(i).TableName, AppPaths.TableName, CompareMethod.Text) = 0 OrElse StrComp(GameList(i).Description, AppPaths.GameName, CompareMethod.Text) = 0 Then
                CurrentGameIndex = i
                RunGameSession()
                Return
            End If
        Next
        LogMessage("No game to launch: " & AppPaths.TableName & " " & AppPaths.GameName)
    End Sub

    ''' <summary>After a change to a settings or database file: the settings are read again and the list is loaded anew from the files.</summary>
    Private Sub ReloadGames()
        ConfigChanged = False
        ConfigReader.Load()
        ReDim MasterGameList(-1)
        LoadGamesFiltered(YearPrefixFilter, ManufacturerFilter, CategoryFilter)
        LogMessage(GameCount & " games loaded after a change")
    End Sub

    ''' <summary>At the end of the run the settings and database watchers stop.</summary>
    Private Sub StopWatchers()
        SettingsWatcher.Dispose()
        For Each watcher As IO.FileSystemWatcher In FolderWatchers
            watcher.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Where HideTaskbar is set, the Windows taskbar is hidden while the front end runs and shown
    ''' again at its end. A failing call is logged and the run goes on.
    ''' </summary>
    Private Sub SetTaskbar(ByVal visible As Boolean)
        If Not HideTaskbar Then Return
        Try
            If visible Then
                ShellInterop.TaskbarControl.ShowTaskbar()
            Else
                ShellInterop.TaskbarControl.HideTaskbar()
            End If
        Catch ex As Exception
            LogMessage("Taskbar: " & ex.Message)
        End Try
    End Sub

    Public Enum Eventlog_ENUM
        Information
    End Enum

    ''' <summary>Writes a start entry of the given kind to the application event log.</summary>
    Private Shared Sub WriteEventLog(ByVal kind As Eventlog_ENUM)
        EventLog.WriteEntry(Application.ProductName, "Started", EventLogEntryType.Information)
    End Sub
#End Region

End Class

Public NotInheritable Class Launcher
    ''' <summary>
    ''' Runs once the front end has closed: where an exit program is set in [ExitProgram], the
    ''' program is started again with -launchonexit, which waits for this copy to end and runs it.
    ''' </summary>
    Public Shared Sub StartExitProgram()
        Dim settings As New ConfigStore()
        If settings.ReadString("ExitProgram", "Executable", "") = "" Then Return
        Process.Start(GetType(Launcher).Assembly.Location, "-launchonexit")
    End Sub
End Class
