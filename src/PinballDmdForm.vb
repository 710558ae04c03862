' Plays videos, still images and a scrolling manufacturer logo on a dot-matrix display form, each
' on one background worker thread at a time. PlayMedia and StartFadeOut first raise StopRequested
' and wait until the previous worker has ended. Each then starts a fresh thread on RunPlayback or
' ScrollLogo. The worker and the callers share state through the workerBusy, Loading and
' StopRequested flags. Videos and image layers are drawn through renderDevice. When renderDevice
' is Nothing, still images are drawn with GDI+ into canvasBitmap, which is then assigned to
' DisplayBox.
Imports System.IO
Imports System.Threading

Partial Public Class PinballDmdForm
    ''' <summary>
    ''' File to show next, read by the worker thread; a value of a single space means clear the
    ''' display instead of playing anything.
    ''' </summary>
    Dim mediaPath As String
    Dim sourceImage As Bitmap = Nothing
    Dim canvasGraphics As Graphics = Nothing
    Dim canvasBitmap As Bitmap = Nothing
    ''' <summary>
    ''' Cleared while the still-image path refreshes the control and set again once the image is on
    ''' screen.
    ''' </summary>
    Dim frameReady As Boolean = False
    ''' <summary>
    ''' True from just before a worker starts until that worker's cleanup ends; PlayMedia and
    ''' StartFadeOut poll it together with IsAlive before starting another worker.
    ''' </summary>
    Friend workerBusy As Boolean = False
    ''' <summary>
    ''' Counts OutOfMemoryException hits in LoadImage; on the eleventh it is reset to 0 and a
    ''' garbage collection is forced.
    ''' </summary>
    Dim outOfMemoryCount As Integer
    Friend workerThread As Thread = Nothing
    ''' <summary>
    ''' When True, images and video are scaled to the full width and centred vertically; when False
    ''' they are stretched to fill the area.
    ''' </summary>
    Dim keepAspect As Boolean = True
    Dim player As MediaPlayer = Nothing
    ''' <summary>
    ''' Polled by every worker loop; raising it asks the running worker to leave its loop and run
    ''' its cleanup.
    ''' </summary>
    Public StopRequested As Boolean
    ''' <summary>
    ''' True from the start of a play or fade request until the worker has something on screen or
    ''' has given up.
    ''' </summary>
    Public Loading As Boolean
    ''' <summary>
    ''' When True, a video leaves its loop on reaching its end instead of seeking back to the start.
    ''' </summary>
    Public StopAtEnd As Boolean
    Dim logoRenderer As AnimatedLayer = Nothing
    Dim overlay As AnimatedLayer = Nothing
    Friend mediaRenderer As AnimatedLayer = Nothing
    Dim renderDevice As RenderContext = Nothing
    Public Frame As New RenderState
    Dim videoSoundEnabled As Boolean
    Dim showingImage As Boolean
    ''' <summary>
    ''' A width of 0 marks the GDI+ canvas as stale, so the next still image re-reads the DisplayBox
    ''' size and rebuilds canvasBitmap and canvasGraphics.
    ''' </summary>
    Dim canvasWidth As Integer
    Dim canvasHeight As Integer
    Private Sub DMD_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Read once when the form loads and passed to player.Open for every later video.
        videoSoundEnabled = AppConstants.MainForm.DmdVideoWithAudio
    End Sub
    Public Sub PlayMedia(mediaFile As String)
        Try
            ' A hidden form ignores the request, so Loading stays as it was and no worker starts.
            If Me.Visible = False Then Exit Sub
            ' Each new request loops its video unless StopAtEnd is set again after this call.
            StopAtEnd = False
            Loading = True
            mediaPath = mediaFile
            ' The old worker must be fully done, both thread ended and workerBusy cleared, before
            ' a new one may touch the shared player, renderers and canvas.
            If workerThread IsNot Nothing AndAlso (workerThread.IsAlive Or workerBusy) Then
                StopRequested = True
                While workerThread.IsAlive Or workerBusy
                    StopRequested = True
                    ' This is a busy wait on the calling thread: it blocks until the worker
                    ' notices StopRequested and reaches its cleanup.
                    Thread.Sleep(2)
                End While
            End If
            ' Cleared only after the old worker is gone; otherwise the new worker would see the
            ' stop flag and quit at once.
            StopRequested = False
            workerThread = Nothing
            workerThread = New Thread(AddressOf RunPlayback)
            workerThread.IsBackground = True
            workerThread.Priority = ThreadPriority.BelowNormal
            ' Set before Start so that a request arriving before the thread runs still sees this
            ' worker as busy and waits for it.
            workerBusy = True
            workerThread.Start()
        Catch ex As Exception
            ' If creating or starting the thread failed, the flags are cleared so the next request
            ' does not wait for a worker that never ran.
            workerBusy = False
            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.LineEnding & ex.StackTrace)
            Loading = False
        End Try
    End Sub
    Public Sub StartFadeOut()
        Try
            If Me.Visible = False Then Exit Sub
            Loading = True
            ' ScrollLogo draws only through renderDevice, so it is created here if no video has
            ' created it yet.
            If renderDevice Is Nothing Then renderDevice = New RenderContext(Me)
            If workerThread IsNot Nothing AndAlso (workerThread.IsAlive Or workerBusy) Then
                StopRequested = True
                While workerThread.IsAlive Or workerBusy
                    StopRequested = True
                    Thread.Sleep(2)
                End While
            End If
            StopRequested = False
            workerThread = Nothing
            ' The fade thread runs ScrollLogo directly, so the logo scroll is the whole job of
            ' this worker.
            workerThread = New Thread(AddressOf ScrollLogo)
            workerThread.IsBackground = True
            workerThread.Priority = ThreadPriority.BelowNormal
            workerBusy = True
            workerThread.Start()
        Catch ex As Exception
            workerBusy = False
            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.LineEnding & ex.StackTrace)
            Loading = False
        End Try
    End Sub
    Public Sub RunPlayback(threadArgument As Object)
        ' Starts at 0 on each run, so the first end-of-video check waits for 17 drawn frames.
        Dim endCheckCounter As Integer
        Try
            workerBusy = True
            ' The clear request hides the picture control and frees the player and media layer,
            ' but keeps renderDevice for later use.
            If mediaPath = " " Then
                Try
                    If DisplayBox.Visible = True Then DisplayBox.Visible = False
                    Try
                        DisposeRenderer(mediaRenderer)
                    Catch
                    End Try
                    Try
                        If player IsNot Nothing Then
                            player.Dispose()
                            player = Nothing
                        End If
                    Catch
                    End Try
                Catch
                End Try
                workerBusy = False
                Loading = False
                ' This is the only exit that skips the shared cleanup at CleanupAndExit, so the
                ' flags are cleared just above.
                Exit Sub
            Else
                frameReady = True
                ' Any logo layer left from an earlier scroll is released before new media is
                ' shown.
                If logoRenderer IsNot Nothing Then
                    Try
                        logoRenderer.Release()
                    Catch
                    End Try
                    logoRenderer = Nothing
                End If

                ' The extension is lowercased and stripped of its dot, so "Clip.MP4" gives "mp4";
                ' a file whose extension matches no case falls through to the cleanup.
                Dim mediaExtension As String = StringHelper.ReplaceAll(StringHelper.InLowerCase(Path.GetExtension(mediaPath)), ".", "")
                Select Case mediaExtension
                    Case "flv", "m4v", "mp4", "f4v"
                        showingImage = False
                        If renderDevice Is Nothing Then renderDevice = New RenderContext(Me)
                        ' A new MediaPlayer is made for every video; any earlier one is disposed
                        ' first.
                        If player Is Nothing Then
                            player = New MediaPlayer
                        Else
                            player.Dispose()
                            player = Nothing
                            player = New MediaPlayer
                        End If
                        ' Select Case False matches the first Case whose expression is False, so
                        ' each Case here is a guard: a pending stop jumps to cleanup.
                        Select Case False
                            Case Not StopRequested
                                GoTo CleanupAndExit
                            ' When Open returns False the code jumps to StartFailed, which falls
                            ' through into the same cleanup at CleanupAndExit.
                            Case player.Open(Me, renderDevice, 0, mediaPath, False, videoSoundEnabled)
                                GoTo StartFailed
                        End Select
                        System.Threading.Thread.Sleep(1)
                        Select Case False
                            Case Not StopRequested
                                GoTo CleanupAndExit
                            ' Playback goes on only when VideoFrameHeight() and VideoWidth() are both
                            ' above 1. And, unlike AndAlso, calls both of them.
                            Case (player.VideoFrameHeight() > 1 And player.VideoWidth() > 1)
                                GoTo StartFailed
                            Case player.PlayInternal()
                                GoTo StartFailed
                        End Select
                        ' The last stop check before frames are drawn; once it passes, Loading is
                        ' cleared so callers know the video has started.
                        Select Case False
                            Case Not StopRequested
                                GoTo CleanupAndExit
                            Case Else
                                System.Threading.Thread.Sleep(2)
                                Loading = False
                        End Select
                        DisposeRenderer(mediaRenderer)
                        If DisplayBox.Visible Then DisplayBox.Visible = False
                        ' Frame is reset and sized to the video before the layer is built from it,
                        ' so the layer surface matches the video frame.
                        Frame.ResetDefaults()
                        Frame.SetContentWidth(player.VideoWidth())
                        Frame.SetContentHeight(player.VideoFrameHeight())
                        Try
                            DisposeRenderer(mediaRenderer)
                            mediaRenderer = New AnimatedLayer(Frame, renderDevice, False, True)
                            ' 40 lies inside the accepted 20 to 120 range, so the check below
                            ' leaves it alone; any value outside the range would become 60.
                            Dim targetFrameRate As Integer = 40
                            Dim MilliSecondsSleep As Integer
                            Dim MillisecondStart As Integer
                            Dim WorkOutSleep As Integer
                            Select Case False
                                Case Not (targetFrameRate > 120 Or targetFrameRate < 20)
                                    targetFrameRate = 60
                            End Select
                            ' With 40 frames per second, 1000 / 40 = 25 and 25 - 4 = 21 ms is the
                            ' frame budget.
                            MilliSecondsSleep = System.Convert.ToInt32(1000 / targetFrameRate) - 4
                            While Not StopRequested
                                ' While RenderReady is False no frame is drawn; the loop only sleeps 8 ms
                                ' and polls StopRequested again.
                                Select Case AppConstants.MainForm.RenderReady
                                    Case False
                                        Thread.Sleep(8)
                                    Case Else
                                        ' endCheckCounter counts frames. The first end check happens on frame
                                        ' 17. Resetting endCheckCounter to 15 then repeats the check every
                                        ' second frame: 17, 19, 21 and so on.
                                        endCheckCounter += 1
                                        If endCheckCounter > 16 Then
                                            endCheckCounter = 15
                                            Select Case False
                                                ' This matches once Position() reaches Length - 2 or
                                                ' more.
                                                Case Not player.Position() >= player.Length - 2L
                                                    Select Case False
                                                        Case Not StopAtEnd
                                                            Exit While
                                                        Case Not (AppConstants.MainForm.DmdLogoEnabled AndAlso AppConstants.MainForm.DmdLogoScrollEnabled AndAlso AppConstants.MainForm.GameList(AppConstants.MainForm.SelectedGamePosition).Manufacturer <> "")
                                                            ScrollLogo()

                                                            ' After the logo scroll, which runs on this same
                                                            ' thread and draws no video frames meanwhile, the
                                                            ' video is rewound and restarted.
                                                            player.SeekInternal(0)
                                                            player.PlayInternal()
                                                        Case Else
                                                            ' Without StopAtEnd and without a logo scroll, the
                                                            ' video just seeks back to 0 and loops.
                                                            player.SeekInternal(0)
                                                    End Select
                                            End Select
                                        End If
                                        ' Marks the start of the frame's work, so the time spent
                                        ' on drawing can be measured below.
                                        MillisecondStart = Environment.TickCount


                                        ' Each BeginFrame(True) in this loop is paired with the
                                        ' EndFrame at the end of the same pass.
                                        renderDevice.BeginFrame(True)
                                        ' The flip flag is set on every pass, before the current
                                        ' video frame is copied into the layer.
                                        If AppConstants.SampleGrabberPlayback Then mediaRenderer.SurfaceInfo.UpsideDown = True
                                        player.UpdateFrame(mediaRenderer, False)
                                        Select Case keepAspect
                                            Case False
                                                mediaRenderer.DrawScaled(New Rectangle(0, 0, Me.Width, Me.Height), StringHelper.AlphaFromInteger(255))
                                            Case Else
                                                ' Height follows the width ratio: a 1280x720 video
                                                ' on a 512x128 form gives 720 * 512 / 1280 = 288,
                                                ' and a top of 64 - 144 = -80, so the video is
                                                ' centred and its top and bottom run past the form.
                                                Dim ImageHeight As Integer = System.Convert.ToInt32(mediaRenderer.SurfaceInfo.LayerHeight * (Me.Width / mediaRenderer.SurfaceInfo.LayerWidth))
                                                mediaRenderer.DrawScaled(New Rectangle(0, System.Convert.ToInt32((Me.Height / 2) - (ImageHeight / 2)), Me.Width, ImageHeight), StringHelper.AlphaFromInteger(255))
                                        End Select


                                        ' WorkOutSleep is the time left in the 21 ms budget, at
                                        ' least 4: 5 ms of work gives 16, and 19 ms of work gives
                                        ' 2, which is raised to 4. Work that uses up the whole
                                        ' budget also gives 4.
                                        WorkOutSleep = System.Environment.TickCount - MillisecondStart
                                        Select Case False
                                            Case Not (WorkOutSleep < MilliSecondsSleep)
                                                WorkOutSleep = MilliSecondsSleep - WorkOutSleep
                                                Select Case False
                                                    Case Not (WorkOutSleep < 4)
                                                        WorkOutSleep = 4
                                                End Select
                                            Case Else
                                                WorkOutSleep = 4
                                        End Select

                                        System.Threading.Thread.Sleep(7)
                                        renderDevice.EndFrame()


                                End Select
                            End While

                        Catch
                        End Try
                        ' Whatever way the loop ends, even through a swallowed error, the player
                        ' is disposed here before the shared cleanup.
                        Try
                            If player IsNot Nothing Then
                                player.Dispose()
                                player = Nothing
                            End If
                        Catch
                        End Try
                        DisposeRenderer(mediaRenderer)
                    Case "gif", "bmp", "png", "jpg", "jpeg", "apng"
                        ' Shown images replace any video, so the player and both layers are freed
                        ' first.
                        showingImage = True
                        If player IsNot Nothing Then
                            player.Dispose()
                            player = Nothing
                        End If
                        DisposeRenderer(logoRenderer)
                        DisposeRenderer(mediaRenderer)
                        Try
                            ' Runs only when canvasWidth is 0, which is true on the first image
                            ' and after a resize, so the canvas is rebuilt at the current
                            ' DisplayBox size.
                            Select Case False
                                Case Not canvasWidth = 0
                                    canvasWidth = DisplayBox.Width
                                    canvasHeight = DisplayBox.Height
                                    If canvasGraphics IsNot Nothing Then
                                        canvasGraphics.Dispose()
                                        canvasGraphics = Nothing
                                    End If
                                    If canvasBitmap IsNot Nothing Then
                                        canvasBitmap.Dispose()
                                        canvasBitmap = Nothing
                                    End If
                            End Select
                            Select False
                                ' This branch runs when renderDevice exists and always ends at
                                ' CleanupAndExit. The GDI+ drawing below is reached only when
                                ' renderDevice is Nothing.
                                Case renderDevice Is Nothing
                                    Try
                                        DisposeRenderer(mediaRenderer)
                                        ' The layer loads the image file itself, so this path
                                        ' never calls LoadImage.
                                        mediaRenderer = New AnimatedLayer(mediaPath, renderDevice, False, True)

                                        Select Case False
                                            Case Not DisplayBox.Visible
                                                DisplayBox.Visible = False
                                        End Select


                                        ' Loading is cleared before the first frame, because this
                                        ' loop goes on until a stop is requested.
                                        Loading = False
                                        Select Case False
                                            Case Not StopRequested
                                                GoTo CleanupAndExit
                                        End Select
                                        Dim fadeAlpha As Integer
                                        fadeAlpha = 0

                                        ' The image is redrawn every pass so that the layer can
                                        ' show its animation frames, if it has any.
                                        While Not StopRequested
                                            ' 366 already exceeds 255, so the value passed to
                                            ' AlphaFromInteger is 255 from the first frame.
                                            fadeAlpha = fadeAlpha + 366
                                            If fadeAlpha > 255 Then fadeAlpha = 255
                                            renderDevice.BeginFrame(True)
                                            Select Case False
                                                Case Else
                                                    Select Case keepAspect
                                                        Case False
                                                            mediaRenderer.DrawScaled(New Rectangle(0, 0, canvasWidth, canvasHeight), StringHelper.AlphaFromInteger(fadeAlpha))
                                                        Case Else
                                                            ' Same full-width fit as the video path, but
                                                            ' measured against the saved canvas size rather than
                                                            ' the form.
                                                            Dim ImageHeight As Integer = System.Convert.ToInt32(mediaRenderer.SurfaceInfo.LayerHeight * (canvasWidth / mediaRenderer.SurfaceInfo.LayerWidth))
                                                            mediaRenderer.DrawScaled(New Rectangle(0, System.Convert.ToInt32((canvasHeight / 2) - (ImageHeight / 2)), canvasWidth, ImageHeight), StringHelper.AlphaFromInteger(fadeAlpha))
                                                    End Select
                                            End Select

                                            ' One pass takes about 13 ms plus drawing time for an
                                            ' animated layer, and about 39 ms for a still one.
                                            System.Threading.Thread.Sleep(13)
                                            ' When stopping, EndFrame() is still called before leaving,
                                            ' so every BeginFrame(True) above has a matching EndFrame().
                                            Select Case False
                                                Case Not StopRequested
                                                    Try

                                                        renderDevice.EndFrame()

                                                        Exit While
                                                    Catch
                                                        Exit While
                                                    End Try
                                            End Select

                                            ' The first Case matches when IsAnimated is True and does
                                            ' nothing. When IsAnimated is False, the frame takes two more
                                            ' 13 ms waits with a stop check between them.
                                            Select Case False
                                                Case Not mediaRenderer.IsAnimated
                                                Case Else
                                                    System.Threading.Thread.Sleep(13)

                                                    Select Case False
                                                        Case Not StopRequested
                                                            Try

                                                                renderDevice.EndFrame()

                                                                Exit While
                                                            Catch
                                                                Exit While
                                                            End Try
                                                    End Select

                                                    System.Threading.Thread.Sleep(13)


                                            End Select
                                            renderDevice.EndFrame()

                                            ' The logo scrolls only when DmdLogoScrollEnabled, DmdLogoEnabled and a non-empty
                                            ' manufacturer of the selected game all hold and more than 8000 ms have passed
                                            ' since LastLogoScrollTicks. ScrollLogo stamps LastLogoScrollTicks again when it ends,
                                            ' so the gap is counted from the end of the last
                                            ' scroll.
                                            Select Case False
                                                Case AppConstants.MainForm.DmdLogoScrollEnabled AndAlso AppConstants.MainForm.DmdLogoEnabled AndAlso AppConstants.MainForm.GameList(AppConstants.MainForm.SelectedGamePosition).Manufacturer <> ""
                                                ' The logo scroll runs on this worker thread, so the
                                                ' image is not redrawn until the scroll ends.
                                                Case System.Environment.TickCount - AppConstants.MainForm.LastLogoScrollTicks > 8000
                                                Case Else
                                                    AppConstants.MainForm.LastLogoScrollTicks = Environment.TickCount

                                                    ScrollLogo()
                                            End Select
                                        End While

                                    Catch
                                    End Try
                                    ' The loop has ended, so the layer is freed and the shared
                                    ' cleanup runs; the GDI+ path below is skipped.
                                    DisposeRenderer(mediaRenderer)

                                    GoTo CleanupAndExit
                            End Select

                            Try


                                ' LoadImage swallows its own failures and leaves sourceImage as
                                ' Nothing, which the next check turns into a jump to cleanup.
                                LoadImage(mediaPath)

                                Select Case False
                                    Case sourceImage IsNot Nothing
                                        GoTo CleanupAndExit
                                    ' This Case matches a decoded image with a width or height
                                    ' below 1, which is freed and then rejected.
                                    Case Not ((sourceImage.Width < 1) OrElse (sourceImage.Height < 1))
                                        Try
                                            sourceImage.Dispose()
                                        Catch
                                        End Try
                                        Try
                                            sourceImage = Nothing
                                        Catch
                                        End Try
                                        Throw New Exception("Bad Image")
                                End Select
                            Catch
                                ' Any failure while loading or checking is reported again with the
                                ' file path, and the Catch that ends the image case swallows it,
                                ' so nothing is shown.
                                Try
                                    sourceImage.Dispose()
                                Catch
                                End Try
                                Try
                                    sourceImage = Nothing
                                Catch
                                End Try
                                Throw New Exception("Bad Image: " & mediaPath)
                            End Try
                            Select Case False
                                ' The canvas bitmap is kept across images and only made when it is
                                ' missing, so it exists again after a rebuild.
                                Case canvasBitmap Is Nothing
                                Case Else
                                    Try


                                        Select Case False
                                            Case Not ((canvasWidth * canvasHeight > 2304000) And False)
                                                canvasBitmap = New Bitmap(canvasWidth, canvasHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                                            Case Else
                                                canvasBitmap = New Bitmap(canvasWidth, canvasHeight)
                                        End Select


                                    Catch ex As Exception


                                        ' If the bitmap cannot be made, it is cleared and the
                                        ' error goes up to the image case's Catch.
                                        Try
                                            canvasBitmap.Dispose()
                                        Catch
                                        End Try
                                        Try
                                            canvasBitmap = Nothing
                                        Catch
                                        End Try
                                        Throw ex
                                    End Try
                            End Select
                            Select Case False
                                ' One Graphics is made per canvas bitmap and set for high-quality
                                ' scaling; it is reused for every image until the canvas is
                                ' rebuilt.
                                Case canvasGraphics Is Nothing
                                Case Else

                                    canvasGraphics = Graphics.FromImage(canvasBitmap)

                                    canvasGraphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
                                    canvasGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                                    canvasGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                                    canvasGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
                                    canvasGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                            End Select


                            Try
                                ' Clearing to black first fills any bands that a full-width image
                                ' leaves above and below it.
                                canvasGraphics.Clear(Color.Black)
                                Select Case False
                                    ' Images only 1 pixel wide or high are not drawn, so the
                                    ' canvas stays black.
                                    Case Not (sourceImage.Width > 1 And sourceImage.Height > 1)
                                        Select Case keepAspect
                                            Case False
                                                canvasGraphics.DrawImage(sourceImage, New Rectangle(0, 0, canvasWidth, canvasHeight))
                                            Case Else
                                                ' Same fit as the video path: a 640x480 image on a
                                                ' 256x64 canvas gives 480 * 256 / 640 = 192, placed
                                                ' at 32 - 96 = -64.
                                                Dim ImageHeight As Integer = System.Convert.ToInt32(sourceImage.Height * (canvasWidth / sourceImage.Width))
                                                canvasGraphics.DrawImage(sourceImage, New Rectangle(0, System.Convert.ToInt32((canvasHeight / 2) - (ImageHeight / 2)), canvasWidth, ImageHeight))
                                        End Select
                                End Select
                            Catch
                            End Try

                            Try
                                ' The source can be freed here because its pixels have already
                                ' been copied into canvasBitmap.
                                sourceImage.Dispose()
                            Catch
                            End Try
                            Try
                                sourceImage = Nothing
                            Catch
                            End Try
                            ' The control shows canvasBitmap itself, so the next image is drawn
                            ' into the same bitmap it is showing.
                            DisplayBox.Image = canvasBitmap
                            Select Case False
                                ' This Case matches when the control is already visible; the
                                ' control only needs a repaint, not the whole form.
                                Case Not DisplayBox.Visible
                                    frameReady = False
                                    Try
                                        DisplayBox.Refresh()
                                    Catch
                                    End Try
                                    GoTo StillShown
                            End Select
                            Select Case False
                                Case Else
                                    ' A hidden control is first made visible, which changes the
                                    ' form's layout, so the whole form is refreshed.
                                    DisplayBox.Visible = True
                                    frameReady = False
                                    Try
                                        Me.Refresh()
                                    Catch
                                    End Try
                                    GoTo StillShown
                            End Select
StillShown:
                            Select Case False
                                Case Else
                                    ' The still image needs no loop: after a short pause the
                                    ' worker goes on to cleanup and ends, and the image stays on
                                    ' the control.
                                    frameReady = True
                                    Thread.Sleep(40)
                            End Select
                        Catch
                        End Try
                        If player IsNot Nothing Then
                            player.Dispose()
                            player = Nothing
                        End If
                End Select
            End If
' Video start failures jump here; normal ends of both media cases also reach this point by falling
' through.
StartFailed:
        Catch
        End Try
' Every path except the clear request ends here, including a swallowed error, so the player and
' both layers are always freed.
CleanupAndExit:
        Try
            If player IsNot Nothing Then
                player.Dispose()
                player = Nothing
            End If
        Catch
        End Try
        Try
            DisposeRenderer(mediaRenderer)
        Catch
        End Try
        Try
            DisposeRenderer(logoRenderer)
        Catch
        End Try
        ' Clearing workerBusy last lets a waiting PlayMedia or StartFadeOut go ahead only once all
        ' resources are released.
        Loading = False
        workerBusy = False
    End Sub
    ''' <summary>
    ''' The layer is passed ByRef so the caller's own field is set to Nothing; a second call on it
    ''' then does nothing.
    ''' </summary>
    Public Sub DisposeRenderer(ByRef renderLayer As AnimatedLayer)
        If renderLayer IsNot Nothing Then
            renderLayer.Release()
            renderLayer = Nothing
        End If
    End Sub
    Private Sub DisplayBox_Click(sender As Object, e As EventArgs) Handles DisplayBox.Click


    End Sub
    ''' <summary>
    ''' Scrolls the manufacturer logo from the bottom of the display to the top while it fades in.
    ''' It may run as its own worker or inside RunPlayback.
    ''' </summary>
    Private Sub ScrollLogo()
        Try
            Select Case False
                ' This Case matches when a logo layer already exists, which is then released
                ' before a new one is built.
                Case logoRenderer Is Nothing
                    logoRenderer.Release()
                    logoRenderer = Nothing
            End Select

            DisplayBox.Visible = False
            Dim logoImage As Bitmap = AppConstants.MainForm.LoadCompanyLogo(AppConstants.MainForm.SelectedManufacturer)
            Dim scalefactor As Double
            ' The logo is scaled to the display width: a 256-pixel-wide logo on a 128-pixel box
            ' gives a factor of 0.5.
            scalefactor = DisplayBox.Width / logoImage.Width
            Dim logoAlpha As Integer
            logoAlpha = 0
            Dim logoTop As Double
            ' Starting at the box height places the logo just below the visible area, so it enters
            ' from the bottom.
            logoTop = DisplayBox.Height
            logoRenderer = New AnimatedLayer(logoImage, renderDevice)
            Loading = False
            While Not StopRequested

                Select Case False
                    ' This Case matches while RenderReady is False; then nothing is drawn and the
                    ' loop waits 8 ms.
                    Case AppConstants.MainForm.RenderReady
                        Thread.Sleep(8)
                    Case Else
                        renderDevice.BeginFrame(True)
                        logoRenderer.DrawScaled(New RectangleF(DisplayBox.Left, DisplayBox.Top + logoTop, DisplayBox.Width, logoRenderer.SurfaceInfo.LayerHeight * scalefactor), New Rectangle(0, 0, logoRenderer.SurfaceInfo.LayerWidth, logoRenderer.SurfaceInfo.LayerHeight), StringHelper.AlphaFromInteger(logoAlpha))
                        ' Alpha rises 6 per frame and reaches 255 on the 43rd frame (43 * 6 = 258,
                        ' capped to 255).
                        logoAlpha += 6
                        Select Case False
                            Case Not logoAlpha >= 255
                                logoAlpha = 255
                        End Select
                        ' The step is a fixed part of the scale: with a factor of 0.5 the logo
                        ' moves up 0.355 pixels per frame.
                        logoTop -= scalefactor * 0.71
                        Select Case False
                            ' The scroll ends once the whole scaled logo is above the box. With a
                            ' drawn height of 32 on a 32-pixel box, that takes 64 / 0.355, about
                            ' 181 frames.
                            Case Not logoTop < -logoRenderer.SurfaceInfo.LayerHeight * scalefactor
                                logoRenderer.Release()
                                logoRenderer = Nothing
                                ' EndFrame runs before leaving, so this last BeginFrame is still
                                ' paired.
                                renderDevice.EndFrame()
                                Exit While
                        End Select
                        Thread.Sleep(4)
                        renderDevice.EndFrame()
                End Select
            End While
        Catch ex As Exception


            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.LineEnding & ex.StackTrace)

        End Try
        ' Releases the layer if an error or a stop left the loop before the logo had left the
        ' display.
        Try

            If logoRenderer IsNot Nothing Then
                logoRenderer.Release()
                logoRenderer = Nothing
            End If
        Catch
        End Try
        Try
            If showingImage Then

            End If
        Catch
        End Try
        Try
            ' RunPlayback measures its 8000 ms gap from this stamp, that is, from the end of the
            ' scroll.
            AppConstants.MainForm.LastLogoScrollTicks = Environment.TickCount

        Catch
        End Try
        Loading = False
        workerBusy = False
    End Sub
    ''' <summary>
    ''' Replaces sourceImage with a bitmap decoded from the given file. Errors are not passed on;
    ''' the caller checks sourceImage afterwards.
    ''' </summary>
    Public Sub LoadImage(stillImageFile As String)
        Try
            Try
                ' The Case matches when an earlier image exists; that image is disposed so its
                ' memory is freed before the next decode.
                Select Case False
                    Case sourceImage Is Nothing
                        Try
                            sourceImage.Dispose()
                        Catch
                        End Try
                End Select
                Try
                    sourceImage = Nothing
                Catch
                End Try
            Catch
            End Try
            ' The whole file is read into memory first, so the file itself is closed before
            ' decoding starts. The stream stays open with the bitmap, which GDI+ may read later.
            Dim ms As New MemoryStream(File.ReadAllBytes(stillImageFile))
                ' If the decode throws, sourceImage keeps the Nothing set above.
                sourceImage = New Bitmap(ms)
        Catch ex As OutOfMemoryException
            outOfMemoryCount += 1
            ' The count must pass 10, so the collection is forced on every eleventh failure; the
            ' count then starts again from 0.
            Select Case outOfMemoryCount > 10
                Case True
                    outOfMemoryCount = 0
                    Try
                        GC.Collect()
                    Catch
                    End Try

            End Select
            Try
                sourceImage.Dispose()
            Catch
            End Try
            Try
                ' Exit Sub inside the Try leaves the method here, so the caller finds sourceImage
                ' as Nothing rather than getting an error.
                Exit Sub
            Catch
            End Try
            Throw ex
        Catch ex As Exception
            Try
                sourceImage.Dispose()
            Catch
            End Try
            Try
                Exit Sub
            Catch
            End Try
            Throw ex
        End Try
    End Sub
    Private Sub DMD_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        ' Marks the canvas as stale, so the next still image reads the new DisplayBox size and
        ' rebuilds its bitmap and Graphics.
        canvasWidth = 0
    End Sub
End Class
