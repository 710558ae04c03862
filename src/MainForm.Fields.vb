' Holds the main form's shared state as fields and provides helpers for starting external
' processes and creating folders, plus the constructors that start the program. Both constructors
' go through CheckSingleInstance, which runs the front end only when no other process with this
' executable's name is running, then starts the exit program. LaunchProcess and
' LaunchProcessQuietly start a program through the shell, optionally hidden and optionally waiting
' for it to finish. They differ only in logging: LaunchProcess writes the command line to the log,
' while the quiet version is Shared and writes nothing.
Imports System.IO

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Refers to this same form, so code using it reaches the current instance's state.
    ''' </summary>
    Private FormInstance As MainForm = Me
    Private DelayInterval As Integer = 500
    Private RotationDegrees As Integer = 90
    Private IsClosing As Boolean = False
    Private IsPaused As Boolean = False
    Private IsLaunching As Boolean = False
    Private IsGameRunning As Boolean = False
    Private IsMenuOpen As Boolean = False
    Private IsSearchActive As Boolean = False
    Private IsAttractMode As Boolean = False
    Private IsScreenSaverActive As Boolean = False
    Private ShowWheel As Boolean = True
    Private IsFullScreen As Boolean = False
    Private StatusText As String = ""
    Private CurrentImage As Object = Nothing
    Private IsImageLoaded As Boolean = False
    Private BackgroundColor As Color = Color.Black
    Private IsMuted As Boolean = False
    Private IsVideoPlaying As Boolean = False
    Private IsAudioPlaying As Boolean = False
    Private ShowBackglass As Boolean = True
    Private ShowDmd As Boolean = True
    Private ShowTopper As Boolean = True
    Private ShowPlayfield As Boolean = True
    Friend ListLoaded As Boolean = True
    Private IsRecording As Boolean = False
    ''' <summary>
    ''' Each encoder argument string starts with a codec name and adds a yuv420p pixel format
    ''' option.
    ''' </summary>
    Private NvencEncoderArgs As String = "h264_nvenc -pix_fmt yuv420p"
    Private X264EncoderArgs As String = "libx264 -pix_fmt yuv420p"
    Private NvencQuality As Integer = 21
    Private X264Quality As Integer = 21
    ''' <summary>
    ''' Picks between the Nvenc and X264 argument and quality fields; it starts False.
    ''' </summary>
    Private UseNvenc As Boolean = False
    Private RecordingProcess As Object = Nothing
    Private IsRecordingPaused As Boolean = False
    Private WheelScale As Double = 2.0
    Private WheelRadius As Double = 3.1
    Private WheelOffsetX As Double = 2.6
    Private WheelOffsetY As Double = 2.6
    Private WheelSpread As Double = 3.5
    Private ShowClock As Boolean = True
    Private IsKeyboardLocked As Boolean = False
    Private SearchText As String = ""
    Private IsSearching As Boolean = False
    Private SearchTimer As Object = Nothing
    Private IsLoadingMedia As Boolean = False
    Private IsMediaChanged As Boolean = False
    Private IsDatabaseChanged As Boolean = False
    Private IsSettingsChanged As Boolean = False
    Private IsReloadPending As Boolean = False
    Private IsRefreshPending As Boolean = False
    ''' <summary>
    ''' A zero-length array (upper bound -1), so loops from 0 to UBound do nothing until it is
    ''' replaced.
    ''' </summary>
    Friend CustomFilterFiles As String() = New String(-1) {}
    Private IsWatching As Boolean = False
    Private Config As ConfigStore = New ConfigStore()
    Private FolderWatchers As FileSystemWatcher() = New FileSystemWatcher(-1) {}
    Private CurrentDatabaseName As String = ""
    Friend Databases As DatabaseEntry() = New DatabaseEntry(-1) {}
    Private IsWatcherTriggered As Boolean = False
    Private IsDatabaseDirty As Boolean = False
    Private ChangedFiles As ArrayList = New ArrayList()
    Private ChangedFileCount As Integer = 0
    Private IsProcessingChanges As Boolean = False
    Private PlaySounds As Boolean = True
    Private PlayMusic As Boolean = True
    Private IsMusicPlaying As Boolean = False
    Private IsMusicPaused As Boolean = False
    Private IsSoundPlaying As Boolean = False
    Private IsTtsEnabled As Boolean = False
    Private IsSpeaking As Boolean = False
    Private IsInputBlocked As Boolean = False
    Private IsInputLocked As Boolean = False
    Private IsDmdActive As Boolean = False
    Private IsDmdPaused As Boolean = False
    Private IsRealDmdOpen As Boolean = False
    Private DmdDevice As Object = Nothing
    Private UseDmdVideo As Boolean = True
    Private IsDmdVideoPlaying As Boolean = False
    Private DmdText As String = ""
    Private IsTopperActive As Boolean = False
    Private IsBackglassActive As Boolean = False
    Private IsFlyerActive As Boolean = False
    Private IsInstructionCardActive As Boolean = False
    Private InstructionCardImage As Object = Nothing
    Private IsHighScoreActive As Boolean = False
    Private HighScoreImage As Object = Nothing
    Private HighScoreData As Object = Nothing
    Private IsRotating As Boolean = False
    Private IsFading As Boolean = False
    Private IsScrolling As Boolean = False
    Private ScrollDirection As Integer = -1
    Private IsKeyDown As Boolean = False
    Private IsKeyRepeat As Boolean = False
    Private IsExitPending As Boolean = False
    Private IsShutdownPending As Boolean = False
    Private LastKey As String = ""
    Private KeyHistory As ArrayList = New ArrayList()
    Private LastLaunchedTable As String = ""
    Private LastLaunchedSystem As String = ""
    Private LastLaunchedPath As String = ""
    Private LaunchedProcess As Object = Nothing
    Private AppOptions As Options = New Options()
    Private HiddenWindows As ArrayList = New ArrayList()
    Private GameWindowHandle As IntPtr = IntPtr.Zero
    Private IsGameWindowFound As Boolean = False
    Private HideDesktop As Boolean = True
    Private HideTaskbar As Boolean = True
    Private FilterWindow As Object = Nothing
    Private Filters As FilterEntry() = New FilterEntry(-1) {}
    Private ShowFilterName As Boolean = True
    Private ShowFilterManufacturer As Boolean = True
    Private ShowFilterYear As Boolean = True
    Private ShowFilterCategory As Boolean = True
    Private FilterName As String = ""
    Private IsFilterActive As Boolean = False
    Private FilterIndex As Integer = 0
    Private FilterNames As String() = New String(-1) {}
    Friend SystemNames As String() = New String(-1) {}
    Friend OverlayMode As Integer = 0
    Private IsOverlayVisible As Boolean = False
    ''' <summary>
    ''' Unlike the empty arrays above, this holds one element at index 0.
    ''' </summary>
    Private Shortcuts As ShortcutSlot() = New ShortcutSlot(0) {}
    Private ShortcutText As String = ""
    Friend RequireTableVideo As Boolean = False
    Private RequireBackglassVideo As Boolean = False
    Friend DesktopMode As Boolean = False
    Private CabinetMode As Boolean = False
    ''' <summary>
    ''' An upper bound of 200 gives 201 slots, indices 0 through 200, all starting as Nothing.
    ''' </summary>
    Friend CustomDatabaseNames As String() = New String(200) {}
    Private IsAutoPlay As Boolean = False
    Private VolumeFactor As Double = 1.0
    Private FrameRate As Double = 15.0
    ''' <summary>
    ''' Read when the form instance is constructed. Environment.TickCount counts milliseconds since
    ''' system start and wraps to negative after about 24.9 days, so elapsed-time math should
    ''' subtract rather than compare.
    ''' </summary>
    Private StartTickCount As Integer = Environment.TickCount
    Private Joystick As JoystickInput = New JoystickInput()
    Friend GameCount As Integer = 0
    Private FavoriteCount As Integer = 0
    Private PlayedCount As Integer = 0
    Private AddedCount As Integer = 0
    Private IsGrabbing As Boolean = False
    Private IsGrabComplete As Boolean = False
    Private IsGrabCancelled As Boolean = False
    Friend MasterGameList As GameEntry() = New GameEntry(-1) {}
    Private IsGrabberRunning As Boolean = False
    Private GrabberExeName As String = "hardgrab.exe"
    Private GrabQueue As ArrayList = New ArrayList()
    Private TablesFolderName As String = "Tables"
    Private TableFolders As ArrayList = New ArrayList()
    Friend HasSeventiesGame As Boolean = False
    Friend HasEightiesGame As Boolean = False
    Friend HasNinetiesGame As Boolean = False
    Friend HasTwoThousandsGame As Boolean = False
    Friend HasBally As Boolean = False
    Friend HasWilliams As Boolean = False
    Friend HasStern As Boolean = False
    Friend HasGottlieb As Boolean = False
    Private YearFilter As Integer = 0
    Private IsYearFilterActive As Boolean = False
    Friend YearPrefixFilter As String = ""
    Friend ManufacturerFilter As String = ""
    Friend CategoryFilter As String = ""
    Private FilterTimer As Object = Nothing
    Private ManufacturerList As ArrayList = New ArrayList()
    Private CategoryList As ArrayList = New ArrayList()
    Private YearList As ArrayList = New ArrayList()
    Private SystemFileNames As String() = New String(-1) {}
    ''' <summary>
    ''' Uses the default string comparer, so keys are case-sensitive: "Bally" and "BALLY" would be
    ''' separate entries.
    ''' </summary>
    Private ManufacturerIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private CategoryIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private YearIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private SystemIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
    Private LetterList As String() = New String(-1) {}
    Private LetterPositions As Integer() = New Integer(-1) {}
    Private LetterCounts As Integer() = New Integer(-1) {}
    Private WheelImage As Object = Nothing
    Private BackglassImage As Object = Nothing
    Private DmdImage As AnimatedLayer = Nothing
    Private WheelImageCount As Integer = 4
    Private IsWheelLoaded As Boolean = False
    Private IsWheelAnimating As Boolean = False
    Private PlayfieldImage As AnimatedLayer = Nothing
    Friend OverlayImages As Object = Nothing
    Private TopperImage As Object = Nothing
    Private FlyerImage As Object = Nothing
    Private LoadingImage As Object = Nothing
    Private MenuImage As Object = Nothing
    Private FontImage As Object = Nothing
    Private WallpaperImage As Object = Nothing
    ''' <summary>
    ''' Upper bound 2 gives three slots, indexed 0 to 2, and the same holds for DisplaySizes on the
    ''' next line.
    ''' </summary>
    Private DisplayResources As AnimatedLayer() = New AnimatedLayer(2) {}
    Private DisplaySizes As Size() = New Size(2) {}
    Private ActiveDisplay As Integer = 0
    Private IsDisplayReady As Boolean = False
    Private DisplayCount As Integer = 0
    Private PlayfieldTarget As Object = Nothing
    Private BackglassTarget As Object = Nothing
    Private DmdTarget As Object = Nothing
    Private TopperTarget As Object = Nothing
    Private PlayfieldVideo As Object = Nothing
    Private BackglassVideo As Object = Nothing
    Private DmdVideo As Object = Nothing
    Private TopperVideo As Object = Nothing
    Private PlayfieldAudio As Object = Nothing
    Private BackglassAudio As Object = Nothing
    Private LaunchAudio As Object = Nothing
    Private ExitAudio As Object = Nothing
    Private SelectAudio As Object = Nothing
    Private NavigateAudio As Object = Nothing
    Private MusicPlayer As Object = Nothing
    Private SpeechVoice As Object = Nothing
    Private DmdDisplay As Object = Nothing
    Private BackBuffer As RenderState = New RenderState()
    Private WelcomeTimer As Object = Nothing
    Private WelcomeMessage As String = "Welcome to PinballX.       Version 7.32.       Created by Calviro."
    ''' <summary>
    ''' Three slots, indices 0 to 2.
    ''' </summary>
    Private Thumbnails As ThumbnailSlot() = New ThumbnailSlot(2) {}
    Private MessageQueue As ArrayList = New ArrayList()
    ''' <summary>
    ''' Starts at -1, which is outside any valid array index.
    ''' </summary>
    Private SelectedIndex As Integer = -1
    ''' <summary>
    ''' An upper bound of 7 gives eight empty slots; DisplayList on the next line has the same size.
    ''' </summary>
    Friend GameList As GameEntry() = New GameEntry(7) {}
    Friend DisplayList As GameEntry() = New GameEntry(7) {}
    Friend ProgressValue As Integer = 0
    Private ProgressWindow As Object = Nothing
    Private ProgressText As String = ""
    Private ProgressTitle As String = ""
    Friend LastMessage As String = ""
    Private LastSelectedIndex As Integer = -1
    Private MessageTimer As Object = Nothing
    Private RecordingTimer As Object = Nothing
    Private RecordPlayfieldPath As String = ""
    Private RecordBackglassPath As String = ""
    Private RecordDmdPath As String = ""
    Private RecordTopperPath As String = ""
    Private RecordingDuration As Integer = 0
    Private RecordingElapsed As Integer = 0
    Private NvencPresetArgs As String = "-preset lossless"
    ''' <summary>
    ''' The leading space lets this be appended directly after another argument string without a
    ''' separator.
    ''' </summary>
    Private NvencRateControlArgs As String = " -rc vbr_hq"
    Private LockObject As Object = New Object()
    Private IsCapturing As Boolean = False
    Private IsCaptureDone As Boolean = False
    Private IsCaptureFailed As Boolean = False
    Private IsCaptureCancelled As Boolean = False
    Private CaptureStartTicks As Long = 0L
    Private CaptureFileName As String = ""
    Private IsExporting As Boolean = False
    Private IsExportDone As Boolean = False
    Private ExportFiles As String() = New String(-1) {}
    Private ExportTimer As Object = Nothing
    Private ExportPath As String = ""
    Private IsExportPending As Boolean = False
    Private ExportCount As Integer = 0

    ''' <summary>
    ''' Starts a program through the shell and logs the command line as workingDirectory\fileName
    ''' arguments before starting it. Any exception from Start or WaitForExit makes it return
    ''' Nothing instead of throwing. When waitForExit is True, the call blocks until the program
    ''' ends, and the Process is disposed before being returned, so the caller gets back a disposed
    ''' object.
    ''' </summary>
    Private Function LaunchProcess(workingDirectory As String, fileName As String, hidden As Boolean, arguments As String, waitForExit As Boolean) As Process
        Dim proc As New Process()
        proc.StartInfo.WorkingDirectory = workingDirectory
        proc.StartInfo.FileName = fileName
        proc.StartInfo.Arguments = arguments
        ' Shell execute resolves fileName the way the Windows shell does and is needed for
        ' WindowStyle to take effect.
        proc.StartInfo.UseShellExecute = True
        LogMessage(workingDirectory & "\" & fileName & " " & arguments)
        If hidden Then
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If
        Try
            proc.Start()
            If waitForExit Then
                proc.WaitForExit()
                ' Errors from Dispose are swallowed, so a disposal problem still returns the
                ' started process rather than Nothing.
                Try
                    proc.Dispose()
                Catch ex As Exception
                End Try
            End If
            Return proc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same steps as LaunchProcess but with no log write. Because it is Shared, it can be called
    ''' without a form instance.
    ''' </summary>
    Private Shared Function LaunchProcessQuietly(workingDirectory As String, fileName As String, hidden As Boolean, arguments As String, waitForExit As Boolean) As Process
        Dim proc As New Process()
        proc.StartInfo.WorkingDirectory = workingDirectory
        proc.StartInfo.FileName = fileName
        proc.StartInfo.Arguments = arguments
        proc.StartInfo.UseShellExecute = True
        If hidden Then
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If
        Try
            proc.Start()
            If waitForExit Then
                proc.WaitForExit()
                Try
                    proc.Dispose()
                Catch ex As Exception
                End Try
            End If
            Return proc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Directory.CreateDirectory creates every missing parent folder and does nothing if the folder
    ''' already exists. Exceptions are not caught here, so an empty or invalid path throws an error
    ''' to the caller.
    ''' </summary>
    Private Sub EnsureDirectory(path As String)
        ' A path starting with two backslashes (a UNC share such as \\server\share) is passed
        ' unchanged. Paths shorter than two characters never match this test.
        If Mid(path, 1, 2) = "\\" Then
            Directory.CreateDirectory(path)
            Return
        End If
        ' Other paths have backslashes turned into forward slashes, which Windows also accepts:
        ' "C:\Media\Wheel" becomes "C:/Media/Wheel".
        Directory.CreateDirectory(Replace(path, "\", "/"))
    End Sub

    ''' <summary>
    ''' Field initializers run before this body, so Config, Joystick and the other fields already
    ''' exist when CheckSingleInstance runs. Because the front end runs inside the constructor, New
    ''' does not return until RunFrontEnd and the exit program call have finished.
    ''' </summary>
    Public Sub New()
        CheckSingleInstance()
    End Sub

    Public Sub New(drawingWidth As Integer, drawingHeight As Integer)
        ' The drawing size is stored before CheckSingleInstance so it is already set when
        ' RunFrontEnd runs.
        AppArgs.DrawingWidth = drawingWidth
        AppArgs.DrawingHeight = drawingHeight
        CheckSingleInstance()
    End Sub

    Private Sub CheckSingleInstance()
        ' The returned array includes this process itself. With one instance the array length is 1
        ' and UBound is 0, so the front end runs. If a second copy is running, the length is 2 and
        ' UBound is 1, so the constructor returns without doing anything.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName)) <= 0 Then
            RunFrontEnd()
            ' Any failure while starting the exit program is ignored, so it cannot escape the
            ' constructor.
            Try
                Launcher.StartExitProgram()
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
