Imports System.IO

Partial Public Class MainForm


    ''' <summary>
    ''' Draws one frame: the kn([of]) image while no video slot is filled, then the current jw slot,
    ''' fading mh toward apa.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Private Sub UpdateDisplayFrame(ByVal loopVideo As Boolean, ByVal centered As Boolean, ByVal fullAlpha As Boolean, Optional ByVal force As Boolean = False)


        ' Desktop mode always draws centered.
        If DesktopMode Then
            centered = True
        End If

        Dim frameReady As Boolean = False


        If oe = 0 Then oe = Environment.TickCount
        Dim elapsed As Integer = Environment.TickCount - oe


        ' Without akc or force, the call only advances the fade of mh and returns without drawing.
        If akc = False AndAlso force = False Then

            If lu IsNot Nothing AndAlso lu.IsAlive = False AndAlso centered = False Then

                ' mh steps by 14 and is clamped to apa: 245 with apa 255 becomes 259, then 255.
                If mh < apa Then
                    mh += 14
                End If

                If mh > apa Then
                    mh = apa
                End If

            End If

            Exit Sub

        Else
            oe = Environment.TickCount

            ' anj 2 drops all three jw and draws nothing this call; anj 3 drops them and switches
            ' [of] to amp, then draws; anj 1 moves ka to jy and zeroes elapsed.
            If PreviewState = 2 Then
                DisposeAndClear(jw(0))
                DisposeAndClear(jw(1))
                DisposeAndClear(jw(2))
                PreviewState = 0
                Return
            End If

            If PreviewState = 3 Then
                DisposeAndClear(jw(0))
                DisposeAndClear(jw(1))
                DisposeAndClear(jw(2))
                [of] = StillIndex
                PreviewState = 0
            End If

            If PreviewState = 1 Then
                ka = FrameSlot
                elapsed = 0
                PreviewState = 0
            End If

        End If


        Try

            ' kn([of]) is drawn only while no jw slot holds anything and jz is False.
            If jw(0) Is Nothing And jw(1) Is Nothing And jw(2) Is Nothing And kn([of]) IsNot Nothing And jz = False Then

                kn([of]).u.f = False
                kn([of]).u.e = False


                If mh < apa Then
                    mh += 14
                End If

                If mh > apa Then
                    mh = apa
                End If

                If centered = False Then

                    ' Rotation is changed only around the draw call and set back from la.h right
                    ' after it, so later drawing in the frame sees the normal orientation.
                    If kn([of]).u.a >= kn([of]).u.b Then

                        Select Case AppArgs.Rotation

                            Case 90
                                Device.Rotation = 0

                            Case 270
                                Device.Rotation = 0

                                kn([of]).u.f = True
                                kn([of]).u.e = True

                            Case Else
                                Device.Rotation = 90

                                kn([of]).u.e = True
                                kn([of]).u.f = True
                        End Select

                        Select Case AppArgs.Rotation
                            Case 90
                                kn([of]).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))

                            Case 270
                                kn([of]).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))

                            Case Else
                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                    kn([of]).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))
                                Else
                                    ' Strip for the unrotated layout: with la.e 1920 it starts at
                                    ' y = |1920 - 2304| = 384 and is CInt(1920 / 1.66) = 1157
                                    ' high.
                                    kn([of]).a(New Rectangle(0, Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), AppArgs.ScreenHeight, CInt(AppArgs.ScreenWidth / 1.66)), StringHelper.g(mh))
                                End If
                        End Select


                        Select Case AppArgs.Rotation
                            Case 90
                                Device.Rotation = 90

                            Case 270
                                Device.Rotation = 270

                            Case Else
                                Device.Rotation = 0

                        End Select

                    Else

                        kn([of]).u.e = False
                        kn([of]).u.f = False

                        Select Case AppArgs.Rotation
                            Case 90
                                kn([of]).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))

                            Case 270
                                kn([of]).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))

                            Case Else
                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                    kn([of]).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))
                                Else
                                    kn([of]).a(New Rectangle(Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), 0, CInt(AppArgs.ScreenWidth / 1.66), AppArgs.b), StringHelper.g(mh))
                                End If
                        End Select

                    End If

                Else

                    ' Fits inside la.e by la.f keeping the aspect ratio: 1280x1024 on 1920x1080
                    ' first scales to 1920x1536, too tall, so it becomes 1350x1080 at x 285, y 0.
                    Dim fitWidth As Integer = 0
                    Dim fitHeight As Integer = 0
                    Dim fitRatio As Double = 0

                    fitWidth = AppArgs.ScreenWidth
                    fitRatio = AppArgs.ScreenWidth / CDbl(kn([of]).u.a)
                    fitHeight = CInt(kn([of]).u.b * fitRatio)
                    If fitHeight > AppArgs.ScreenHeight Then
                        fitHeight = AppArgs.ScreenHeight
                        fitRatio = AppArgs.ScreenHeight / CDbl(kn([of]).u.b)
                        fitWidth = CInt(kn([of]).u.a * fitRatio)
                    End If

                    Dim bounds As New Rectangle(CInt(AppArgs.ScreenWidth / 2.0 - fitWidth / 2.0), CInt(AppArgs.ScreenHeight / 2.0 - fitHeight / 2.0), fitWidth, fitHeight)
                    kn([of]).a(bounds, StringHelper.g(mh))

                End If

            End If


            Dim index As Integer

            ' ka picks one of the three jw slots: 0 uses 2, 1 uses 0, 2 uses 1; any other value
            ' leaves index at 0.
            Select Case ka
                Case 0
                    index = 2

                Case 1
                    index = 0

                Case 2
                    index = 1

            End Select


            If jw(index) IsNot Nothing AndAlso jw(index).u IsNot Nothing Then
                Dim busy As Boolean = False
                If lu IsNot Nothing AndAlso lu.IsAlive Then busy = True
                If akk Then busy = True

                jw(index).u.f = False

                ' In desktop mode the fade is skipped and mh jumps straight to apa.
                If DesktopMode Then
                    mh = apa
                End If

                If centered = False Then

                    If lu IsNot Nothing AndAlso lu.IsAlive = False Then

                        If mh < apa Then
                            mh += 14
                        End If

                        If mh > apa Then
                            mh = apa
                        End If

                    End If

                    ' Applied after the fade step, so fullAlpha always wins.
                    If fullAlpha = True Then
                        mh = 255
                    End If

                Else

                    ' Centered drawing waits while lu is alive or akk is set; when lu is Nothing,
                    ' akk is not checked here.
                    If lu IsNot Nothing Then
                        If lu.IsAlive Then Exit Sub
                        If akk = True Then Exit Sub
                    End If

                End If


                Dim frameSize As Size = FrameSizes(index)

                If frameSize.Width > frameSize.Height And DesktopMode = False And centered = False Then

                    Select Case AppArgs.Rotation

                        Case 90
                            Device.Rotation = 0

                        Case 270
                            Device.Rotation = 0

                            jw(index).u.f = True
                            jw(index).u.e = True

                        Case Else
                            Device.Rotation = 90

                            jw(index).u.e = True
                            jw(index).u.f = True
                    End Select

                Else

                    jw(index).u.e = False
                    jw(index).u.f = False

                End If


                ' The flip is saved before the u.c inversion and written back after drawing, so
                ' the inversion applies to this frame only and does not toggle again on the next
                ' call.
                Dim savedFlip As Boolean = jw(index).u.e

                If jw(index).u.c = True Then
                    If jw(index).u.e = True Then
                        jw(index).u.e = False
                    Else
                        jw(index).u.e = True
                    End If
                End If


                ' Within the last two positions of lb, a non-looping video restores the screen
                ' rotation before clearing, because the Exit Sub skips the restore below; a
                ' looping one rewinds to 0. None of this runs while lu is alive or akk is set.
                If busy = False AndAlso Player.Position() > Player.Length - 2 Then

                    If loopVideo = False Then
                        Select Case AppArgs.Rotation
                            Case 90
                                Device.Rotation = 90
                            Case 270
                                Device.Rotation = 270
                            Case Else
                                Device.Rotation = 0
                        End Select

                        OpenMedia("clear")
                        Exit Sub
                    Else
                        Player.SeekTo(0)
                    End If


                End If


                Select Case AppArgs.Rotation

                    Case Else
                        If jw(index) IsNot Nothing Then

                            If elapsed > 19 Or 1 Then

                                ' A frame is fetched only when ka equals jy. kb is never cleared
                                ' here, so once set, drawing continues even when lb.d returns
                                ' False.
                                If ka = FrameSlot Then
                                    frameReady = Player.UpdateFrame(jw(index), False)
                                End If

                                If frameReady = True Then
                                    kb = True
                                End If

                            Else

                                oe = Environment.TickCount - 3000

                            End If

                            If kb Then

                                If AppConstants.ar Then
                                    jw(index).u.e = True
                                    jw(index).u.f = False
                                End If

                                If centered = True AndAlso Player IsNot Nothing Then

                                    Dim center_w As Integer = 0
                                    Dim center_h As Integer = 0
                                    Dim center_s As Double = 0
                                    center_w = AppArgs.ScreenWidth
                                    center_s = AppArgs.ScreenWidth / CDbl(Player.VideoWidth())
                                    center_h = CInt(Player.StringTools() * center_s)
                                    If center_h > AppArgs.ScreenHeight Then
                                        center_h = AppArgs.ScreenHeight
                                        center_s = AppArgs.ScreenHeight / CDbl(Player.StringTools())
                                        center_w = CInt(Player.VideoWidth() * center_s)
                                    End If
                                    Dim bounds As New Rectangle(CInt(AppArgs.ScreenWidth / 2.0 - center_w / 2.0), CInt(AppArgs.ScreenHeight / 2.0 - center_h / 2.0), center_w, center_h)
                                    ' Centered video always draws at alpha 254, whatever mh is.
                                    jw(index).a(bounds, 254)

                                Else

                                    If jw(index).u.a >= jw(index).u.b Then

                                        If AppConstants.ar = True Then
                                            Select Case AppArgs.Rotation
                                                Case 0
                                                    jw(index).u.e = False
                                                    jw(index).u.f = True

                                                Case 90
                                                    jw(index).u.e = True
                                                    jw(index).u.f = False

                                                Case 270
                                                    jw(index).u.e = False
                                                    jw(index).u.f = True
                                            End Select
                                        End If

                                        Select Case AppArgs.Rotation

                                            Case 90
                                                jw(index).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))

                                            Case 270
                                                ' Rotation is 0 only for this draw; it is set back
                                                ' from la.h below.
                                                Device.Rotation = 0
                                                jw(index).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))

                                            Case Else
                                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                                    jw(index).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))
                                                Else
                                                    jw(index).a(New Rectangle(0, Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), AppArgs.ScreenHeight, CInt(AppArgs.ScreenWidth / 1.66)), StringHelper.g(mh))
                                                End If
                                        End Select

                                    Else

                                        If AppConstants.ar = True Then
                                            jw(index).u.e = True
                                            jw(index).u.f = False
                                        End If

                                        Select Case AppArgs.Rotation
                                            Case 90
                                                jw(index).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))

                                            Case 270
                                                jw(index).a(New Rectangle(0, 0, AppArgs.b, AppArgs.a), StringHelper.g(mh))

                                            Case Else
                                                If AppArgs.IsCabinet = True Or AppArgs.IsVertical = True Then
                                                    jw(index).a(New Rectangle(0, 0, AppArgs.a, AppArgs.b), StringHelper.g(mh))
                                                Else
                                                    jw(index).a(New Rectangle(Math.Abs(AppArgs.ScreenWidth - CInt(AppArgs.ScreenWidth * 1.2)), 0, CInt(AppArgs.ScreenWidth / 1.66), AppArgs.b), StringHelper.g(mh))
                                                End If
                                        End Select

                                    End If

                                End If

                            End If

                            jw(index).u.e = savedFlip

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
            ' A failure still restores the rotation from la.h, so the next frame does not start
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


    Private Sub DrawFadeOverlay()

        If kl IsNot Nothing Then

            ' Example: la.f 1080, jv.u.b 40, ProgressStep 30 and lq 2 give 1080 - 70 - (30 - 30) -
            ' 15 = 995, so the band is 85 high.
            Dim overlayTop As Integer = CInt(AppArgs.ScreenHeight - (jv.u.b + ProgressStep) - (ProgressStep / 3.0 * (lq + 1) - ProgressStep) - (ProgressStep / 2.0))
            Dim overlayHeight As Integer = AppArgs.ScreenHeight - overlayTop

            ' nm rises by 10 on every call, drawn or not, and reaches 255 on the 26th call.
            nm += 10
            If nm > 255 Then nm = 255

            ' ahr covers the whole screen; otherwise only the bottom band from overlayTop down.
            If akc Then
                If ahr Then
                    kl.a(New Rectangle(0, 0, AppArgs.ScreenWidth, AppArgs.ScreenHeight), StringHelper.g(nm))
                Else
                    kl.a(New Rectangle(0, overlayTop, AppArgs.ScreenWidth, overlayHeight), StringHelper.g(nm))
                End If
            End If

        End If

    End Sub


    Private Sub DrawSplashImage()

        ' Both splash layers fade in by 7 per call and reach 255 on the 37th call.
        If ks IsNot Nothing And mr = mm Then

            ' The menu is drawn first, so jt and ks are drawn after it.
            DrawMenuItems()


            If kt < 255 Then kt += 7
            If kt > 255 Then kt = 255
            If ku < 255 Then ku += 7
            If ku > 255 Then ku = 255

            Dim drawLeft As Integer = 0
            Dim drawTop As Integer = 0
            Dim drawWidth As Integer = 0
            Dim ratio As Double = 0
            Dim drawHeight As Integer

            ' The image fills the width and keeps its aspect ratio; drawTop goes negative when the
            ' scaled height exceeds la.f, and top and bottom fall off screen.
            drawWidth = AppArgs.ScreenWidth
            ratio = AppArgs.ScreenWidth / CDbl(ks.u.a)
            drawHeight = CInt(ks.u.b * ratio)
            drawTop = CInt(AppArgs.ScreenHeight / 2.0 - drawHeight / 2.0)


            Dim hostShowing As Boolean = False

            ' While MainHost.bcb.bcd.z is set, neither splash layer is drawn, though both fades
            ' keep advancing.
            If MainHost.Screens.BackglassInstance IsNot Nothing Then
                If MainHost.Screens.Backglass.Created Then
                    If MainHost.Screens.Backglass.mediaRenderer IsNot Nothing Then hostShowing = True
                End If
            End If

            If hostShowing = False Then

                If jt IsNot Nothing Then
                    jt.a(New Rectangle(0, 0, AppArgs.ScreenWidth, AppArgs.ScreenHeight), StringHelper.g(ku))
                End If

                ks.a(New Rectangle(drawLeft, drawTop, drawWidth, drawHeight), StringHelper.g(kt))

            End If

        End If

    End Sub


    ''' <summary>
    ''' Scales about the centre: 100x50 at (10,10) with factor 2 becomes 200x100 at (-40,-15).
    ''' </summary>
    Private Function ScaleRectangle(ByVal rect As RectangleF, ByVal factor As Double) As RectangleF

        Dim original As RectangleF = rect
        rect.Width = CSng(rect.Width * factor)
        rect.Height = CSng(rect.Height * factor)
        rect.X = rect.X - (((rect.Width / 2) - (original.Width / 2)))
        rect.Y = rect.Y - (((rect.Height / 2) - (original.Height / 2)))

        Return rect

    End Function


    Private Sub DrawMenuItems()

        ' Nothing is drawn when the first item's text is empty.
        If Shortcuts(0).a <> "" Then

            If ml < 1.0 Then
                ' The step is scaled by 60 / ahl so the menu appears in about the same time at any
                ' ahl: 0.088 per call at 60, 0.176 at 30.
                ml += (0.088 * (60.0 / ahl))
            End If

            If ml > 1.0 Then
                ml = 1.0
            End If


            If akc = True Then

                ' ml also scales the x offset, so the menu slides in from the left as it fades in.
                ko.a(New Rectangle(CInt(ml * ((AppArgs.ScreenWidth * 0.15) + 0)), CInt(AppArgs.ScreenHeight * 0.04), ko.u.a, ko.u.b), StringHelper.i(255.0 * ml))

                ' visibleRows ends as the index of the last row that fits, not a count: ko 500
                ' high with kr rows 100 high gives 3, and rows 0 to 3 are drawn.
                Dim rowsHeight As Integer = 0
                Dim visibleRows As Integer = -1
                rowsHeight = rowsHeight + kr.u.b

                Do While rowsHeight < ko.u.b
                    visibleRows = visibleRows + 1
                    rowsHeight = rowsHeight + kr.u.b
                Loop

                Dim firstRow As Integer = 0

                ' Every branch gives the same first row, which keeps the selected item on the last
                ' visible row once it passes it: mk 6 with visibleRows 3 starts at item 3.
                If AppArgs.Rotation > 0 Or AppArgs.IsVertical Or AppArgs.IsCabinet Then
                    If DesktopMode = False Then
                        If mk > visibleRows Then firstRow = mk - visibleRows
                    Else
                        If mk > visibleRows Then firstRow = mk - visibleRows
                    End If
                Else
                    If mk > visibleRows Then firstRow = mk - visibleRows
                End If

                Dim row As Integer = -1
                Dim lastIndex As Integer = StringHelper.ax(Shortcuts)
                Dim itemIndex As Integer = 0

                Do While itemIndex <= lastIndex

                    If itemIndex >= firstRow Then

                        row = row + 1
                        If row > visibleRows Then Exit Do

                        Dim selected As Boolean = False

                        Dim alpha As Byte = 240

                        If mk = itemIndex Then
                            selected = True
                        End If

                        If selected = True Then alpha = 255

                        alpha = StringHelper.i(255.0 * ml)

                        If selected = True Then
                            kr.a(New Rectangle(CInt(ml * (((AppArgs.ScreenWidth * 0.15) + 3))), CInt(AppArgs.ScreenHeight * 0.04) + (row * kr.u.b) + 3, kr.u.a, kr.u.b), StringHelper.i(255.0 * ml))
                        Else
                            kp.a(New Rectangle(CInt(ml * (((AppArgs.ScreenWidth * 0.15) + 3))), CInt(AppArgs.ScreenHeight * 0.04) + (row * kr.u.b) + 3, kr.u.a, kr.u.b), StringHelper.i(255.0 * ml))
                        End If

                        Dim textWidth As Integer

                        ' The first call draws at twice the screen height, below the visible area,
                        ' only to get the text width; the second call centres the text with it.
                        textWidth = jj.DrawTextAlpha(Shortcuts(itemIndex).a, CSng(AppArgs.ScreenWidth / 2), CSng(AppArgs.ScreenHeight * 2), CInt(ml * ((jv.u.b * 0.85))), False, alpha)
                        jj.DrawTextAlpha(Shortcuts(itemIndex).a, CSng(AppArgs.ScreenWidth / 2 - textWidth / 2), CSng(CInt(AppArgs.ScreenHeight * 0.04) + (row * kr.u.b) + 3), CInt(ml * ((jv.u.b * 0.85))), False, alpha)

                        If Shortcuts(itemIndex).d <> "" Then
                            jj.DrawTextAlpha(Shortcuts(itemIndex).d, CSng(ml * (((AppArgs.ScreenWidth * 0.17) + 3))), CSng((CInt(AppArgs.ScreenHeight * 0.04) + (row * kr.u.b) + 3)), CInt(ml * ((jv.u.b * 0.85))), False, alpha)
                        End If


                    End If

                    itemIndex += 1
                Loop

            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds ms from scores, play statistics, most played tables and rating; always returns
    ''' True.
    ''' </summary>
    Private Function BuildGameInfoImage() As Boolean

        Dim isVisualPinball As Boolean = False
        Dim isFuturePinball As Boolean = False

        ' SystemType 1 and 2 count as Visual Pinball and Future Pinball whatever the system name
        ' is.
        Select Case ConfigReader.ReadInt(GameList(mm).SystemSection, "SystemType", 0)

            Case 1

                isVisualPinball = True

            Case 2

                isFuturePinball = True
        End Select

        Dim infoFont As Font = Nothing

        ' Translucent black screen with a light frame 4 px wider than the panel on each side; the
        ' panel covers 90% of each dimension at a 5% offset.
        Dim canvas As New Bitmap(AppArgs.ScreenWidth, AppArgs.ScreenHeight)
        Dim canvasGraphics As Graphics = Graphics.FromImage(canvas)

        canvasGraphics.Clear(Color.FromArgb(130, 0, 0, 0))


        Using brush As New SolidBrush(Color.FromArgb(210, 230, 230, 230))
            canvasGraphics.FillRectangle(brush, New Rectangle(CInt(canvas.Width * 0.05) - 4, CInt(canvas.Height * 0.05) - 4, CInt(canvas.Width * 0.9) + 8, CInt(canvas.Height * 0.9) + 8))
        End Using


        Dim panel As New Bitmap(CInt(canvas.Width * 0.9), CInt(canvas.Height * 0.9))
        Dim panelGraphics As Graphics = Graphics.FromImage(panel)

        panelGraphics.Clear(Color.FromArgb(200, 25, 25, 25))

        Dim info As String = ""

        If StringHelper.ah(GameList(mm).SystemSection) = "visualpinball" OrElse StringHelper.ah(GameList(mm).SystemSection) = "futurepinball" OrElse isVisualPinball = True OrElse isFuturePinball = True Then

            Dim scoreFile As String = ""

            If StringHelper.ah(GameList(mm).SystemSection) = "visualpinball" OrElse isVisualPinball = True Then
                scoreFile = AppPaths.aqv & "\High Scores\Visual Pinball"
            Else
                scoreFile = AppPaths.aqv & "\High Scores\Future Pinball"
            End If

            scoreFile = scoreFile & "\" & AppPaths.be(GameList(mm).Rom) & ".txt"

            ' A missing or unreadable score file leaves the panel without scores.
            Try
                If ed(scoreFile) Then
                    Dim reader As StreamReader = ec(scoreFile)
                    Dim scores As String = reader.ReadToEnd
                    reader.Close()

                    ' Trailing line breaks are removed two characters at a time while the text is
                    ' longer than three characters; exactly three are then appended.
                    If StringHelper.ad(scores) > 3 Then
                        Do While StringHelper.ad(scores) > 3 And StringHelper.an(scores, 2) = StringHelper.aut
                            scores = StringHelper.al(scores, 1, StringHelper.ad(scores) - 2)
                        Loop
                    End If

                    info = info & scores & StringHelper.aut & StringHelper.aut & StringHelper.aut
                End If
            Catch
            End Try
        End If

        Dim systemName As String = GameList(mm).SystemSection
        ' These three names lose their space; others get underscores from the replacement below,
        ' so "Pinball FX3" gives "PinballFX3", not "Pinball_FX3".
        If StringHelper.ah(systemName) = StringHelper.ah("Pinball FX2") Then systemName = "PinballFX2"
        If StringHelper.ah(systemName) = StringHelper.ah("Pinball FX3") Then systemName = "PinballFX3"
        If StringHelper.ah(systemName) = StringHelper.ah("Pinball Arcade") Then systemName = "PinballArcade"
        Dim statsKey As String = AppPaths.bf(StringHelper.am(systemName & "_" & GameList(mm).Rom, " ", "_"))

        If StatsStore.ReadString(statsKey, "LastPlayed", "") <> "" Then

            Try
                Dim lastPlayed As Date

                If Date.TryParse(StatsStore.ReadString(statsKey, "LastPlayed", ""), lastPlayed) = True Then
                    info = info & "Last Played: " & lastPlayed.ToLongDateString & StringHelper.aut
                End If
            Catch
            End Try

            info = info & "Times Played: " & StatsStore.ReadString(statsKey, "TimesPlayed", "") & StringHelper.aut

            ' 61 seconds or less shows no Played For line; seconds are never listed.
            If StatsStore.ReadLong(statsKey, "SecondsPlayed", 0L) > 61 Then
                Dim secondsPlayed As Long = StatsStore.ReadLong(statsKey, "SecondsPlayed", 0L)
                Dim baseDate As New Date(2000, 1, 1)
                Dim playTime As Date = StringHelper.ba(9, secondsPlayed, baseDate)
                Dim playedFor As String = ""

                ' Month and day count from the 1 January base, so month 3 means two months and day
                ' 2 means one day; hour and minute start at zero. Each counted part is taken off
                ' before the next is read.
                If playTime.Month > 1 Then
                    Select Case playTime.Month = 2
                        Case True
                            playedFor = playedFor & "1 month, "
                        Case Else
                            playedFor = playedFor & (playTime.Month - 1).ToString & " months, "
                    End Select
                    playTime = StringHelper.ba(2, 1 - playTime.Month, playTime)
                End If

                If playTime.Day > 1 Then
                    Select Case playTime.Day = 2
                        Case True
                            playedFor = playedFor & "1 day, "
                        Case Else
                            playedFor = playedFor & (playTime.Day - 1).ToString & " days, "
                    End Select
                    playTime = StringHelper.ba(4, 1 - playTime.Day, playTime)
                End If

                If playTime.Hour > 0 Then
                    Select Case playTime.Hour = 1
                        Case True
                            playedFor = playedFor & "1 hour, "
                        Case Else
                            playedFor = playedFor & playTime.Hour.ToString() & " hours, "
                    End Select
                    playTime = StringHelper.ba(7, 0 - playTime.Hour, playTime)
                End If

                If playTime.Minute > 0 Then

                    Select Case playTime.Minute = 1
                        Case True
                            playedFor = playedFor & "1 minute, "
                        Case Else
                            playedFor = playedFor & playTime.Minute.ToString & " minutes, "
                    End Select

                End If

                If playedFor <> "" Then
                    ' Drops the trailing ", ".
                    playedFor = StringHelper.al(playedFor, 1, StringHelper.ad(playedFor) - 2)
                    info = info & "Played For: " & playedFor & StringHelper.aut
                End If

            End If

            info = info & StringHelper.aut & StringHelper.aut

        End If

        ' Empty only when there were no scores and no LastPlayed entry.
        If info = "" Then info = "This game has not been played." & StringHelper.aut & StringHelper.aut & StringHelper.aut


        ' Most Played appears only outside desktop mode, when la.h is nonzero or la.i or la.k is
        ' set.
        If ed(StatsStore.FilePath) = True And DesktopMode = False And ((AppArgs.Rotation > 0 Or AppArgs.IsCabinet Or AppArgs.IsVertical)) Then

            If StatsStore.Sections IsNot Nothing Then

                If StatsStore.Sections.Count > 4 Then

                    Dim entryCount As Integer = -1
                    Dim entries(50000) As String

                    For Each section As String In StatsStore.Sections

                        Dim sectionName As String = StringHelper.am(StringHelper.am(section, "[", ""), "]", "")
                        Dim description As String = StatsStore.ReadString(sectionName, "Description", "")

                        If description = "" Then Continue For

                        Dim timesPlayed As Long = StatsStore.ReadLong(sectionName, "TimesPlayed", 0L)

                        If timesPlayed <= 0 Then Continue For

                        entryCount += 1

                        ' At most 10001 entries are stored.
                        If entryCount > 10000 Then Exit For

                        ' Zero padding and keeping the right nine characters let a plain string
                        ' sort order by play count: 42 becomes "000000042|-|" plus the
                        ' description. Array.Reverse then puts the highest first; equal counts
                        ' fall back to the description, in reverse order.
                        entries(entryCount) = "000000000000000000000" & timesPlayed.ToString
                        entries(entryCount) = StringHelper.an(entries(entryCount), 9) & "|-|" & description
                    Next

                    ' entryCount is zero-based, so at least five played tables with a description
                    ' are needed, and exactly five are listed.
                    If entryCount >= 4 Then
                        ReDim Preserve entries(entryCount)

                        Array.Sort(entries)
                        Array.Reverse(entries)

                        info = info & "Most Played:" & StringHelper.aut & StringHelper.aut

                        Dim rank As Integer = 0

                        Do
                            info = info & (StringHelper.ao(entries(rank), "|-|")(1)) & StringHelper.aut
                            rank += 1
                        Loop Until rank > 4

                    End If

                End If

            End If

        End If

        ' A rating of -1 shows as 0/5; 0 shows no rating line.
        If GameList(mm).Rating > 0 Then
            info = GameList(mm).Description & StringHelper.aut & "Rated " & GameList(mm).Rating.ToString & "/5" & StringHelper.aut & StringHelper.aut & StringHelper.aut & info
        ElseIf GameList(mm).Rating = -1 Then
            info = GameList(mm).Description & StringHelper.aut & "Rated " & 0.ToString & "/5" & StringHelper.aut & StringHelper.aut & StringHelper.aut & info
        Else
            info = GameList(mm).Description & StringHelper.aut & StringHelper.aut & StringHelper.aut & info
        End If

        If DesktopMode Or AppArgs.Rotation = 0 And (AppArgs.IsCabinet = False And AppArgs.IsVertical = False) Then


            ' 30 px at la.a 1920, scaled: la.a 1080 gives 17 px.
            If infoFont Is Nothing Then infoFont = New Font("Consolas", CInt(30 * (AppArgs.a / 1920.0)), GraphicsUnit.Pixel)

            Using brush As New SolidBrush(Color.White)
                panelGraphics.DrawString(info, infoFont, brush, New RectangleF(CInt(panel.Width * 0.025), CInt(panel.Width * 0.025), CInt(panel.Width * 0.95), panel.Height - CInt(panel.Width * 0.05)))
            End Using

        Else

            If infoFont Is Nothing Then infoFont = New Font("Consolas", CInt(30 * (AppArgs.a / 1920.0)), GraphicsUnit.Pixel)

            Using brush As New SolidBrush(Color.White)
                panelGraphics.DrawString(info, infoFont, brush, New RectangleF(CInt(panel.Width * 0.025), CInt(panel.Width * 0.025), CInt(panel.Width * 0.95), panel.Height - CInt(panel.Width * 0.05)))
            End Using

        End If

        canvasGraphics.DrawImage(panel, New Point(CInt(canvas.Width * 0.05), CInt(canvas.Height * 0.05)))

        panel.Dispose()

        panelGraphics.Dispose()

        DisposeAndClear(MainImage)
        BackBuffer.ResetDefaults()
        ' canvas is disposed right after b returns, so ms must not depend on the bitmap staying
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
