' Draws each frame of the main form: a still picture or the current video frame with an alpha fade
' and rotation-dependent flips, a fading band or full-screen overlay, a splash picture layered
' over the shortcut menu, and the menu rows themselves. It also builds a full-screen info texture
' from score files and play statistics. UpdateDisplayFrame shares PictureAlpha, DrawnStillIndex,
' DrawnFrameSlot and the three VideoFrameSlots with whatever fills them, and it drives the
' requests encoded in PreviewState. Every branch that changes Device.Rotation for a draw sets it
' back from AppArgs.Rotation afterwards. DrawSplashImage calls DrawMenuItems first, so the splash
' layers are painted over the menu.
Imports System.IO

Partial Public Class MainForm


    ''' <summary>
    ''' Draws one frame: the StillSlots(DrawnStillIndex) image while no video slot is filled, then the current VideoFrameSlots slot,
    ''' fading PictureAlpha toward PictureTargetAlpha.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub UpdateDisplayFrame(ByVal loopVideo As Boolean, ByVal centered As Boolean, ByVal fullAlpha As Boolean, Optional ByVal force As Boolean = False)


        ' Forcing centered here means desktop mode always takes the aspect-fit still drawing and
        ' the loader wait on the video path, whatever the caller passed.
        If DesktopMode Then
            centered = True
        End If

        ' Stays False unless Player.UpdateFrame actually runs below, which needs DrawnFrameSlot to
        ' equal FrameSlot.
        Dim frameReady As Boolean = False


        ' A LastFrameTicks of 0 counts as unset, so the first call measures an elapsed time of 0
        ' instead of the whole TickCount.
        If LastFrameTicks = 0 Then LastFrameTicks = Environment.TickCount
        ' Measured before LastFrameTicks is refreshed on the drawing path. Calls that return early
        ' never refresh it, so their time adds to the next drawing call's elapsed.
        Dim elapsed As Integer = Environment.TickCount - LastFrameTicks


        ' Without RenderReady or force, the call only advances the fade of PictureAlpha and returns without drawing.
        If RenderReady = False AndAlso force = False Then

            ' The fade moves only when a loader thread exists and has finished, and only for
            ' non-centered drawing. While the loader runs, or when MediaLoaderThread is Nothing,
            ' the picture holds its current alpha.
            If MediaLoaderThread IsNot Nothing AndAlso MediaLoaderThread.IsAlive = False AndAlso centered = False Then

                ' PictureAlpha steps by 14 and is clamped to PictureTargetAlpha: 245 with PictureTargetAlpha 255 becomes 259, then 255.
                If PictureAlpha < PictureTargetAlpha Then
                    PictureAlpha += 14
                End If

                If PictureAlpha > PictureTargetAlpha Then
                    PictureAlpha = PictureTargetAlpha
                End If

            End If

            ' Leaving here skips the Try block entirely, so Device.Rotation and the slot flip
            ' flags are not touched on this path.
            Exit Sub

        Else
            ' Refreshed only after elapsed was computed, so this call still sees the time since
            ' the previous drawing call.
            LastFrameTicks = Environment.TickCount

            ' PreviewState 2 drops all three VideoFrameSlots and draws nothing this call; PreviewState 3 drops
            ' them and switches DrawnStillIndex to StillIndex, then draws; PreviewState 1 moves DrawnFrameSlot
            ' to FrameSlot and zeroes elapsed.
            If PreviewState = 2 Then
                DisposeAndClear(VideoFrameSlots(0))
                DisposeAndClear(VideoFrameSlots(1))
                DisposeAndClear(VideoFrameSlots(2))
                ' Each PreviewState request is reset to 0 in the same call that handles it, so
                ' each request takes effect once.
                PreviewState = 0
                Return
            End If

            If PreviewState = 3 Then
                DisposeAndClear(VideoFrameSlots(0))
                DisposeAndClear(VideoFrameSlots(1))
                DisposeAndClear(VideoFrameSlots(2))
                ' Within this method DrawnStillIndex changes only here, so a new StillIndex
                ' reaches the screen through a PreviewState 3 request.
                DrawnStillIndex = StillIndex
                PreviewState = 0
            End If

            If PreviewState = 1 Then
                ' Matching the two slots is what allows Player.UpdateFrame to fetch a frame
                ' further down.
                DrawnFrameSlot = FrameSlot
                elapsed = 0
                PreviewState = 0
            End If

        End If


        ' Every draw sits inside this Try. Because of the HandleProcessCorruptedStateExceptions
        ' attribute, .NET Framework also delivers corrupted-state exceptions such as access
        ' violations to the Catch below, which only restores rotation and abandons the frame.
        Try

            ' StillSlots(DrawnStillIndex) is drawn only while no VideoFrameSlots slot holds anything and HideStill is False.
            If VideoFrameSlots(0) Is Nothing And VideoFrameSlots(1) Is Nothing And VideoFrameSlots(2) Is Nothing And StillSlots(DrawnStillIndex) IsNot Nothing And HideStill = False Then

                ' Both flags are cleared before the orientation branches set them, so flips from
                ' an earlier call on the same still do not carry over.
                StillSlots(DrawnStillIndex).SurfaceInfo.MirroredLeftRight = False
                StillSlots(DrawnStillIndex).SurfaceInfo.UpsideDown = False


                ' This is the same 14-per-call fade as the idle path, but here it runs on every
                ' call that shows the still, with no loader condition.
                If PictureAlpha < PictureTargetAlpha Then
                    PictureAlpha += 14
                End If

                If PictureAlpha > PictureTargetAlpha Then
                    PictureAlpha = PictureTargetAlpha
                End If

                ' Non-centered drawing uses fixed layout rectangles chosen by AppArgs.Rotation and
                ' the cabinet or vertical flags. Centered drawing aspect-fits the still on the
                ' screen instead.
                If centered = False Then

                    ' Rotation is changed only around the draw call and set back from AppArgs.Rotation right
                    ' after it, so later drawing in the frame sees the normal orientation.
                    If StillSlots(DrawnStillIndex).SurfaceInfo.LayerWidth >= StillSlots(DrawnStillIndex).SurfaceInfo.LayerHeight Then

                        ' For a landscape still, AppArgs.Rotation 90 draws with device rotation 0
                        ' and no flips. Rotation 270 draws with device rotation 0 and both flips,
                        ' which amounts to a half turn. Any other value draws with device rotation
                        ' 90 and both flips.
                        Select Case AppArgs.Rotation

                            Case 90
                                Device.Rotation = 0

                            Case 270
                                Device.Rotation = 0

                                StillSlots(DrawnStillIndex).SurfaceInfo.MirroredLeftRight = True
                                StillSlots(DrawnStillIndex).SurfaceInfo.UpsideDown = True

                            Case Else
                                Device.Rotation = 90

                                StillSlots(DrawnStillIndex).SurfaceInfo.UpsideDown = True
                                StillSlots(DrawnStillIndex).SurfaceInfo.MirroredLeftRight = True
                        End Select

                        ' Rotations 90 and 270 fill DrawingWidth by DrawingHeight. Otherwise the
                        ' device is turned 90, so cabinet and vertical layouts pass the two sizes
                        ' swapped.
                        Select Case AppArgs.Rotation
                            Case 90
                                StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))

                            Case 270
                                StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))

                            Case Else
                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                    StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))
                                Else
                                    ' Strip for the unrotated layout: with AppArgs.ScreenWidth 1920 it starts at
                                    ' y = |1920 - 2304| = 384 and is CInt(1920 / 1.66) = 1157
                                    ' high.
                                    StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), AppArgs.ScreenHeight, CInt(AppArgs.ScreenWidth / 1.66)), StringHelper.AlphaFromInteger(PictureAlpha))
                                End If
                        End Select


                        ' The rotation is restored as soon as the still is drawn, before any video
                        ' drawing in the same call.
                        Select Case AppArgs.Rotation
                            Case 90
                                Device.Rotation = 90

                            Case 270
                                Device.Rotation = 270

                            Case Else
                                Device.Rotation = 0

                        End Select

                    Else

                        ' A portrait still gets no device rotation change and no flips. Its
                        ' rectangles are the landscape ones with the axes swapped.
                        StillSlots(DrawnStillIndex).SurfaceInfo.UpsideDown = False
                        StillSlots(DrawnStillIndex).SurfaceInfo.MirroredLeftRight = False

                        Select Case AppArgs.Rotation
                            Case 90
                                StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))

                            Case 270
                                StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))

                            Case Else
                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                    StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))
                                Else
                                    ' At ScreenWidth 1920 this uses the same 384 and 1157 as the
                                    ' landscape strip, here as x and width, with the full
                                    ' DrawingHeight.
                                    StillSlots(DrawnStillIndex).DrawScaled(New Rectangle(Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), 0, CInt(AppArgs.ScreenWidth / 1.66), AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))
                                End If
                        End Select

                    End If

                Else

                    ' Fits inside AppArgs.ScreenWidth by AppArgs.ScreenHeight keeping the aspect ratio: 1280x1024 on 1920x1080
                    ' first scales to 1920x1536, too tall, so it becomes 1350x1080 at x 285, y 0.
                    Dim fitWidth As Integer = 0
                    Dim fitHeight As Integer = 0
                    Dim fitRatio As Double = 0

                    fitWidth = AppArgs.ScreenWidth
                    ' A LayerWidth of 0 makes the ratio infinite, and CInt then throws an
                    ' OverflowException that lands in the Catch, so nothing is drawn this call.
                    fitRatio = AppArgs.ScreenWidth / StillSlots(DrawnStillIndex).SurfaceInfo.LayerWidth
                    fitHeight = CInt(StillSlots(DrawnStillIndex).SurfaceInfo.LayerHeight * fitRatio)
                    If fitHeight > AppArgs.ScreenHeight Then
                        fitHeight = AppArgs.ScreenHeight
                        fitRatio = AppArgs.ScreenHeight / StillSlots(DrawnStillIndex).SurfaceInfo.LayerHeight
                        fitWidth = CInt(StillSlots(DrawnStillIndex).SurfaceInfo.LayerWidth * fitRatio)
                    End If

                    ' Half of the space left over on each axis goes before the picture, which
                    ' gives the x of 285 in the example above.
                    Dim bounds As New Rectangle(CInt(AppArgs.ScreenWidth / 2.0 - fitWidth / 2.0), CInt(AppArgs.ScreenHeight / 2.0 - fitHeight / 2.0), fitWidth, fitHeight)
                    StillSlots(DrawnStillIndex).DrawScaled(bounds, StringHelper.AlphaFromInteger(PictureAlpha))

                End If

            End If


            ' Starts at 0, so an unexpected DrawnFrameSlot falls through to slot 0.
            Dim index As Integer

            ' DrawnFrameSlot picks one of the three VideoFrameSlots: 0 uses 2, 1 uses 0, 2 uses 1; any other value
            ' leaves index at 0.
            Select Case DrawnFrameSlot
                Case 0
                    index = 2

                Case 1
                    index = 0

                Case 2
                    index = 1

            End Select


            ' The video path needs both the slot and its SurfaceInfo. Otherwise this call draws at
            ' most the still handled above.
            If VideoFrameSlots(index) IsNot Nothing AndAlso VideoFrameSlots(index).SurfaceInfo IsNot Nothing Then
                ' busy combines the two loader signals and is used only to hold back the
                ' end-of-video check below.
                Dim busy As Boolean = False
                If MediaLoaderThread IsNot Nothing AndAlso MediaLoaderThread.IsAlive Then busy = True
                If LoaderBusy Then busy = True

                ' Mirroring is cleared first, and the orientation branches below set it again
                ' where needed.
                VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = False

                ' In desktop mode the fade is skipped and PictureAlpha jumps straight to PictureTargetAlpha.
                If DesktopMode Then
                    PictureAlpha = PictureTargetAlpha
                End If

                If centered = False Then

                    ' As on the idle path, the non-centered fade advances only after a loader
                    ' thread has existed and finished.
                    If MediaLoaderThread IsNot Nothing AndAlso MediaLoaderThread.IsAlive = False Then

                        If PictureAlpha < PictureTargetAlpha Then
                            PictureAlpha += 14
                        End If

                        If PictureAlpha > PictureTargetAlpha Then
                            PictureAlpha = PictureTargetAlpha
                        End If

                    End If

                    ' fullAlpha is applied after the fade step and overrides it. A later fade step
                    ' clamps PictureAlpha back down if PictureTargetAlpha is lower than 255.
                    If fullAlpha = True Then
                        PictureAlpha = 255
                    End If

                Else

                    ' Centered drawing waits while MediaLoaderThread is alive or LoaderBusy is set; when it is Nothing,
                    ' LoaderBusy is not checked here.
                    If MediaLoaderThread IsNot Nothing Then
                        ' This exit comes before any Device.Rotation change on the video path, so
                        ' nothing needs restoring. The still was not drawn either, because a
                        ' filled video slot blocks it.
                        If MediaLoaderThread.IsAlive Then Exit Sub
                        If LoaderBusy = True Then Exit Sub
                    End If

                End If


                ' FrameSizes, not the surface layer size, decides the device rotation here; the
                ' later drawing branches test SurfaceInfo.LayerWidth and LayerHeight instead.
                Dim frameSize As Size = FrameSizes(index)

                ' A landscape frame in non-desktop, non-centered drawing gets the same rotation
                ' and flip scheme as a landscape still.
                If frameSize.Width > frameSize.Height And DesktopMode = False And centered = False Then

                    Select Case AppArgs.Rotation

                        Case 90
                            Device.Rotation = 0

                        Case 270
                            Device.Rotation = 0

                            VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = True
                            VideoFrameSlots(index).SurfaceInfo.UpsideDown = True

                        Case Else
                            Device.Rotation = 90

                            VideoFrameSlots(index).SurfaceInfo.UpsideDown = True
                            VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = True
                    End Select

                Else

                    ' Portrait, desktop or centered frames draw unflipped, and Device.Rotation is
                    ' left as it was.
                    VideoFrameSlots(index).SurfaceInfo.UpsideDown = False
                    VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = False

                End If


                ' The flip is saved before the SurfaceInfo.InvertUpsideDownOnce inversion and written back after drawing, so
                ' the inversion applies to this frame only and does not toggle again on the next
                ' call.
                Dim savedFlip As Boolean = VideoFrameSlots(index).SurfaceInfo.UpsideDown

                ' The flag is only read here, never cleared, so the inversion is applied on every
                ' call for as long as it stays set.
                If VideoFrameSlots(index).SurfaceInfo.InvertUpsideDownOnce = True Then
                    If VideoFrameSlots(index).SurfaceInfo.UpsideDown = True Then
                        VideoFrameSlots(index).SurfaceInfo.UpsideDown = False
                    Else
                        VideoFrameSlots(index).SurfaceInfo.UpsideDown = True
                    End If
                End If


                ' Within the last two positions of Player, a non-looping video restores the screen
                ' rotation before clearing, because the Exit Sub skips the restore below; a
                ' looping one rewinds to 0. None of this runs while MediaLoaderThread is alive or LoaderBusy is set.
                If busy = False AndAlso Player.Position() > Player.Length - 2 Then

                    ' With a Length of 120, any Position above 118 counts as the end.
                    If loopVideo = False Then
                        Select Case AppArgs.Rotation
                            Case 90
                                Device.Rotation = 90
                            Case 270
                                Device.Rotation = 270
                            Case Else
                                Device.Rotation = 0
                        End Select

                        ' Leaving here means this call draws no video frame and skips the
                        ' savedFlip write-back further down.
                        OpenMedia("clear")
                        Exit Sub
                    Else
                        ' A looping video rewinds and still draws in this same call.
                        Player.SeekTo(0)
                    End If


                End If


                ' With Case Else as the only case, this block runs for every rotation.
                Select Case AppArgs.Rotation

                    Case Else
                        If VideoFrameSlots(index) IsNot Nothing Then

                            If elapsed > 19 Or 1 Then

                                ' A frame is fetched only when DrawnFrameSlot equals FrameSlot. VideoFrameArrived is never cleared
                                ' here, so once set, drawing continues even when Player.UpdateFrame returns
                                ' False.
                                If DrawnFrameSlot = FrameSlot Then
                                    frameReady = Player.UpdateFrame(VideoFrameSlots(index), False)
                                End If

                                If frameReady = True Then
                                    VideoFrameArrived = True
                                End If

                            Else

                                LastFrameTicks = Environment.TickCount - 3000

                            End If

                            ' Until a first frame has arrived, nothing is drawn for the video.
                            ' Only the UpsideDown write-back and the rotation restore below run.
                            If VideoFrameArrived Then

                                ' This overrides both the orientation flips and the
                                ' InvertUpsideDownOnce toggle for this draw.
                                If AppConstants.SampleGrabberPlayback Then
                                    VideoFrameSlots(index).SurfaceInfo.UpsideDown = True
                                    VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = False
                                End If

                                If centered = True AndAlso Player IsNot Nothing Then

                                    Dim center_w As Integer = 0
                                    Dim center_h As Integer = 0
                                    Dim center_s As Double = 0
                                    center_w = AppArgs.ScreenWidth
                                    ' Example: a 640x480 video on a 1920x1080 screen scales by 3
                                    ' to 1440 high, which is too tall. It then scales by 2.25 to
                                    ' 1440x1080 at x 240. A VideoWidth of 0 would overflow in CInt
                                    ' and end in the Catch.
                                    center_s = AppArgs.ScreenWidth / Player.VideoWidth()
                                    center_h = CInt(Player.VideoFrameHeight() * center_s)
                                    If center_h > AppArgs.ScreenHeight Then
                                        center_h = AppArgs.ScreenHeight
                                        center_s = AppArgs.ScreenHeight / Player.VideoFrameHeight()
                                        center_w = CInt(Player.VideoWidth() * center_s)
                                    End If
                                    Dim bounds As New Rectangle(CInt(AppArgs.ScreenWidth / 2.0 - center_w / 2.0), CInt(AppArgs.ScreenHeight / 2.0 - center_h / 2.0), center_w, center_h)
                                    ' Centered video always draws at alpha 254, whatever PictureAlpha is.
                                    VideoFrameSlots(index).DrawScaled(bounds, 254)

                                Else

                                    ' For a landscape surface under SampleGrabberPlayback, the
                                    ' flags are set again per rotation. A rotation other than 0,
                                    ' 90 or 270 keeps the flags set earlier.
                                    If VideoFrameSlots(index).SurfaceInfo.LayerWidth >= VideoFrameSlots(index).SurfaceInfo.LayerHeight Then

                                        If AppConstants.SampleGrabberPlayback = True Then
                                            Select Case AppArgs.Rotation
                                                Case 0
                                                    VideoFrameSlots(index).SurfaceInfo.UpsideDown = False
                                                    VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = True

                                                Case 90
                                                    VideoFrameSlots(index).SurfaceInfo.UpsideDown = True
                                                    VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = False

                                                Case 270
                                                    VideoFrameSlots(index).SurfaceInfo.UpsideDown = False
                                                    VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = True
                                            End Select
                                        End If

                                        Select Case AppArgs.Rotation

                                            Case 90
                                                ' Device.Rotation here is whatever the FrameSizes
                                                ' check above left it at.
                                                VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))

                                            Case 270
                                                ' Rotation is 0 only for this draw; it is set back
                                                ' from AppArgs.Rotation below.
                                                Device.Rotation = 0
                                                VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))

                                            Case Else
                                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                                    VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))
                                                Else
                                                    ' This is the same strip as for the still: at
                                                    ' ScreenWidth 1920 it starts at y 384, is 1157 high
                                                    ' and is ScreenHeight wide.
                                                    VideoFrameSlots(index).DrawScaled(New Rectangle(0, Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), AppArgs.ScreenHeight, CInt(AppArgs.ScreenWidth / 1.66)), StringHelper.AlphaFromInteger(PictureAlpha))
                                                End If
                                        End Select

                                    Else

                                        ' A portrait surface under SampleGrabberPlayback is drawn
                                        ' upside down and unmirrored for every rotation.
                                        If AppConstants.SampleGrabberPlayback = True Then
                                            VideoFrameSlots(index).SurfaceInfo.UpsideDown = True
                                            VideoFrameSlots(index).SurfaceInfo.MirroredLeftRight = False
                                        End If

                                        Select Case AppArgs.Rotation
                                            Case 90
                                                VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))

                                            Case 270
                                                VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingHeight, AppArgs.DrawingWidth), StringHelper.AlphaFromInteger(PictureAlpha))

                                            Case Else
                                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                                    VideoFrameSlots(index).DrawScaled(New Rectangle(0, 0, AppArgs.DrawingWidth, AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))
                                                Else
                                                    ' The strip lies along the x axis here: x 384 and
                                                    ' width 1157 at ScreenWidth 1920, with the full
                                                    ' DrawingHeight.
                                                    VideoFrameSlots(index).DrawScaled(New Rectangle(Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), 0, CInt(AppArgs.ScreenWidth / 1.66), AppArgs.DrawingHeight), StringHelper.AlphaFromInteger(PictureAlpha))
                                                End If
                                        End Select

                                    End If

                                End If

                            End If

                            ' Only UpsideDown is written back, which also undoes the
                            ' SampleGrabberPlayback override of it. MirroredLeftRight keeps the
                            ' value the last branch gave it.
                            VideoFrameSlots(index).SurfaceInfo.UpsideDown = savedFlip

                            ' Runs after every video draw attempt, drawn or not. Rotation values
                            ' other than 90 and 270 map back to 0.
                            Select Case AppArgs.Rotation
                                Case 90
                                    Device.Rotation = 90

                                Case 270
                                    Device.Rotation = 270

                                Case Else
                                    Device.Rotation = 0

                            End Select

                        End If

                End Select

            End If

        Catch
            ' A failure still restores the rotation from AppArgs.Rotation, so the next frame does not start
            ' rotated.
            Select Case AppArgs.Rotation
                Case 90
                    Device.Rotation = 90

                Case 270
                    Device.Rotation = 270

                Case Else
                    Device.Rotation = 0
            End Select

        End Try


    End Sub


    ''' <summary>
    ''' Draws FadeBandImage either across the whole screen or as a band from overlayTop to the
    ''' bottom edge, at an alpha that climbs by 10 per call. While FadeBandImage is Nothing, nothing
    ''' is drawn and FadeBandAlpha does not move. The alpha is never lowered here, so restarting the
    ''' fade is left to whatever resets FadeBandAlpha.
    ''' </summary>
    Private Sub DrawFadeOverlay()

        If FadeBandImage IsNot Nothing Then

            ' Example: ScreenHeight 1080, ListRowImage height 40, ProgressStep 30 and FadeBandLines 2 give 1080 - 70 - (30 - 30) -
            ' 15 = 995, so the band is 85 high.
            Dim overlayTop As Integer = CInt(AppArgs.ScreenHeight - (ListRowImage.SurfaceInfo.LayerHeight + ProgressStep) - (ProgressStep / 3.0 * (FadeBandLines + 1) - ProgressStep) - (ProgressStep / 2.0))
            ' The band always reaches the bottom edge of the screen, so its height is whatever
            ' lies below overlayTop.
            Dim overlayHeight As Integer = AppArgs.ScreenHeight - overlayTop

            ' FadeBandAlpha rises by 10 on every call, drawn or not, and reaches 255 on the 26th call.
            FadeBandAlpha += 10
            If FadeBandAlpha > 255 Then FadeBandAlpha = 255

            ' FadeBandFullScreen covers the whole screen; otherwise only the bottom band from overlayTop down.
            If RenderReady Then
                If FadeBandFullScreen Then
                    FadeBandImage.DrawScaled(New Rectangle(0, 0, AppArgs.ScreenWidth, AppArgs.ScreenHeight), StringHelper.AlphaFromInteger(FadeBandAlpha))
                Else
                    FadeBandImage.DrawScaled(New Rectangle(0, overlayTop, AppArgs.ScreenWidth, overlayHeight), StringHelper.AlphaFromInteger(FadeBandAlpha))
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Draws the menu, then a full-screen SplashBackground and a width-filling SplashForeground,
    ''' each fading in by 7 per call. Nothing happens unless SplashForeground exists and
    ''' SplashGamePosition equals SelectedGamePosition, so a splash prepared for another game is
    ''' skipped, and so is the menu on this path.
    ''' </summary>
    Private Sub DrawSplashImage()

        If SplashForeground IsNot Nothing And SplashGamePosition = SelectedGamePosition Then

            ' The menu is drawn first, so SplashBackground and SplashForeground are drawn after it.
            DrawMenuItems()


            ' Starting from 0, each alpha reaches 255 on the 37th call: 36 steps give 252, and the
            ' next step gives 259, which is clamped to 255.
            If SplashForegroundAlpha < 255 Then SplashForegroundAlpha += 7
            If SplashForegroundAlpha > 255 Then SplashForegroundAlpha = 255
            If SplashBackgroundAlpha < 255 Then SplashBackgroundAlpha += 7
            If SplashBackgroundAlpha > 255 Then SplashBackgroundAlpha = 255

            ' drawLeft stays 0 because the image always spans the full screen width.
            Dim drawLeft As Integer = 0
            Dim drawTop As Integer = 0
            Dim drawWidth As Integer = 0
            Dim ratio As Double = 0
            Dim drawHeight As Integer

            ' The image fills the width and keeps its aspect ratio; drawTop goes negative when the
            ' scaled height exceeds AppArgs.ScreenHeight, and top and bottom fall off screen.
            drawWidth = AppArgs.ScreenWidth
            ' Example: a 1280x1024 image on a 1920x1080 screen gives a ratio of 1.5, a height of
            ' 1536 and a top of 540 - 768 = -228.
            ratio = AppArgs.ScreenWidth / SplashForeground.SurfaceInfo.LayerWidth
            drawHeight = CInt(SplashForeground.SurfaceInfo.LayerHeight * ratio)
            drawTop = CInt(AppArgs.ScreenHeight / 2.0 - drawHeight / 2.0)


            Dim hostShowing As Boolean = False

            ' While the backglass window shows its media, neither splash layer is drawn, though both fades
            ' keep advancing.
            If MainHost.Screens.BackglassInstance IsNot Nothing Then
                If MainHost.Screens.Backglass.Created Then
                    If MainHost.Screens.Backglass.mediaRenderer IsNot Nothing Then hostShowing = True
                End If
            End If

            If hostShowing = False Then

                ' SplashBackground is optional and is stretched to the full screen without keeping
                ' its aspect ratio.
                If SplashBackground IsNot Nothing Then
                    SplashBackground.DrawScaled(New Rectangle(0, 0, AppArgs.ScreenWidth, AppArgs.ScreenHeight), StringHelper.AlphaFromInteger(SplashBackgroundAlpha))
                End If

                SplashForeground.DrawScaled(New Rectangle(drawLeft, drawTop, drawWidth, drawHeight), StringHelper.AlphaFromInteger(SplashForegroundAlpha))

            End If

        End If

    End Sub


    ''' <summary>
    ''' Scales a rectangle about its own centre. Width and height are multiplied by factor, and X
    ''' and Y move back by half of the growth. Example: (10, 10, 100, 50) with factor 2 gives (-40,
    ''' -15, 200, 100), and a factor below 1 shrinks the rectangle toward its centre. RectangleF is
    ''' a structure passed ByVal, so the caller's value is not changed.
    ''' </summary>
    Private Function ScaleRectangle(ByVal rect As RectangleF, ByVal factor As Double) As RectangleF

        Dim original As RectangleF = rect
        rect.Width = CSng(rect.Width * factor)
        rect.Height = CSng(rect.Height * factor)
        rect.X = rect.X - (((rect.Width / 2) - (original.Width / 2)))
        rect.Y = rect.Y - (((rect.Height / 2) - (original.Height / 2)))

        Return rect

    End Function


    ''' <summary>
    ''' Draws the shortcut menu: a background, then a window of rows that scrolls with
    ''' MenuSelectedItem, each row with a centred caption and optional side text, all faded and slid
    ''' in by MenuFade. While the first shortcut's caption is empty, nothing is drawn and MenuFade
    ''' stays where it is.
    ''' </summary>
    Private Sub DrawMenuItems()

        If Shortcuts(0).CaptionText <> "" Then

            If MenuFade < 1.0 Then
                ' The step is scaled by 60 / FramesPerSecond so the menu appears in about the same time at any
                ' FramesPerSecond: 0.088 per call at 60, 0.176 at 30.
                MenuFade += (0.088 * (60.0 / FramesPerSecond))
            End If

            ' Clamping keeps MenuFade at 1 so the alpha and offsets built from it stop at their
            ' full values.
            If MenuFade > 1.0 Then
                MenuFade = 1.0
            End If


            ' MenuFade keeps advancing while RenderReady is False, so the fade can already be
            ' complete by the time the menu is first drawn.
            If RenderReady = True Then

                ' MenuFade also scales the x offset, so the menu slides in from the left as it fades in.
                MenuBackground.DrawScaled(New Rectangle(CInt(MenuFade * ((AppArgs.ScreenWidth * 0.15) + 0)), CInt(AppArgs.ScreenHeight * 0.04), MenuBackground.SurfaceInfo.LayerWidth, MenuBackground.SurfaceInfo.LayerHeight), StringHelper.AlphaFromDouble(255.0 * MenuFade))

                ' visibleRows ends as the index of the last row that fits, not a count: MenuBackground 500
                ' high with MenuSelectedRow rows 100 high gives 3, and rows 0 to 3 are drawn.
                Dim rowsHeight As Integer = 0
                Dim visibleRows As Integer = -1
                rowsHeight = rowsHeight + MenuSelectedRow.SurfaceInfo.LayerHeight

                Do While rowsHeight < MenuBackground.SurfaceInfo.LayerHeight
                    visibleRows = visibleRows + 1
                    rowsHeight = rowsHeight + MenuSelectedRow.SurfaceInfo.LayerHeight
                Loop

                ' Stays 0 until the selection moves past the last visible row, so a short
                ' selection index starts the list at the top.
                Dim firstRow As Integer = 0

                ' Every branch gives the same first row, which keeps the selected item on the last
                ' visible row once it passes it: MenuSelectedItem 6 with visibleRows 3 starts at item 3.
                If AppArgs.Rotation > 0 Or AppArgs.IsVertical Or AppArgs.IsCabinet Then
                    If DesktopMode = False Then
                        If MenuSelectedItem > visibleRows Then firstRow = MenuSelectedItem - visibleRows
                    Else
                        If MenuSelectedItem > visibleRows Then firstRow = MenuSelectedItem - visibleRows
                    End If
                Else
                    If MenuSelectedItem > visibleRows Then firstRow = MenuSelectedItem - visibleRows
                End If

                ' row counts the rows actually drawn this call, starting at 0 for the first item
                ' at or after firstRow.
                Dim row As Integer = -1
                Dim lastIndex As Integer = StringHelper.HighestIndex(Shortcuts)
                Dim itemIndex As Integer = 0

                Do While itemIndex <= lastIndex

                    ' Items before firstRow are stepped over without being drawn, and the loop
                    ' stops as soon as row passes visibleRows.
                    If itemIndex >= firstRow Then

                        row = row + 1
                        If row > visibleRows Then Exit Do

                        Dim selected As Boolean = False

                        Dim alpha As Byte = 240

                        If MenuSelectedItem = itemIndex Then
                            selected = True
                        End If

                        If selected = True Then alpha = 255

                        ' The text alpha is taken from MenuFade for every row, so the selected and
                        ' plain captions draw at the same alpha.
                        alpha = StringHelper.AlphaFromDouble(255.0 * MenuFade)

                        ' The selected item uses MenuSelectedRow and the others use MenuRow, but
                        ' both use MenuSelectedRow's size and spacing so the rows line up. Each
                        ' row sits 3 px inside the background at 4% of ScreenHeight plus row times
                        ' the row height.
                        If selected = True Then
                            MenuSelectedRow.DrawScaled(New Rectangle(CInt(MenuFade * (((AppArgs.ScreenWidth * 0.15) + 3))), CInt(AppArgs.ScreenHeight * 0.04) + (row * MenuSelectedRow.SurfaceInfo.LayerHeight) + 3, MenuSelectedRow.SurfaceInfo.LayerWidth, MenuSelectedRow.SurfaceInfo.LayerHeight), StringHelper.AlphaFromDouble(255.0 * MenuFade))
                        Else
                            MenuRow.DrawScaled(New Rectangle(CInt(MenuFade * (((AppArgs.ScreenWidth * 0.15) + 3))), CInt(AppArgs.ScreenHeight * 0.04) + (row * MenuSelectedRow.SurfaceInfo.LayerHeight) + 3, MenuSelectedRow.SurfaceInfo.LayerWidth, MenuSelectedRow.SurfaceInfo.LayerHeight), StringHelper.AlphaFromDouble(255.0 * MenuFade))
                        End If

                        Dim textWidth As Integer

                        ' This first call draws at twice ScreenHeight, below the visible screen,
                        ' and its return value serves as the text width. The second call uses that
                        ' width to centre the caption on ScreenWidth / 2. The font size is 85% of
                        ' ListRowImage's height at full fade: 40 gives 34.
                        textWidth = ScreenTextRenderer.DrawTextAlpha(Shortcuts(itemIndex).CaptionText, CSng(AppArgs.ScreenWidth / 2), CSng(AppArgs.ScreenHeight * 2), CInt(MenuFade * ((ListRowImage.SurfaceInfo.LayerHeight * 0.85))), False, alpha)
                        ScreenTextRenderer.DrawTextAlpha(Shortcuts(itemIndex).CaptionText, CSng(AppArgs.ScreenWidth / 2 - textWidth / 2), CSng(CInt(AppArgs.ScreenHeight * 0.04) + (row * MenuSelectedRow.SurfaceInfo.LayerHeight) + 3), CInt(MenuFade * ((ListRowImage.SurfaceInfo.LayerHeight * 0.85))), False, alpha)

                        If Shortcuts(itemIndex).SideText <> "" Then
                            ' SideText goes at 17% of ScreenWidth plus 3, scaled by MenuFade like
                            ' the row, on the same top as the caption.
                            ScreenTextRenderer.DrawTextAlpha(Shortcuts(itemIndex).SideText, CSng(MenuFade * (((AppArgs.ScreenWidth * 0.17) + 3))), CSng((CInt(AppArgs.ScreenHeight * 0.04) + (row * MenuSelectedRow.SurfaceInfo.LayerHeight) + 3)), CInt(MenuFade * ((ListRowImage.SurfaceInfo.LayerHeight * 0.85))), False, alpha)
                        End If


                    End If

                    itemIndex += 1
                Loop

            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds MainImage from scores, play statistics, most played tables and rating; always returns
    ''' True.
    ''' </summary>
    Private Function BuildGameInfoImage() As Boolean

        ' Set from the SystemType key, these let a system count as Visual or Future Pinball even
        ' when its section name is not one of the two recognised names.
        Dim isVisualPinball As Boolean = False
        Dim isFuturePinball As Boolean = False

        Select Case ConfigReader.ReadInt(GameList(SelectedGamePosition).SystemSection, "SystemType", 0)

            Case 1

                isVisualPinball = True

            Case 2

                isFuturePinball = True
        End Select

        Dim infoFont As Font = Nothing

        ' The canvas covers the whole screen and is cleared to translucent black. A light frame
        ' and then the dark info panel are drawn on top of it.
        Dim canvas As New Bitmap(AppArgs.ScreenWidth, AppArgs.ScreenHeight)
        Dim canvasGraphics As Graphics = Graphics.FromImage(canvas)

        canvasGraphics.Clear(Color.FromArgb(130, 0, 0, 0))


        Using brush As New SolidBrush(Color.FromArgb(210, 230, 230, 230))
            ' The filled rectangle is 8 px larger than the panel in each direction and starts 4 px
            ' before it, so a 4 px light border shows around the panel.
            canvasGraphics.FillRectangle(brush, New Rectangle(CInt(canvas.Width * 0.05) - 4, CInt(canvas.Height * 0.05) - 4, CInt(canvas.Width * 0.9) + 8, CInt(canvas.Height * 0.9) + 8))
        End Using


        ' At 1920x1080 the panel is 1728x972 and is later placed at (96, 54).
        Dim panel As New Bitmap(CInt(canvas.Width * 0.9), CInt(canvas.Height * 0.9))
        Dim panelGraphics As Graphics = Graphics.FromImage(panel)

        panelGraphics.Clear(Color.FromArgb(200, 25, 25, 25))

        Dim info As String = ""

        ' Score text is read only for the two pinball systems, matched by section name without
        ' regard to case or by SystemType.
        If StringHelper.InLowerCase(GameList(SelectedGamePosition).SystemSection) = "visualpinball" OrElse StringHelper.InLowerCase(GameList(SelectedGamePosition).SystemSection) = "futurepinball" OrElse isVisualPinball = True OrElse isFuturePinball = True Then

            Dim scoreFile As String = ""

            If StringHelper.InLowerCase(GameList(SelectedGamePosition).SystemSection) = "visualpinball" OrElse isVisualPinball = True Then
                scoreFile = AppPaths.ProgramDirectory & "\High Scores\Visual Pinball"
            Else
                scoreFile = AppPaths.ProgramDirectory & "\High Scores\Future Pinball"
            End If

            ' The file is named from HighScoreFileStem of the game's Rom, with a .txt extension,
            ' under High Scores in the program directory.
            scoreFile = scoreFile & "\" & AppPaths.HighScoreFileStem(GameList(SelectedGamePosition).Rom) & ".txt"

            ' The empty Catch means a missing or unreadable score file just leaves info without
            ' scores.
            Try
                If FileExistsAt(scoreFile) Then
                    Dim reader As StreamReader = OpenTextFile(scoreFile)
                    Dim scores As String = reader.ReadToEnd
                    reader.Close()

                    ' Trailing line endings are removed by comparing the last two characters with
                    ' LineEnding, and only while the text is longer than 3 characters. Exactly
                    ' three line endings are then appended as a separator.
                    If Len(scores) > 3 Then
                        Do While Len(scores) > 3 And Strings.Right(scores, 2) = StringHelper.LineEnding
                            scores = Mid(scores, 1, Len(scores) - 2)
                        Loop
                    End If

                    info = info & scores & StringHelper.LineEnding & StringHelper.LineEnding & StringHelper.LineEnding
                End If
            Catch
            End Try
        End If

        ' The three names are mapped to their space-free forms. Any remaining spaces in the system
        ' and rom are replaced with underscores, so "Pinball FX3" with rom "my table" gives
        ' PinballFX3_my_table before StatsSectionName.
        Dim systemName As String = GameList(SelectedGamePosition).SystemSection
        If StringHelper.InLowerCase(systemName) = StringHelper.InLowerCase("Pinball FX2") Then systemName = "PinballFX2"
        If StringHelper.InLowerCase(systemName) = StringHelper.InLowerCase("Pinball FX3") Then systemName = "PinballFX3"
        If StringHelper.InLowerCase(systemName) = StringHelper.InLowerCase("Pinball Arcade") Then systemName = "PinballArcade"
        Dim statsKey As String = AppPaths.StatsSectionName(StringHelper.ReplaceAll(systemName & "_" & GameList(SelectedGamePosition).Rom, " ", "_"))

        ' All play statistics depend on a non-empty LastPlayed. TimesPlayed is copied as stored,
        ' and is empty when the key is missing.
        If StatsStore.ReadString(statsKey, "LastPlayed", "") <> "" Then

            Try
                Dim lastPlayed As Date

                ' Parsed with the current culture. A value that does not parse just omits the Last
                ' Played line.
                If Date.TryParse(StatsStore.ReadString(statsKey, "LastPlayed", ""), lastPlayed) = True Then
                    info = info & "Last Played: " & lastPlayed.ToLongDateString & StringHelper.LineEnding
                End If
            Catch
            End Try

            info = info & "Times Played: " & StatsStore.ReadString(statsKey, "TimesPlayed", "") & StringHelper.LineEnding

            ' Totals of 61 seconds or less produce no Played For line.
            If StatsStore.ReadLong(statsKey, "SecondsPlayed", 0L) > 61 Then
                Dim secondsPlayed As Long = StatsStore.ReadLong(statsKey, "SecondsPlayed", 0L)
                ' The seconds are added to a fixed base date and read back as month, day, hour and
                ' minute, subtracting 1 from month and day because they start at 1. 90061 seconds
                ' gives day 2, hour 1, minute 1, shown as "1 day, 1 hour, 1 minute".
                Dim baseDate As New Date(2000, 1, 1)
                Dim playTime As Date = DateAdd(DateInterval.Second, secondsPlayed, baseDate)
                Dim playedFor As String = ""

                If playTime.Month > 1 Then
                    Select Case playTime.Month = 2
                        Case True
                            playedFor = playedFor & "1 month, "
                        Case Else
                            playedFor = playedFor & (playTime.Month - 1).ToString & " months, "
                    End Select
                    playTime = DateAdd(DateInterval.Month, 1 - playTime.Month, playTime)
                End If

                If playTime.Day > 1 Then
                    Select Case playTime.Day = 2
                        Case True
                            playedFor = playedFor & "1 day, "
                        Case Else
                            playedFor = playedFor & (playTime.Day - 1).ToString & " days, "
                    End Select
                    playTime = DateAdd(DateInterval.Day, 1 - playTime.Day, playTime)
                End If

                If playTime.Hour > 0 Then
                    Select Case playTime.Hour = 1
                        Case True
                            playedFor = playedFor & "1 hour, "
                        Case Else
                            playedFor = playedFor & playTime.Hour.ToString() & " hours, "
                    End Select
                    playTime = DateAdd(DateInterval.Hour, 0 - playTime.Hour, playTime)
                End If

                If playTime.Minute > 0 Then

                    Select Case playTime.Minute = 1
                        Case True
                            playedFor = playedFor & "1 minute, "
                        Case Else
                            playedFor = playedFor & playTime.Minute.ToString & " minutes, "
                    End Select

                End If

                ' Cuts the trailing ", " left by the last unit that was added.
                If playedFor <> "" Then
                    playedFor = Mid(playedFor, 1, Len(playedFor) - 2)
                    info = info & "Played For: " & playedFor & StringHelper.LineEnding
                End If

            End If

            info = info & StringHelper.LineEnding & StringHelper.LineEnding

        End If

        ' Only reached when neither score text nor statistics were found.
        If info = "" Then info = "This game has not been played." & StringHelper.LineEnding & StringHelper.LineEnding & StringHelper.LineEnding


        ' Most Played appears only outside desktop mode, when AppArgs.Rotation is nonzero or IsCabinet or IsVertical is
        ' set.
        If FileExistsAt(StatsStore.FilePath) = True And DesktopMode = False And ((AppArgs.Rotation > 0 Or AppArgs.IsCabinet Or AppArgs.IsVertical)) Then

            If StatsStore.Sections IsNot Nothing Then

                ' Needs more than four sections before any ranking is tried.
                If StatsStore.Sections.Count > 4 Then

                    Dim entryCount As Integer = -1
                    ' Entries are capped at index 10000 by the check below, well within the 50001
                    ' slots.
                    Dim entries(50000) As String

                    For Each section As String In StatsStore.Sections

                        Dim sectionName As String = StringHelper.ReplaceAll(StringHelper.ReplaceAll(section, "[", ""), "]", "")
                        Dim description As String = StatsStore.ReadString(sectionName, "Description", "")

                        If description = "" Then Continue For

                        Dim timesPlayed As Long = StatsStore.ReadLong(sectionName, "TimesPlayed", 0L)

                        If timesPlayed <= 0 Then Continue For

                        entryCount += 1

                        If entryCount > 10000 Then Exit For

                        ' Counts are left-padded with zeros and cut to 9 digits so that string
                        ' order matches numeric order: 42 becomes "000000042|-|" followed by the
                        ' description.
                        entries(entryCount) = "000000000000000000000" & timesPlayed.ToString
                        entries(entryCount) = Strings.Right(entries(entryCount), 9) & "|-|" & description
                    Next

                    ' entryCount is the last index, so at least five entries are needed for ranks
                    ' 0 to 4. ReDim drops the unused Nothing slots before sorting, and reversing
                    ' the ascending sort puts the highest counts first, with ties in descending
                    ' description order.
                    If entryCount >= 4 Then
                        ReDim Preserve entries(entryCount)

                        Array.Sort(entries)
                        Array.Reverse(entries)

                        info = info & "Most Played:" & StringHelper.LineEnding & StringHelper.LineEnding

                        Dim rank As Integer = 0

                        Do
                            ' Part 1 of the split is the description that follows the padded
                            ' count.
                            info = info & (Split(entries(rank), "|-|")(1)) & StringHelper.LineEnding
                            rank += 1
                        Loop Until rank > 4

                    End If

                End If

            End If

        End If

        ' A positive rating adds "Rated n/5", -1 adds "Rated 0/5", and any other value adds no
        ' rating line. The description and three line endings always come before the rest of the
        ' text.
        If GameList(SelectedGamePosition).Rating > 0 Then
            info = GameList(SelectedGamePosition).Description & StringHelper.LineEnding & "Rated " & GameList(SelectedGamePosition).Rating.ToString & "/5" & StringHelper.LineEnding & StringHelper.LineEnding & StringHelper.LineEnding & info
        ElseIf GameList(SelectedGamePosition).Rating = -1 Then
            info = GameList(SelectedGamePosition).Description & StringHelper.LineEnding & "Rated 0/5" & StringHelper.LineEnding & StringHelper.LineEnding & StringHelper.LineEnding & info
        Else
            info = GameList(SelectedGamePosition).Description & StringHelper.LineEnding & StringHelper.LineEnding & StringHelper.LineEnding & info
        End If

        ' And binds tighter than Or here, so this reads as DesktopMode Or (Rotation 0 with neither
        ' cabinet nor vertical). Both branches draw the text the same way.
        If DesktopMode Or AppArgs.Rotation = 0 And (AppArgs.IsCabinet = False And AppArgs.IsVertical = False) Then


            ' 30 px at DrawingWidth 1920, scaled: DrawingWidth 1080 gives 17 px.
            If infoFont Is Nothing Then infoFont = New Font("Consolas", CInt(30 * (AppArgs.DrawingWidth / 1920.0)), GraphicsUnit.Pixel)

            Using brush As New SolidBrush(Color.White)
                ' Text wraps within a rectangle inset by 2.5% of the panel width on the left and
                ' top, 95% of the width wide and 5% of the width shorter than the panel.
                panelGraphics.DrawString(info, infoFont, brush, New RectangleF(CInt(panel.Width * 0.025), CInt(panel.Width * 0.025), CInt(panel.Width * 0.95), panel.Height - CInt(panel.Width * 0.05)))
            End Using

        Else

            If infoFont Is Nothing Then infoFont = New Font("Consolas", CInt(30 * (AppArgs.DrawingWidth / 1920.0)), GraphicsUnit.Pixel)

            Using brush As New SolidBrush(Color.White)
                panelGraphics.DrawString(info, infoFont, brush, New RectangleF(CInt(panel.Width * 0.025), CInt(panel.Width * 0.025), CInt(panel.Width * 0.95), panel.Height - CInt(panel.Width * 0.05)))
            End Using

        End If

        ' The panel is placed at the 5% margin, inside the light frame drawn earlier.
        canvasGraphics.DrawImage(panel, New Point(CInt(canvas.Width * 0.05), CInt(canvas.Height * 0.05)))

        panel.Dispose()

        panelGraphics.Dispose()

        ' The previous MainImage is released before the new texture is built from the canvas.
        DisposeAndClear(MainImage)
        BackBuffer.ResetDefaults()
        ' canvas is disposed right after CreateTexture returns, so MainImage must not depend on the bitmap staying
        ' alive.
        MainImage = CreateTexture(canvas)

        canvas.Dispose()

        canvasGraphics.Dispose()

        If infoFont IsNot Nothing Then
            infoFont.Dispose()
            infoFont = Nothing
        End If

        Return True

    End Function


End Class
