' Handles the media side of the main window. It builds a framed still texture, opens preview
' images and videos into rotating layer slots, swaps system underlay and overlay layers when the
' selected game's system changes, and advances the music playlist. It also filters window messages
' and painting until the window is ready, and maps shortcut keys to brightness, rotation and
' navigation. OpenMedia, RefreshOverlays and RenderFramedImage read the shared GameList and
' SelectedIndex, and they replace form-level layers such as MainImage, StillSlots,
' VideoFrameSlots, UnderlayImage and OverlayImage by calling DisposeAndClear before assigning new
' ones. StopBackgroundWork undoes all of this: it stops the workers, waits with a time limit for
' the loader and screen threads, and then releases every layer.
Option Strict On

Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.IO
Imports System.Security.Permissions
Imports DirectShowLib

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Draws the selected game's current media image onto a screen-sized bitmap with a translucent
    ''' black fill, scales and centres it inside a 3-pixel white frame, and turns the result into
    ''' MainImage. Returns False if the image file cannot be loaded or the texture cannot be
    ''' created, and True otherwise.
    ''' </summary>
    Private Function RenderFramedImage() As Boolean
        Dim bmpSource As Bitmap
        Dim bmpTemp As Bitmap
        Dim g As Graphics


        Try
            ' The source is MediaPaths(MediaIndex) of the selected game. A load error returns
            ' False before any other bitmap or Graphics object exists, so nothing needs disposing
            ' on that path.
            bmpSource = New Bitmap(GameList(SelectedIndex).MediaPaths(MediaIndex))
        Catch ex As Exception
            Return False
        End Try


        bmpTemp = New Bitmap(AppArgs.ScreenWidth, AppArgs.ScreenHeight)
        g = Graphics.FromImage(bmpTemp)
        ' Alpha 120 of 255 leaves the area outside the picture partly transparent black rather
        ' than opaque.
        g.Clear(Color.FromArgb(120, 0, 0, 0))

        Using bFrameBrush As New SolidBrush(Color.FromArgb(190, 255, 255, 255))
            Dim dImageWidth As Integer
            Dim dScaleWidth As Double
            Dim dImageHeight As Integer
            Dim dImageLeft As Integer
            Dim dImageTop As Integer
            ' This branch covers cabinet, vertical or rotated layouts. A source whose height/width
            ' ratio is under 1.3 is fitted to the full width, centred vertically and framed. A
            ' taller source is stretched over the whole bitmap with no frame.
            If AppArgs.IsCabinet Or AppArgs.IsVertical Or AppArgs.Rotation > 0 Then
                Dim dAspectRatio As Double
                dAspectRatio = bmpSource.Height / bmpSource.Width
                ' Example with a 1080x1920 screen and a 640x480 image: ratio 0.75, scale 1080/640
                ' = 1.6875, height 810, left 0, top 960 - 405 = 555.
                If dAspectRatio < 1.3 Then
                    dImageWidth = bmpTemp.Width
                    dScaleWidth = bmpTemp.Width / bmpSource.Width
                    dImageHeight = Convert.ToInt32(bmpSource.Height * dScaleWidth)
                    dImageLeft = Convert.ToInt32(bmpTemp.Width / 2.0 - dImageWidth / 2.0)
                    dImageTop = Convert.ToInt32(bmpTemp.Height / 2.0 - dImageHeight / 2.0)
                    ' Each of the four strips is 3 pixels thick. The top and bottom strips span
                    ' the full width, while the side strips start 3 pixels down and are 6 pixels
                    ' shorter, so the corners are painted only once.
                    g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop, dImageWidth, 3))
                    g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop + 3, 3, dImageHeight - 6))
                    g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop + (dImageHeight - 3), dImageWidth, 3))
                    g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft + (dImageWidth - 3), dImageTop + 3, 3, dImageHeight - 6))
                    ' The picture is then inset by 3 pixels on every side so it sits inside the
                    ' frame. In the example above it becomes 1074x804 at (3, 558).
                    dImageLeft += 3
                    dImageTop += 3
                    dImageWidth -= 6
                    dImageHeight -= 6
                    g.DrawImage(bmpSource, New Rectangle(dImageLeft, dImageTop, dImageWidth, dImageHeight))
                Else
                    g.DrawImage(bmpSource, New Rectangle(0, 0, bmpTemp.Width, bmpTemp.Height))
                End If
            Else
                ' In the landscape layout the image is fitted to the width first. If the result is
                ' taller than the screen, it is fitted to the height instead, so the image stays
                ' within the screen in both directions.
                dImageWidth = bmpTemp.Width
                dScaleWidth = bmpTemp.Width / bmpSource.Width
                dImageHeight = Convert.ToInt32(bmpSource.Height * dScaleWidth)

                ' Example on a 1920x1080 screen with a 640x480 image: the width fit gives scale 3
                ' and height 1440, which exceeds 1080. The scale becomes 1080/480 = 2.25 and the
                ' width 1440, centred at left 240, top 0.
                If dImageHeight > bmpTemp.Height Then
                    dImageHeight = bmpTemp.Height
                    dScaleWidth = bmpTemp.Height / bmpSource.Height
                    dImageWidth = Convert.ToInt32(bmpSource.Width * dScaleWidth)
                End If
                dImageLeft = Convert.ToInt32(bmpTemp.Width / 2.0 - dImageWidth / 2.0)
                dImageTop = Convert.ToInt32(bmpTemp.Height / 2.0 - dImageHeight / 2.0)
                g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop, dImageWidth, 3))
                g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop + 3, 3, dImageHeight - 6))
                g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft, dImageTop + (dImageHeight - 3), dImageWidth, 3))
                g.FillRectangle(bFrameBrush, New Rectangle(dImageLeft + (dImageWidth - 3), dImageTop + 3, 3, dImageHeight - 6))
                dImageLeft += 3
                dImageTop += 3
                dImageWidth -= 6
                dImageHeight -= 6
                g.DrawImage(bmpSource, New Rectangle(dImageLeft, dImageTop, dImageWidth, dImageHeight))
            End If
        End Using

        ' The old MainImage is released before the new texture is assigned. On failure MainImage
        ' is cleared as well, so no main image is left rather than the previous one.
        Try
            ' remove main image
            Call DisposeAndClear(MainImage)

            MainImage = CreateTexture(bmpTemp)
        Catch ex As Exception
            g.Dispose()
            bmpTemp.Dispose()
            bmpSource.Dispose()

            Call DisposeAndClear(MainImage)

            Return False
        End Try

        ' The Graphics object and both bitmaps are disposed only after CreateTexture has returned,
        ' because the texture is built from bmpTemp.
        g.Dispose()
        bmpTemp.Dispose()
        bmpSource.Dispose()


        Return True
    End Function

    ''' <summary>
    ''' Shuts down background work and releases every media layer. The worker objects are disposed
    ''' first. The method then waits for the loader thread and for the Backglass, Dmd and Topper
    ''' screen threads, and only then disposes their renderers and the form's layers, so renderers
    ''' are released after their threads have stopped or timed out.
    ''' </summary>
    Private Sub StopBackgroundWork()
        Dim i As Integer
        Dim iSleepCount As Integer

        ' stop threads

        If LoaderWorker IsNot Nothing Then

            LoaderWorker.Dispose()

            LoaderWorker = Nothing
        End If

        If MediaWorker IsNot Nothing Then

            MediaWorker.Dispose()

            MediaWorker = Nothing
        End If

        If DmdWorker IsNot Nothing Then

            DmdWorker.Dispose()

            DmdWorker = Nothing
        End If

        ' Each wait counts 5 ms sleeps and gives up once iSleepCount * 5 passes 5000, after 1001 passes or
        ' about 5 seconds. Shutdown then continues anyway. iSleepCount is reset before each wait, so the
        ' four waits can take about 20 seconds together.
        iSleepCount = 0

        ' The loader thread is not signalled here; the loop only waits for it to finish after
        ' LoaderWorker has been disposed.
        If LoadThread IsNot Nothing Then
            Do While LoadThread.IsAlive

                Thread.Sleep(5)

                iSleepCount += 1
                If iSleepCount * 5 > 5000 Then

                    Exit Do
                End If
            Loop
        End If

        iSleepCount = 0

        ' Each screen is handled only if its instance exists and its window has been created.
        ' StopRequested is raised once before the wait begins.
        If Not MainHost.Screens.BackglassInstance Is Nothing Then
            If MainHost.Screens.Backglass.Created Then

                MainHost.Screens.Backglass.StopRequested = True

                If Not MainHost.Screens.Backglass.workerThread Is Nothing Then

                    ' The loop also waits on workerBusy, not only on the thread being alive.
                    ' StopRequested is set again on every pass.
                    Do While MainHost.Screens.Backglass.workerThread.IsAlive Or MainHost.Screens.Backglass.workerBusy

                        MainHost.Screens.Backglass.StopRequested = True

                        Thread.Sleep(5)

                        iSleepCount += 1
                        If iSleepCount * 5 > 5000 Then

                            Exit Do
                        End If
                    Loop
                End If
            End If
        End If

        iSleepCount = 0

        ' The Dmd screen goes through the same stop-and-wait sequence as the backglass, with its
        ' own 5-second budget.
        If Not MainHost.Screens.DmdInstance Is Nothing Then
            If MainHost.Screens.Dmd.Created Then

                MainHost.Screens.Dmd.StopRequested = True

                If Not MainHost.Screens.Dmd.workerThread Is Nothing Then

                    Do While MainHost.Screens.Dmd.workerThread.IsAlive Or MainHost.Screens.Dmd.workerBusy

                        MainHost.Screens.Dmd.StopRequested = True

                        Thread.Sleep(5)

                        iSleepCount += 1
                        If iSleepCount * 5 > 5000 Then

                            Exit Do
                        End If
                    Loop
                End If
            End If
        End If

        iSleepCount = 0

        ' The Topper is the last screen waited on, again with a fresh 5-second budget.
        If Not MainHost.Screens.TopperInstance Is Nothing Then

            If MainHost.Screens.Topper.Created Then

                MainHost.Screens.Topper.StopRequested = True

                If Not MainHost.Screens.Topper.workerThread Is Nothing Then

                    Do While MainHost.Screens.Topper.workerThread.IsAlive Or MainHost.Screens.Topper.workerBusy

                        MainHost.Screens.Topper.StopRequested = True

                        Thread.Sleep(5)

                        iSleepCount += 1
                        If iSleepCount * 5 > 5000 Then

                            Exit Do
                        End If
                    Loop
                End If
            End If
        End If

        ' remove threaded

        If Not MainHost.Screens.BackglassInstance Is Nothing Then
            ' A renderer is disposed only for a screen whose instance was checked to exist.
            Call DisposeAndClear(MainHost.Screens.Backglass.mediaRenderer)
        End If

        If Not MainHost.Screens.DmdInstance Is Nothing Then
            Call DisposeAndClear(MainHost.Screens.Dmd.mediaRenderer)
        End If

        If Not MainHost.Screens.TopperInstance Is Nothing Then
            Call DisposeAndClear(MainHost.Screens.Topper.mediaRenderer)
        End If

        Call DisposeAndClear(MusicImage)

        Call DisposeAndClear(LauncherImage)

        Call DisposeAndClear(PowerImage)

        Call DisposeAndClear(SplashImage)

        ' StillSlots and VideoFrameSlots are cleared by index up to StringHelper.HighestIndex, so
        ' the loops follow the arrays' actual bounds.
        For i = 0 To StringHelper.HighestIndex(StillSlots)

            Call DisposeAndClear(StillSlots(i))
        Next

        For i = 0 To StringHelper.HighestIndex(VideoFrameSlots)

            Call DisposeAndClear(VideoFrameSlots(i))
        Next

        ' GameEndedState goes back to 0 together with the release of its image.
        GameEndedState = 0
        Call DisposeAndClear(GameEndedImage)

        Call DisposeAndClear(JoyLabel)

        Call DisposeAndClear(JoyLabel2)

        Call DisposeAndClear(JoyLabelBack)

        Call DisposeAndClear(JoyLabelBack2)

        Call DisposeAndClear(JoyLabelBack3)

        Call DisposeAndClear(NotesImage)

        Call DisposeAndClear(SplashImage)

        Call DisposeAndClear(DmdImage)

        Call DisposeAndClear(MainImage)

        Call DisposeAndClear(LauncherImage)

        Call DisposeAndClear(DmdPicture)

        Call DisposeAndClear(PowerImage)

        Call DisposeAndClear(MusicImage)

        Call DisposeAndClear(TableImage)

        Call DisposeAndClear(PlayfieldImage)

        Call DisposeAndClear(InstructionsImage)

        Call DisposeAndClear(OverlayImage)

        Call DisposeAndClear(JoyLabelBackRed)

        Call DisposeAndClear(JoyLabelBackYellow)

        Call DisposeAndClear(TurnImage)

        Call DisposeAndClear(UnderlayImage)

        ' Indexes 0 to 2 are used directly here, so VideoFrameSlots must hold at least three elements.
        Call DisposeAndClear(VideoFrameSlots(0))
        Call DisposeAndClear(VideoFrameSlots(1))
        Call DisposeAndClear(VideoFrameSlots(2))

        ' Each game's thumbnail is released too. GameList is indexed directly, while EffectImages
        ' is first checked for Nothing.
        For i = 0 To StringHelper.HighestIndex(GameList)

            Call DisposeAndClear(GameList(i).Thumbnail)
        Next

        If EffectImages IsNot Nothing Then
            For i = 0 To StringHelper.HighestIndex(EffectImages)

                Call DisposeAndClear(EffectImages(i))
            Next
        End If

        Call DisposeAndClear(TurnImage)
    End Sub

    ''' <summary>
    ''' Keeps UnderlayImage and OverlayImage matched to the selected game's system. With bReset it
    ''' only rebuilds the per-database underlay and overlay paths, forgets the current ones and
    ''' returns False. Otherwise it loads a new layer when the system or the chosen path differs,
    ''' and returns True if either layer was replaced.
    ''' </summary>
    Private Function RefreshOverlays(bReset As Boolean) As Boolean

        Dim bChanged As Boolean

        bChanged = False

        If bReset Then

            ' Clearing these three values makes the next non-reset call look the system up again
            ' and reload both layers.
            CurrentDatabase = ""


            CurrentUnderlay = ""
            CurrentOverlay = ""

            Dim sPathUnderlays As String
            Dim sPathOverlays As String

            sPathUnderlays = AppPaths.BasePath + "\Media\System Underlays\"
            sPathOverlays = AppPaths.BasePath + "\Media\System Overlays\"

            ' Not binds tighter than And, and And tighter than Or, so this reads: desktop mode, or
            ' neither cabinet nor vertical with no rotation. The same test picks the horizontal
            ' defaults further down.
            If DesktopMode Or Not (AppArgs.IsCabinet Or AppArgs.IsVertical) And AppArgs.Rotation = 0 Then

                sPathUnderlays = AppPaths.BasePath + "\Media\System Underlays Desktop\"
                sPathOverlays = AppPaths.BasePath + "\Media\System Overlays Desktop\"
            End If

            Dim iDb As Integer
            For iDb = 0 To StringHelper.HighestIndex(Databases)

                Databases(iDb).systemunderlay = ""
                Databases(iDb).systemoverlay = ""

                ' Extensions are probed in the order gif, apng, png, and the first file found
                ' wins. If none is found the path stays empty and the defaults are used later. For
                ' example, with both name.apng and name.png present, the apng is used.
                If FileExistsAt(sPathUnderlays + Databases(iDb).systemname + ".gif") Then

                    Databases(iDb).systemunderlay = sPathUnderlays + Databases(iDb).systemname + ".gif"
                ElseIf FileExistsAt(sPathUnderlays + Databases(iDb).systemname + ".apng") Then

                    Databases(iDb).systemunderlay = sPathUnderlays + Databases(iDb).systemname + ".apng"
                ElseIf FileExistsAt(sPathUnderlays + Databases(iDb).systemname + ".png") Then

                    Databases(iDb).systemunderlay = sPathUnderlays + Databases(iDb).systemname + ".png"
                End If

                If FileExistsAt(sPathOverlays + Databases(iDb).systemname + ".gif") Then

                    Databases(iDb).systemoverlay = sPathOverlays + Databases(iDb).systemname + ".gif"
                ElseIf FileExistsAt(sPathOverlays + Databases(iDb).systemname + ".apng") Then

                    Databases(iDb).systemoverlay = sPathOverlays + Databases(iDb).systemname + ".apng"
                ElseIf FileExistsAt(sPathOverlays + Databases(iDb).systemname + ".png") Then

                    Databases(iDb).systemoverlay = sPathOverlays + Databases(iDb).systemname + ".png"
                End If
            Next

            Return False
        End If

        ' An out-of-range SelectedIndex, including any negative value, leaves the layers as they
        ' are.
        If SelectedIndex < 0 Or SelectedIndex > StringHelper.HighestIndex(GameList) Then

            Return False
        End If

        Dim sDatabaseName As String

        sDatabaseName = StringHelper.TrimmedText(GameList(SelectedIndex).SystemSection)

        ' If the system is the same as last time there is nothing to do. The comparison uses the
        ' trimmed name, while the database search below compares against its lower-cased form.
        If sDatabaseName = CurrentDatabase Then

            Return False
        End If

        Dim iIndex As Integer

        iIndex = -1

        Dim i As Integer
        ' The loop does not stop at a match, so if several databases share a section name, the
        ' last one is used.
        For i = 0 To StringHelper.HighestIndex(Databases)

            If Databases(i).systemsectionname = StringHelper.InLowerCase(sDatabaseName) Then

                iIndex = i
            End If
        Next


        ' CurrentDatabase is stored before the not-found check. An unknown system is therefore not
        ' searched again until the selection moves to another system or a reset happens.
        CurrentDatabase = sDatabaseName

        If iIndex < 0 Then

            Return False
        End If


        ' Default paths are resolved once and cached. If neither the gif nor the apng exists, the
        ' png path is taken without checking it; its existence is tested later.
        If DefaultOverlay = "" Then
            If FileExistsAt(AppPaths.BasePath + "\Media\Images\Overlay.gif") Then

                DefaultOverlay = AppPaths.BasePath + "\Media\Images\Overlay.gif"
            ElseIf FileExistsAt(AppPaths.BasePath + "\Media\Images\Overlay.apng") Then

                DefaultOverlay = AppPaths.BasePath + "\Media\Images\Overlay.apng"
            Else

                DefaultOverlay = AppPaths.BasePath + "\Media\Images\Overlay.png"
            End If
        End If

        If DefaultUnderlay = "" Then
            If FileExistsAt(AppPaths.BasePath + "\Media\Images\Underlay.gif") Then

                DefaultUnderlay = AppPaths.BasePath + "\Media\Images\Underlay.gif"
            ElseIf FileExistsAt(AppPaths.BasePath + "\Media\Images\Underlay.apng") Then

                DefaultUnderlay = AppPaths.BasePath + "\Media\Images\Underlay.apng"
            Else

                DefaultUnderlay = AppPaths.BasePath + "\Media\Images\Underlay.png"
            End If
        End If

        ' The horizontal defaults are resolved only in the desktop orientation, which is the only
        ' case in which they are read.
        If DesktopMode Or Not (AppArgs.IsCabinet Or AppArgs.IsVertical) And AppArgs.Rotation = 0 Then

            If DefaultOverlayHoriz = "" Then
                If FileExistsAt(AppPaths.BasePath + "\Media\Images\Overlay_Horiz.gif") Then

                    DefaultOverlayHoriz = AppPaths.BasePath + "\Media\Images\Overlay_Horiz.gif"
                ElseIf FileExistsAt(AppPaths.BasePath + "\Media\Images\Overlay_Horiz.apng") Then

                    DefaultOverlayHoriz = AppPaths.BasePath + "\Media\Images\Overlay_Horiz.apng"
                Else

                    DefaultOverlayHoriz = AppPaths.BasePath + "\Media\Images\Overlay_Horiz.png"
                End If
            End If

            If DefaultUnderlayHoriz = "" Then
                If FileExistsAt(AppPaths.BasePath + "\Media\Images\Underlay_Horiz.gif") Then

                    DefaultUnderlayHoriz = AppPaths.BasePath + "\Media\Images\Underlay_Horiz.gif"
                ElseIf FileExistsAt(AppPaths.BasePath + "\Media\Images\Underlay_Horiz.apng") Then

                    DefaultUnderlayHoriz = AppPaths.BasePath + "\Media\Images\Underlay_Horiz.apng"
                Else

                    DefaultUnderlayHoriz = AppPaths.BasePath + "\Media\Images\Underlay_Horiz.png"
                End If
            End If
        End If

        If Databases(iIndex).systemunderlay = "" Then

            Dim sDefaultPath As String

            sDefaultPath = DefaultUnderlay
            If DesktopMode Or Not (AppArgs.IsCabinet Or AppArgs.IsVertical) And AppArgs.Rotation = 0 Then

                sDefaultPath = DefaultUnderlayHoriz
            End If

            ' If no default file exists, CurrentUnderlay still moves to the new path and the old
            ' layer is released. That leaves no underlay, and bChanged stays False.
            If CurrentUnderlay <> sDefaultPath Then

                Call DisposeAndClear(UnderlayImage)

                CurrentUnderlay = sDefaultPath

                ' Existence is tested only on the first call that reaches this point. Later calls
                ' reuse UnderlayExists even if sDefaultPath differs from the path first tested.
                If Not UnderlayChecked Then

                    UnderlayChecked = True
                    If FileExistsAt(sDefaultPath) Then

                        UnderlayExists = True
                    End If
                End If

                If UnderlayExists Then

                    ' UnderlayFrame is reset to 0 each time a new underlay layer is created.
                    UnderlayFrame = 0

                    UnderlayImage = New AnimatedLayer(sDefaultPath, Device)

                    bChanged = True
                End If
            End If
        Else
            If CurrentUnderlay <> Databases(iIndex).systemunderlay Then

                UnderlayFrame = 0

                CurrentUnderlay = Databases(iIndex).systemunderlay
                Call DisposeAndClear(UnderlayImage)
                ' Database paths were checked with FileExistsAt during the reset, so they are loaded
                ' without another check.
                UnderlayImage = New AnimatedLayer(Databases(iIndex).systemunderlay, Device)

                bChanged = True
            End If
        End If

        ' The overlay follows the same rules as the underlay, with its own checked, exists and
        ' frame fields.
        If Databases(iIndex).systemoverlay = "" Then

            Dim sDefaultPath As String

            sDefaultPath = DefaultOverlay
            If DesktopMode Or Not (AppArgs.IsCabinet Or AppArgs.IsVertical) And AppArgs.Rotation = 0 Then

                sDefaultPath = DefaultOverlayHoriz
            End If

            If CurrentOverlay <> sDefaultPath Then
                CurrentOverlay = sDefaultPath

                Call DisposeAndClear(OverlayImage)

                If Not OverlayChecked Then

                    OverlayChecked = True
                    If FileExistsAt(sDefaultPath) Then
                        OverlayExists = True
                    End If
                End If

                If OverlayExists Then

                    OverlayFrame = 0

                    OverlayImage = New AnimatedLayer(sDefaultPath, Device)

                    bChanged = True
                End If
            End If
        Else
            If CurrentOverlay <> Databases(iIndex).systemoverlay Then

                OverlayFrame = 0

                CurrentOverlay = Databases(iIndex).systemoverlay

                Call DisposeAndClear(OverlayImage)
                OverlayImage = New AnimatedLayer(Databases(iIndex).systemoverlay, Device)
                bChanged = True
            End If
        End If

        ' The result is True only if at least one layer was actually created in this call.
        Return bChanged
    End Function

    ''' <summary>
    ''' Shows sPath in the preview area. Still images (png, jpg, jpeg, apng) load into the next of
    ''' three StillSlots. Videos (avi, mpeg, mpg, mkv, mp4, m4v, f4v, flv) and .url shortcuts open
    ''' in a new MediaPlayer and get a layer in the next of three VideoFrameSlots. It returns True
    ''' when something is shown. PreviewState ends at 3 for a still, 1 for a video, and 2 after a
    ''' clear or a failed video open.
    ''' </summary>
    Private Function OpenMedia(sPath As String) As Boolean

        VideoFailed = False

        Dim sURL As String

        sURL = ""

        ' A .url file is read as INI, and the value under InternetShortcut url is kept in sURL.
        ' sPath becomes a path under a random numbered folder ending in .mp4, so it takes the
        ' video branch of the extension check. Rnd() is in [0, 1), so the folder number runs from
        ' 0 to 30000. sURL replaces sPath just before Player.Open.
        If StringHelper.TrimmedText(Path.GetExtension(sPath)) = ".url" Then
            Dim shortcut As IniFile

            shortcut = New IniFile(sPath)

            sURL = shortcut.ReadValue("InternetShortcut", "url")

            shortcut.Release()

            sPath = "C:\" + CInt(Rnd() * 30000.0F).ToString() + "\httpfilename.mp4"
        End If

        Try
            Dim frameState As RenderState
            frameState = New RenderState


            ' The literal path "clear" releases the player and empties the preview instead of
            ' loading anything.
            If StringHelper.TrimmedText(sPath) = "clear" Then

                PreviewState = 2

                CurrentMediaPath = ""

                Try
                    If Player IsNot Nothing Then
                        Player.Dispose()
                        Player = Nothing
                    End If
                Catch
                End Try

                Return False
            End If


            Dim sExt As String

            sExt = StringHelper.TrimmedText(StringHelper.ReplaceAll(Path.GetExtension(sPath), ".", ""))

            ' Video extensions pass through unchanged, and still extensions first release any
            ' player. Anything else, gif included, returns False without touching PreviewState.
            Select Case sExt
                Case "avi", "mpeg", "mpg", "mkv", "mp4", "m4v", "f4v", "flv"
                Case "png", "jpg", "jpeg", "apng"
                    Try
                        If Player IsNot Nothing Then
                            Player.Dispose()
                            Player = Nothing
                        End If
                    Catch
                    End Try
                Case Else


                    Return False
            End Select

            If sPath = "" And CurrentMediaPath <> "" Then

                sPath = CurrentMediaPath
            End If

            If sPath = "" And CurrentMediaPath = "" Then

                Return False
            End If


            Try
                ' FrameSlot names the next video slot to fill, so the slot filled last is the one
                ' before it: slot 0 when FrameSlot is 1, slot 1 when it is 2, and slot 2 when it
                ' is 0. And binds tighter than Or, giving three pairs. If that slot or the current
                ' still slot holds a layer, True is returned without reopening.
                If CurrentMediaPath = StringHelper.TrimmedText(sPath) Then
                    If Not VideoFrameSlots(0) Is Nothing And FrameSlot = 1 Or _
                    Not VideoFrameSlots(1) Is Nothing And FrameSlot = 2 Or _
                    Not VideoFrameSlots(2) Is Nothing And FrameSlot = 0 Then

                        Return True
                    End If

                    If Not StillSlots(StillIndex) Is Nothing Then

                        Return True
                    End If
                End If
            Catch ex As Exception

                Return False
            End Try


            ' Any existing player is disposed and a new one created on every call that gets this
            ' far, including calls for still images.
            If Player Is Nothing Then

                Player = New MediaPlayer
            Else
                Player.Dispose()
                Player = New MediaPlayer
            End If


            Dim bNoLoop As Boolean

            If CurrentMediaPath = StringHelper.TrimmedText(sPath) Then

                Dim sSameFileExt As String

                sSameFileExt = StringHelper.ReplaceAll(StringHelper.TrimmedText(Path.GetExtension(sPath)), ".", "")
                If sSameFileExt = "apng" Or sSameFileExt = "png" Or _
                sSameFileExt = "jpg" Or sSameFileExt = "jpeg" Then

                    ' StillIndex cycles 0, 1, 2, 0, so the new still goes into a slot other than
                    ' the one last loaded. For example, from 2 it wraps to 0, and that slot's old
                    ' layer is released first.
                    StillIndex += 1

                    If StillIndex > 2 Then

                        StillIndex = 0
                    End If

                    Try

                        Call DisposeAndClear(StillSlots(StillIndex))
                    Catch
                    End Try

                    Try

                        StillSlots(StillIndex) = New AnimatedLayer(sPath, Device)

                        ' FrameSizes shares its index with StillSlots and records the loaded
                        ' content's pixel size.
                        FrameSizes(StillIndex) = New Size(StillSlots(StillIndex).State.GetContentWidth(), StillSlots(StillIndex).State.GetContentHeight())
                    Catch
                        Call DisposeAndClear(StillSlots(StillIndex))

                        ' On a load failure the slot is cleared and CurrentMediaPath emptied, so a
                        ' later call with the same path loads again rather than taking the early
                        ' return.
                        CurrentMediaPath = ""

                        Return False
                    End Try


                    PreviewState = 3

                    ' FadeStep 50 and FadeDone False are set for every newly shown still; the
                    ' video path sets the same pair.
                    FadeStep = 50

                    FadeDone = False

                    CurrentMediaPath = StringHelper.TrimmedText(sPath)
                    Return True
                Else
                    Try

                        If Player Is Nothing Then

                            Player = New MediaPlayer
                        End If

                        ' Looping follows NoLoop, except that attract mode with AttractLoop set
                        ' always loops.
                        bNoLoop = NoLoop
                        If AttractMode And AttractLoop Then

                            bNoLoop = False
                        End If

                        If sURL <> "" Then

                            sPath = sURL
                        End If


                        ' When a shortcut was given, the player opens the address from sURL. A
                        ' False result or an exception sets VideoFailed and PreviewState 2 and
                        ' returns False.
                        If Player.Open(Me, Device, 0, sPath, False, bNoLoop) = False Then

                            PreviewState = 2

                            CurrentMediaPath = ""
                            VideoFailed = True
                            Return False
                        End If
                    Catch

                        VideoFailed = True
                        PreviewState = 2

                        CurrentMediaPath = ""
                        Return False
                    End Try
                End If
            Else
                Dim sNewFileExt As String

                sNewFileExt = StringHelper.ReplaceAll(StringHelper.TrimmedText(Path.GetExtension(sPath)), ".", "")
                If sNewFileExt = "apng" Or sNewFileExt = "png" Or _
                sNewFileExt = "jpg" Or sNewFileExt = "jpeg" Then

                    StillIndex += 1

                    If StillIndex > 2 Then

                        StillIndex = 0
                    End If

                    Try

                        Call DisposeAndClear(StillSlots(StillIndex))
                    Catch
                    End Try

                    Try

                        StillSlots(StillIndex) = New AnimatedLayer(sPath, Device)

                        FrameSizes(StillIndex) = New Size(StillSlots(StillIndex).State.GetContentWidth(), StillSlots(StillIndex).State.GetContentHeight())
                    Catch
                        Call DisposeAndClear(StillSlots(StillIndex))

                        CurrentMediaPath = ""

                        Return False
                    End Try


                    PreviewState = 3

                    FadeStep = 50

                    FadeDone = False

                    CurrentMediaPath = StringHelper.TrimmedText(sPath)
                    Return True
                End If

                Try
                    bNoLoop = NoLoop
                    If AttractMode And AttractLoop Then

                        bNoLoop = False
                    End If


                    If Player Is Nothing Then

                        Player = New MediaPlayer
                    End If

                    If sURL <> "" Then

                        sPath = sURL
                    End If

                    If Player.Open(Me, Device, 0, sPath, False, bNoLoop) = False Then

                        VideoFailed = True
                        PreviewState = 2

                        CurrentMediaPath = ""
                        Return False
                    End If
                Catch
                    VideoFailed = True
                    PreviewState = 2

                    CurrentMediaPath = ""
                    Return False
                End Try
            End If


            Try
                ' Player.VideoFrameHeight() is used as the frame height below. A width or height under
                ' 2 is treated as a failed open.
                If Player.VideoWidth() < 2 Or Player.VideoFrameHeight() < 2 Then

                    VideoFailed = True
                    CurrentMediaPath = ""
                    PreviewState = 2
                    Return False
                End If
            Catch
                VideoFailed = True
                CurrentMediaPath = ""
                PreviewState = 2
                Return False
            End Try


            Try

                ' A frame layer is built only when PlayInternal returns True. A False result or an
                ' exception falls through to the failure lines after this block.
                If Player.PlayInternal() Then


                    ' The video layer rotates through slots 0, 1 and 2, and FrameSlot moves to the
                    ' next one; filling slot 2 sets FrameSlot to 0. frameState is reset and sized
                    ' to the video before each layer is built, and FrameSizes gets
                    ' Player.VideoSize at the same index.
                    If FrameSlot = 0 Then
                        Try
                            Call DisposeAndClear(VideoFrameSlots(0))
                            frameState.ResetDefaults()
                            frameState.SetContentWidth(Player.VideoWidth())
                            frameState.SetContentHeight(Player.VideoFrameHeight())
                            VideoFrameSlots(0) = New AnimatedLayer(frameState, Device, False, True)


                            FrameSizes(0) = Player.VideoSize
                            FrameSlot = 1
                        Catch
                            ' If the layer cannot be built, all three video slots are released and
                            ' VideoFailed is set. Execution still continues to the lines below,
                            ' which set PreviewState 1 and return True.
                            VideoFailed = True
                            Call DisposeAndClear(VideoFrameSlots(0))
                            Call DisposeAndClear(VideoFrameSlots(1))
                            Call DisposeAndClear(VideoFrameSlots(2))
                        End Try
                    ElseIf FrameSlot = 1 Then
                        Try
                            Call DisposeAndClear(VideoFrameSlots(1))
                            frameState.ResetDefaults()
                            frameState.SetContentWidth(Player.VideoWidth())
                            frameState.SetContentHeight(Player.VideoFrameHeight())
                            VideoFrameSlots(1) = New AnimatedLayer(frameState, Device, False, True)


                            FrameSizes(1) = Player.VideoSize
                            FrameSlot = 2
                        Catch
                            VideoFailed = True
                            Call DisposeAndClear(VideoFrameSlots(0))
                            Call DisposeAndClear(VideoFrameSlots(1))
                            Call DisposeAndClear(VideoFrameSlots(2))
                        End Try
                    Else
                        Try
                            Call DisposeAndClear(VideoFrameSlots(2))
                            frameState.ResetDefaults()
                            frameState.SetContentWidth(Player.VideoWidth())
                            frameState.SetContentHeight(Player.VideoFrameHeight())
                            VideoFrameSlots(2) = New AnimatedLayer(frameState, Device, False, True)


                            FrameSizes(2) = Player.VideoSize
                            FrameSlot = 0

                        Catch
                            VideoFailed = True
                            Call DisposeAndClear(VideoFrameSlots(0))
                            Call DisposeAndClear(VideoFrameSlots(1))
                            Call DisposeAndClear(VideoFrameSlots(2))
                        End Try
                    End If

                    PreviewState = 1

                    ' For a shortcut, sPath holds the address at this point, so CurrentMediaPath
                    ' stores the address rather than the path of the .url file.
                    CurrentMediaPath = StringHelper.TrimmedText(sPath)

                    FadeStep = 50
                    FadeDone = False

                    Return True
                End If
            Catch
            End Try

            ' This point is reached when PlayInternal returns False or throws.
            CurrentMediaPath = ""
            PreviewState = 2

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Event handler that moves the music playlist on only when no stream exists or the current one
    ''' has stopped. It then frees the old stream and plays the entry at PlaylistIndex. All errors
    ''' are swallowed.
    ''' </summary>
    Private Sub AdvancePlaylist(sender As Object, e As EventArgs)

        Try
            If InitAudio(False) = False Then
                Return
            End If


            If Playlist.Count < 1 Then

                Return
            End If

            ' A playing or paused stream ends the handler, and a stopped stream advances only when
            ' PreviousStream is 0. If the stream is not paused and StartupState is 1, StartupState
            ' moves to 2.
            If CurrentStream = 0 Then

                PlaylistIndex += 1
            ElseIf GetStreamState(CurrentStream) <> OutputDevice.DeviceKind.Playing And _
            GetStreamState(CurrentStream) <> OutputDevice.DeviceKind.Paused Then
                If PreviousStream = 0 Then

                    PlaylistIndex += 1
                Else

                    Return
                End If
            Else

                If GetStreamState(CurrentStream) <> OutputDevice.DeviceKind.Paused And StartupState = 1 Then

                    StartupState = 2
                End If

                Return
            End If

            ' PlaylistIndex reaching 1 means the first entry has just been passed. If that entry
            ' is tagged startup, it is dropped and the index returns to 0, so the entry that is
            ' now first plays. Example: with [intro||startup, a||x] and no stream, the index
            ' becomes 1, intro is removed, the index becomes 0, and a plays.
            If PlaylistIndex = 1 Then

                ' Playlist entries are "file||tag". An upper bound of 0 means there is no
                ' separator, and the handler returns without playing anything.
                If StringHelper.HighestIndex(Split(Playlist(0).ToString, "||")) = 0 Then
                    Return
                End If

                If StringHelper.TrimmedText(Split(Playlist(0).ToString, "||")(1)) = "startup" Then

                    If StartupState = 1 Then

                        StartupState = 2
                    End If

                    Playlist.RemoveAt(0)
                    PlaylistIndex = 0

                    If Playlist.Count < 1 Then

                        Return
                    End If
                End If
            End If

            ' The index wraps to the start once it passes the last entry; for example, index 3 of
            ' a 3-entry list becomes 0.
            If PlaylistIndex > Playlist.Count - 1 Then

                PlaylistIndex = 0
            End If

            If StringHelper.HighestIndex(Split(Playlist(0).ToString, "||")) = 0 Then
                Return
            End If


            ' Streams are freed only once IsBusy clears. WaitBriefly(1) runs between checks, with
            ' no time limit.
            If CurrentStream <> 0 Then
                Do While IsBusy


                    WaitBriefly(1)


                Loop

                OutputDevice.FreeStream(CurrentStream)
            End If

            Try

                If Split(Playlist(PlaylistIndex).ToString, "||")(0) <> "" Then
                    Do While IsBusy


                        WaitBriefly(1)


                    Loop


                    OutputDevice.FreeStream(PreviousStream)

                    ' The new stream is created from the entry's file part with the AutoFree flag,
                    ' and it is played only if creation returned a non-zero handle.
                    CurrentStream = OutputDevice.CreateStream(OutputDevice.StreamSource.File, Split(Playlist(PlaylistIndex).ToString, "||")(0), 0L, 0L, OutputDevice.StreamFlags.AutoFree)
                    If CurrentStream <> 0 Then

                        PlayStream(CurrentStream, 0)
                    End If
                End If
            Catch
                ' An entry that throws while being loaded is removed from the playlist.
                Playlist.RemoveAt(PlaylistIndex)
            End Try
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' In cabinet mode, once Device exists, a return to the Normal window state calls
    ''' RestoreWindow.
    ''' </summary>
    Private Sub OnFormResized(sender As Object, e As EventArgs)
        If Device IsNot Nothing And AppArgs.IsCabinet And WindowState = FormWindowState.Normal Then

            Call RestoreWindow()
        End If
    End Sub

    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If WindowReady = False Then

            ' Until WindowReady is set, these five message numbers are dropped without reaching
            ' the base handler; all other messages are processed as usual.
            If m.Msg = 6 Or _
            m.Msg = 7 Or _
            m.Msg = 8 Or _
            m.Msg = 134 Or _
            m.Msg = 135 Then
                Return
            End If
        End If

        ' Message 513 also sets AppState.MouseClicked; both branches then pass the message to the
        ' base class.
        If m.Msg = 513 Then

            AppState.MouseClicked = True
            MyBase.WndProc(m)
        Else
            MyBase.WndProc(m)
        End If

    End Sub

    Protected Overrides Sub OnInvalidated(e As InvalidateEventArgs)

        ' Invalidation here, and background painting and painting below, reach the base class only
        ' when WindowReady and PaintEnabled are both True, so Paint handlers do not run before
        ' then.
        If WindowReady Then

            If PaintEnabled Then

                MyBase.OnInvalidated(e)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)

        If WindowReady Then

            If PaintEnabled Then

                MyBase.OnPaintBackground(e)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        If WindowReady Then

            If PaintEnabled Then

                MyBase.OnPaint(e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the shortcut inputs once per call, and only the first matching branch runs: the
    ''' brightness keys take priority over rotation, and rotation over navigation. Nothing happens
    ''' while the window is minimized or before Device exists.
    ''' </summary>
    Private Sub HandleShortcutKeys()

        If WindowState = FormWindowState.Minimized Then

            Return
        End If

        If Device Is Nothing Then

            Return
        End If

        ' The volume keys step the brightness by 10 within 0 to 255. For example, 5 minus 10 gives
        ' -5, clamped to 0, and 250 plus 10 gives 260, clamped to 255.
        If AppState.IsKeyDown(AppState.KeyAction.VolumeDown) Then


            Dim i As Integer

            i = GetBrightness()

            i -= 10

            If i < 0 Then

                i = 0
            End If

            SetBrightness(i)
        ElseIf AppState.IsKeyDown(AppState.KeyAction.VolumeUp) Then


            Dim i As Integer

            i = GetBrightness()

            i += 10

            If i > 255 Then

                i = 255
            End If

            SetBrightness(i)
        ElseIf AppState.IsKeyDown(AppState.KeyAction.Rotate) OrElse Preferences.IsPressed(Preferences.PreferenceKey.Rotate) Then

            ' The idle timer is reset and both progress values are zeroed before the rotation
            ' changes.
            Call ResetIdleTimer(True)

            ProgressPosition = 0
            ProgressValue = 0

            ' Rotation steps 0, 90, 270 and back to 0 in the Display/Rotate setting. Any other
            ' value, such as 180, writes nothing, yet ApplyRotation and FindMatchPosition still
            ' run.
            Select Case AppArgs.Rotation
                Case 0

                    ConfigReader.WriteInt("Display", "Rotate", 90)
                Case 90

                    ConfigReader.WriteInt("Display", "Rotate", 270)
                Case 270

                    ConfigReader.WriteInt("Display", "Rotate", 0)
            End Select

            Call ApplyRotation()
            Call FindMatchPosition()
        ElseIf (AppState.IsKeyDown(AppState.KeyAction.Left) OrElse JoyLeft()) Or _
        (AppState.IsKeyDown(AppState.KeyAction.Right) OrElse JoyRight()) Or _
        (AppState.IsKeyDown(AppState.KeyAction.Up) OrElse JoyUp()) Or _
        (AppState.IsKeyDown(AppState.KeyAction.Down) OrElse JoyDown()) OrElse _
        Preferences.IsPressed(Preferences.PreferenceKey.Down) OrElse _
        Preferences.IsPressed(Preferences.PreferenceKey.Right) OrElse _
        Preferences.IsPressed(Preferences.PreferenceKey.Left) OrElse _
        Preferences.IsPressed(Preferences.PreferenceKey.Up) Then

            ' Or between the four direction groups evaluates every group, so a joystick direction
            ' is still polled when another direction's key is down. The trailing OrElse preference
            ' checks stop at the first one that is True.
            Call ResetIdleTimer(True)

            ' Any direction input plays SelectChannel and sets InputDelay to 10.
            Call PlayNavigationSound(SelectChannel)


            InputDelay = 10
        End If
    End Sub

End Class
