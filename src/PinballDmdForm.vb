Imports System.IO
Imports System.Threading

Partial Public Class PinballDmdForm
    Dim mediaPath As String
    Dim sourceImage As Bitmap = Nothing
    Dim canvasGraphics As Graphics = Nothing
    Dim canvasBitmap As Bitmap = Nothing
    Dim frameReady As Boolean = False
    Friend workerBusy As Boolean = False
    Dim outOfMemoryCount As Integer
    Friend workerThread As Thread = Nothing
    Dim keepAspect As Boolean = True
    Dim player As MediaPlayer = Nothing
    ''' <summary>
    ''' Polled by every drawing loop; PlayMedia and StartFadeOut set it to end the running worker.
    ''' </summary>
    Public StopRequested As Boolean
    ''' <summary>
    ''' True from a request until the first frame is shown or the worker gives up.
    ''' </summary>
    Public Loading As Boolean
    Public StopAtEnd As Boolean
    Dim logoRenderer As AnimatedLayer = Nothing
    Dim overlay As AnimatedLayer = Nothing
    Friend mediaRenderer As AnimatedLayer = Nothing
    Dim renderDevice As RenderContext = Nothing
    Public Frame As New RenderState
    Dim playerOption As Boolean
    Dim showingImage As Boolean
    ''' <summary>
    ''' Zero means the canvas must be resized from DisplayBox before the next still image is drawn.
    ''' </summary>
    Dim canvasWidth As Integer
    Dim canvasHeight As Integer
    Private Sub DMD_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Read once when the form loads and passed to every player.Open call.
        playerOption = AppConstants.MainForm.amq
    End Sub
    Public Sub PlayMedia(a As String)
        Try
            ' A hidden form ignores the request. Loading is left untouched and any running worker
            ' keeps going.
            If Me.Visible = False Then Exit Sub
            StopAtEnd = False
            Loading = True
            mediaPath = a
            ' The previous worker must finish before this one starts, since both share player, the
            ' renderers and renderDevice. StopRequested is set again on every pass so that nothing
            ' can clear it while the wait goes on.
            If workerThread IsNot Nothing AndAlso (workerThread.IsAlive Or workerBusy) Then
                StopRequested = True
                While workerThread.IsAlive Or workerBusy
                    StopRequested = True
                    Thread.Sleep(2)
                End While
            End If
            StopRequested = False
            workerThread = Nothing
            workerThread = New Thread(AddressOf RunPlayback)
            workerThread.IsBackground = True
            workerThread.Priority = ThreadPriority.BelowNormal
            ' Set before Start so that a second call, arriving before the new thread sets it
            ' itself, still waits for this worker.
            workerBusy = True
            workerThread.Start()
        Catch ex As Exception
            workerBusy = False
            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.aut & ex.StackTrace)
            Loading = False
        End Try
    End Sub
    Public Sub StartFadeOut()
        Try
            If Me.Visible = False Then Exit Sub
            Loading = True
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
            workerThread = New Thread(AddressOf ScrollLogo)
            workerThread.IsBackground = True
            workerThread.Priority = ThreadPriority.BelowNormal
            workerBusy = True
            workerThread.Start()
        Catch ex As Exception
            workerBusy = False
            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.aut & ex.StackTrace)
            Loading = False
        End Try
    End Sub
    Public Sub RunPlayback(a As Object)
        Dim e1 As Integer
        Try
            workerBusy = True
            ' A single-space path means "show nothing": the picture box is hidden, and the player
            ' and media renderer are released.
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
                Exit Sub
            Else
                frameReady = True
                ' A logo left over from a fade or an inline scroll is released before the new
                ' media is drawn.
                If logoRenderer IsNot Nothing Then
                    Try
                        logoRenderer.c()
                    Catch
                    End Try
                    logoRenderer = Nothing
                End If

                Dim epp As String = StringHelper.am(StringHelper.ah(Path.GetExtension(mediaPath)), ".", "")
                Select Case epp
                    Case "flv", "m4v", "mp4", "f4v"
                        showingImage = False
                        If renderDevice Is Nothing Then renderDevice = New RenderContext(Me)
                        If player Is Nothing Then
                            player = New MediaPlayer
                        Else
                            player.Dispose()
                            player = Nothing
                            player = New MediaPlayer
                        End If
                        ' Select Case False runs the first Case whose expression is False. "Case
                        ' Not StopRequested" therefore matches only when a stop was requested, and
                        ' jumps to cleanup.
                        Select Case False
                            Case Not StopRequested
                                GoTo Line2311
                            ' When Open returns False the code jumps to Line2459, which falls
                            ' through into the same cleanup at Line2311.
                            Case player.Open(Me, renderDevice, 0, mediaPath, False, playerOption)
                                GoTo Line2459
                        End Select
                        System.Threading.Thread.Sleep(1)
                        Select Case False
                            Case Not StopRequested
                                GoTo Line2311
                            ' Playback goes on only when StringTools() and VideoWidth() are both
                            ' above 1. And, unlike AndAlso, calls both of them.
                            Case (player.StringTools() > 1 And player.VideoWidth() > 1)
                                GoTo Line2459
                            Case player.PlayInternal()
                                GoTo Line2459
                        End Select
                        Select Case False
                            Case Not StopRequested
                                GoTo Line2311
                            Case Else
                                System.Threading.Thread.Sleep(2)
                                Loading = False
                        End Select
                        DisposeRenderer(mediaRenderer)
                        If DisplayBox.Visible Then DisplayBox.Visible = False
                        Frame.ResetDefaults()
                        Frame.SetOffsetX(player.VideoWidth())
                        Frame.SetOffsetY(player.StringTools())
                        Try
                            DisposeRenderer(mediaRenderer)
                            mediaRenderer = New AnimatedLayer(Frame, renderDevice, False, True)
                            Dim Milliseconds As Integer = 40
                            Dim MilliSecondsSleep As Integer
                            Dim MillisecondStart As Integer
                            Dim WorkOutSleep As Integer
                            Select Case False
                                ' Rates outside 20..120 fall back to 60. With the fixed 40,
                                ' MilliSecondsSleep = round(1000 / 40) - 4 = 21.
                                Case Not (Milliseconds > 120 Or Milliseconds < 20)
                                    Milliseconds = 60
                            End Select
                            MilliSecondsSleep = System.Convert.ToInt32(1000 / Milliseconds) - 4
                            While Not StopRequested
                                ' While akc is False no frame is drawn; the loop only sleeps 8 ms
                                ' and polls StopRequested again.
                                Select Case AppConstants.MainForm.akc
                                    Case False
                                        Thread.Sleep(8)
                                    Case Else
                                        ' e1 counts frames. The first end check happens on frame
                                        ' 17. Resetting e1 to 15 then repeats the check every
                                        ' second frame: 17, 19, 21 and so on.
                                        e1 += 1
                                        If e1 > 16 Then
                                            e1 = 15
                                            Select Case False
                                                ' This matches once Position() reaches a - 2 or
                                                ' more.
                                                Case Not player.Position() >= player.Length - 2L
                                                    Select Case False
                                                        ' StopAtEnd ends playback at the clip's end instead
                                                        ' of looping.
                                                        Case Not StopAtEnd
                                                            Exit While
                                                        Case Not (AppConstants.MainForm.aik AndAlso AppConstants.MainForm.aoq AndAlso AppConstants.MainForm.GameList(AppConstants.MainForm.mm).Manufacturer <> "")
                                                            ' The logo scroll runs on this thread, so no video
                                                            ' frames are drawn until it finishes or a stop is
                                                            ' requested. The clip then restarts from 0.
                                                            ScrollLogo()

                                                            player.SeekInternal(0)
                                                            player.PlayInternal()
                                                        Case Else
                                                            ' Without the logo conditions the clip simply loops.
                                                            player.SeekInternal(0)
                                                    End Select
                                            End Select
                                        End If
                                        MillisecondStart = Environment.TickCount


                                        renderDevice.ah(True)
                                        If AppConstants.ar Then mediaRenderer.u.e = True
                                        player.UpdateFrame(mediaRenderer, False)
                                        Select Case keepAspect
                                            Case False
                                                mediaRenderer.a(New Rectangle(0, 0, Me.Width, Me.Height), StringHelper.g(255))
                                            Case Else
                                                ' Letterbox: the height is scaled by form width /
                                                ' source width and the frame is centred vertically.
                                                ' Example: a 1280x720 source on a 711x660 form gives
                                                ' a height of 711 * 720 / 1280 = 399.9, rounded to
                                                ' 400, and a top of 330 - 200 = 130.
                                                Dim ImageHeight As Integer = System.Convert.ToInt32(mediaRenderer.u.b * (Me.Width / mediaRenderer.u.a))
                                                mediaRenderer.a(New Rectangle(0, System.Convert.ToInt32((Me.Height / 2) - (ImageHeight / 2)), Me.Width, ImageHeight), StringHelper.g(255))
                                        End Select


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
                                        renderDevice.an()


                                End Select
                            End While

                        Catch
                        End Try
                        ' Reached when a stop is requested or a drawing call throws. The player
                        ' and renderer are released before the thread ends.
                        Try
                            If player IsNot Nothing Then
                                player.Dispose()
                                player = Nothing
                            End If
                        Catch
                        End Try
                        DisposeRenderer(mediaRenderer)
                    Case "gif", "bmp", "png", "jpg", "jpeg", "apng"
                        showingImage = True
                        If player IsNot Nothing Then
                            player.Dispose()
                            player = Nothing
                        End If
                        DisposeRenderer(logoRenderer)
                        DisposeRenderer(mediaRenderer)
                        Try
                            ' canvasWidth = 0 marks the canvas size as stale; it starts at 0 and
                            ' DMD_ResizeEnd resets it. The size is reread from DisplayBox and the
                            ' old bitmap and its Graphics are disposed together, so both get
                            ' rebuilt below.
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
                                ' Line2311. The GDI+ drawing below is reached only when
                                ' renderDevice is Nothing.
                                Case renderDevice Is Nothing
                                    Try
                                        DisposeRenderer(mediaRenderer)
                                        mediaRenderer = New AnimatedLayer(mediaPath, renderDevice, False, True)

                                        Select Case False
                                            Case Not DisplayBox.Visible
                                                DisplayBox.Visible = False
                                        End Select


                                        Loading = False
                                        Select Case False
                                            Case Not StopRequested
                                                GoTo Line2311
                                        End Select
                                        Dim xl As Integer
                                        xl = 0

                                        While Not StopRequested
                                            ' 366 already exceeds 255, so the value passed to
                                            ' StringHelper.g is 255 from the first frame.
                                            xl = xl + 366
                                            If xl > 255 Then xl = 255
                                            renderDevice.ah(True)
                                            Select Case False
                                                Case Else
                                                    Select Case keepAspect
                                                        Case False
                                                            mediaRenderer.a(New Rectangle(0, 0, canvasWidth, canvasHeight), StringHelper.g(xl))
                                                        Case Else
                                                            Dim ImageHeight As Integer = System.Convert.ToInt32(mediaRenderer.u.b * (canvasWidth / mediaRenderer.u.a))
                                                            mediaRenderer.a(New Rectangle(0, System.Convert.ToInt32((canvasHeight / 2) - (ImageHeight / 2)), canvasWidth, ImageHeight), StringHelper.g(xl))
                                                    End Select
                                            End Select

                                            System.Threading.Thread.Sleep(13)
                                            ' When stopping, an() is still called before leaving,
                                            ' so every ah(True) above has a matching an().
                                            Select Case False
                                                Case Not StopRequested
                                                    Try

                                                        renderDevice.an()

                                                        Exit While
                                                    Catch
                                                        Exit While
                                                    End Try
                                            End Select

                                            ' The first Case matches when bbs is True and does
                                            ' nothing. When bbs is False, the frame takes two more
                                            ' 13 ms waits with a stop check between them.
                                            Select Case False
                                                Case Not mediaRenderer.bbs
                                                Case Else
                                                    System.Threading.Thread.Sleep(13)

                                                    Select Case False
                                                        Case Not StopRequested
                                                            Try

                                                                renderDevice.an()

                                                                Exit While
                                                            Catch
                                                                Exit While
                                                            End Try
                                                    End Select

                                                    System.Threading.Thread.Sleep(13)


                                            End Select
                                            renderDevice.an()

                                            ' The logo scrolls only when aoq, aik and a non-empty
                                            ' lm(mm).ao all hold and more than 8000 ms have passed
                                            ' since aij. ScrollLogo stamps aij again when it ends,
                                            ' so the gap is counted from the end of the last
                                            ' scroll.
                                            Select Case False
                                                Case AppConstants.MainForm.aoq AndAlso AppConstants.MainForm.aik AndAlso AppConstants.MainForm.GameList(AppConstants.MainForm.mm).Manufacturer <> ""
                                                Case System.Environment.TickCount - AppConstants.MainForm.aij > 8000
                                                Case Else
                                                    AppConstants.MainForm.aij = Environment.TickCount

                                                    ScrollLogo()
                                            End Select
                                        End While

                                    Catch
                                    End Try
                                    DisposeRenderer(mediaRenderer)

                                    GoTo Line2311
                            End Select

                            Try


                                LoadImage(mediaPath)

                                Select Case False
                                    ' LoadImage leaves sourceImage as Nothing on any failure, and
                                    ' that case goes straight to cleanup. An image with a zero
                                    ' dimension raises "Bad Image". The Catch at the end of this
                                    ' branch absorbs it, so the thread still reaches cleanup.
                                    Case sourceImage IsNot Nothing
                                        GoTo Line2311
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
                                ' The first Case matches when a canvas already exists. A new
                                ' bitmap is made only after the size check above has discarded the
                                ' old one, so it always matches canvasWidth x canvasHeight.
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
                                ' The Graphics is created only together with a new canvas, and
                                ' both are disposed as a pair at the size check. It is therefore
                                ' always bound to the current canvasBitmap.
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
                                canvasGraphics.Clear(Color.Black)
                                Select Case False
                                    ' An image 1 pixel wide or high is not drawn and leaves the
                                    ' canvas black.
                                    Case Not (sourceImage.Width > 1 And sourceImage.Height > 1)
                                        Select Case keepAspect
                                            Case False
                                                canvasGraphics.DrawImage(sourceImage, New Rectangle(0, 0, canvasWidth, canvasHeight))
                                            Case Else
                                                ' The same letterbox rule as the video path, applied
                                                ' with the cached canvas size instead of the form
                                                ' size.
                                                Dim ImageHeight As Integer = System.Convert.ToInt32(sourceImage.Height * (canvasWidth / sourceImage.Width))
                                                canvasGraphics.DrawImage(sourceImage, New Rectangle(0, System.Convert.ToInt32((canvasHeight / 2) - (ImageHeight / 2)), canvasWidth, ImageHeight))
                                        End Select
                                End Select
                            Catch
                            End Try

                            ' Only the canvas is kept; the decoded source is released straight
                            ' after drawing.
                            Try
                                sourceImage.Dispose()
                            Catch
                            End Try
                            Try
                                sourceImage = Nothing
                            Catch
                            End Try
                            ' A visible box needs only its own refresh. A hidden one is made
                            ' visible first and the whole form is refreshed. frameReady stays
                            ' False during either refresh.
                            DisplayBox.Image = canvasBitmap
                            Select Case False
                                Case Not DisplayBox.Visible
                                    frameReady = False
                                    Try
                                        DisplayBox.Refresh()
                                    Catch
                                    End Try
                                    GoTo Line1706
                            End Select
                            Select Case False
                                Case Else
                                    DisplayBox.Visible = True
                                    frameReady = False
                                    Try
                                        Me.Refresh()
                                    Catch
                                    End Try
                                    GoTo Line1706
                            End Select
Line1706:
                            Select Case False
                                Case Else
                                    frameReady = True
                                    ' The thread holds for 40 ms after the still is shown before
                                    ' it goes into cleanup.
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
Line2459:
        Catch
        End Try
' Cleanup runs on every exit path. workerBusy is cleared last because PlayMedia and StartFadeOut
' spin until it is False. Clearing it earlier would let a new worker start while this one is still
' disposing.
Line2311:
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
        Loading = False
        workerBusy = False
    End Sub
    ''' <summary>
    ''' ByRef clears the caller's field, so repeated calls on the same field are harmless and
    ''' Nothing is skipped.
    ''' </summary>
    Public Sub DisposeRenderer(ByRef a As AnimatedLayer)
        If a IsNot Nothing Then
            a.c()
            a = Nothing
        End If
    End Sub
    Private Sub DisplayBox_Click(sender As Object, e As EventArgs) Handles DisplayBox.Click


    End Sub
    ''' <summary>
    ''' This runs either as its own worker from StartFadeOut or inline on the playback thread. The
    ''' logo starts at the bottom edge and fades in by 6 per frame, reaching the 255 cap after 43
    ''' frames. It rises 0.71 * scalefactor pixels per frame and stops once it is fully above the
    ''' top.
    ''' </summary>
    Private Sub ScrollLogo()
        Try
            Select Case False
                Case logoRenderer Is Nothing
                    logoRenderer.c()
                    logoRenderer = Nothing
            End Select

            DisplayBox.Visible = False
            Dim logoImage As Bitmap = AppConstants.MainForm.gu(AppConstants.MainForm.ale)
            Dim scalefactor As Double
            ' scalefactor fits the logo to the box width. Example: a 256-pixel logo in a 711-pixel
            ' box gives about 2.78, so the logo rises about 1.97 pixels per frame.
            scalefactor = DisplayBox.Width / logoImage.Width
            Dim alfx As Integer
            alfx = 0
            Dim llpos As Double
            llpos = DisplayBox.Height
            logoRenderer = New AnimatedLayer(logoImage, renderDevice)
            Loading = False
            While Not StopRequested

                Select Case False
                    Case AppConstants.MainForm.akc
                        Thread.Sleep(8)
                    Case Else
                        renderDevice.ah(True)
                        logoRenderer.a(New RectangleF(DisplayBox.Left, DisplayBox.Top + llpos, DisplayBox.Width, logoRenderer.u.b * scalefactor), New Rectangle(0, 0, logoRenderer.u.a, logoRenderer.u.b), StringHelper.g(alfx))
                        alfx += 6
                        Select Case False
                            Case Not alfx >= 255
                                alfx = 255
                        End Select
                        llpos -= scalefactor * 0.71
                        Select Case False
                            ' The end test uses the scaled logo height, so the scroll finishes
                            ' exactly when the logo's bottom edge passes y = 0.
                            Case Not llpos < -logoRenderer.u.b * scalefactor
                                logoRenderer.c()
                                logoRenderer = Nothing
                                renderDevice.an()
                                Exit While
                        End Select
                        Thread.Sleep(4)
                        renderDevice.an()
                End Select
            End While
        Catch ex As Exception


            AppConstants.MainForm.LogMessage(ex.Message & StringHelper.aut & ex.StackTrace)

        End Try
        Try

            If logoRenderer IsNot Nothing Then
                logoRenderer.c()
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
            ' The timestamp is taken after the scroll ends, so the 8000 ms gap in RunPlayback
            ' counts from here.
            AppConstants.MainForm.aij = Environment.TickCount

        Catch
        End Try
        Loading = False
        workerBusy = False
    End Sub
    Public Sub LoadImage(a As String)
        Try
            Try
                Select Case False
                    ' The previous source is released and cleared before loading. Any failure
                    ' below then leaves sourceImage as Nothing, which RunPlayback checks for.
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
            Dim ms As New MemoryStream(File.ReadAllBytes(a))
                sourceImage = New Bitmap(ms)
        Catch ex As OutOfMemoryException
            outOfMemoryCount += 1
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
            ' Both handlers return here without rethrowing, so a failed load reaches the caller
            ' only as sourceImage being Nothing.
            Try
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
        ' Zero makes the next still image rebuild the canvas at the new size.
        canvasWidth = 0
    End Sub
End Class
