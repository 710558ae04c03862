' Builds the full-screen popup textures for the selected game, loads the background layers for its
' system, and releases display resources. RenderGameInfoImage collects text from a high-score
' file, the play statistics in SaveData and a most-played ranking, draws it on a translucent panel
' and turns the bitmap into the IMG_Popup texture. RenderGameImage does the same with the current
' media file, scaled and framed. Both read Games(SelectedIndex), so SelectedIndex must point at a
' valid game before either runs, and both release the previous IMG_Popup before replacing it.
' RefreshBackgroundMedia is called with True to resolve per-system underlay and overlay paths into
' SystemsDB, and with False to load the layers for the selected game's system, using
' CurrentDatabase, CurrentUnderlay and CurrentOverlay to skip reloads. ReleaseResources disposes
' the workers, waits briefly for LoadThread and releases the texture fields.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Returns True once the text popup has been built and stored in IMG_Popup. The text is
    ''' assembled in a fixed order: score file, last played, times played and duration, then the
    ''' most-played list, with the game description and rating prepended last so they always appear
    ''' at the top.
    ''' </summary>
    Private Function RenderGameInfoImage() As Boolean

        Dim IsVisualPinballType As Boolean = False
        Dim IsFuturePinballType As Boolean = False
        ' SystemType 1 makes the game take the Visual Pinball high-score path below and SystemType
        ' 2 the Future Pinball path, whatever its section name. Any other value, including the
        ' default 0, leaves both flags False.
        If ConfigStore.GetInt(Games(SelectedIndex).SystemSection, "SystemType", 0) = 1 Then IsVisualPinballType = True ' override specifically for Visual Pinball and Future Pinball
        If ConfigStore.GetInt(Games(SelectedIndex).SystemSection, "SystemType", 0) = 2 Then IsFuturePinballType = True ' override specifically for Pinball X games

        Dim PopupFont As Font = Nothing

        ' create new bitmap object for the popup image, then create graphics object to work with
        ' the image.
        Dim img As New Bitmap(DisplayConfig.ScreenWidth, DisplayConfig.ScreenHeight)
        ' g draws on the full-screen image; g2 below draws on the smaller panel that is later
        ' copied onto it.
        Dim g As Graphics = Graphics.FromImage(img)

        ' shade whole image so the popup is more visible
        g.Clear(Color.FromArgb(130, 0, 0, 0))

        Using b As New SolidBrush(Color.FromArgb(210, 230, 230, 230))
            ' The light backdrop sits at a 5% offset with 90% of the screen size, grown by 4
            ' pixels on every side so it frames the panel. On a 1920x1080 screen the panel is
            ' 1728x972 at (96,54) and the backdrop is 1736x980 at (92,50).
            g.FillRectangle(b, New Rectangle(CType(((img.Width) * 0.05), Integer) - 4, CType(((img.Height) * 0.05), Integer) - 4, CType(((img.Width) * 0.9), Integer) + 8, CType(((img.Height) * 0.9), Integer) + 8))
        End Using

        ' The panel uses the same 90% size as the backdrop, so drawing it at the 5% offset leaves
        ' a 4-pixel light border.
        Dim PanelImage As New Bitmap(CType(((img.Width) * 0.9), Integer), CType(((img.Height) * 0.9), Integer))
        Dim g2 As Graphics = Graphics.FromImage(PanelImage)
        g2.Clear(Color.FromArgb(200, 25, 25, 25))

        ' Add game summary text file to description, if found.
        Dim InfoText As String = ""
        Dim ScoreFilePath As String

        ' The high-score file is read only for sections named visualpinball or futurepinball
        ' (case-insensitive) or for SystemType 1 or 2. Every other system goes straight to the
        ' statistics.
        If (StringHelper2.ToLowerCase(Games(SelectedIndex).SystemSection) = "visualpinball" OrElse StringHelper2.ToLowerCase(Games(SelectedIndex).SystemSection) = "futurepinball" OrElse IsVisualPinballType = True) = True OrElse IsFuturePinballType = True Then
            ScoreFilePath = ""

            ' Any section not matched here, including SystemType 2, falls back to the Future
            ' Pinball folder.
            If StringHelper2.ToLowerCase(Games(SelectedIndex).SystemSection) = "visualpinball" OrElse IsVisualPinballType = True Then
                ScoreFilePath = AppPaths.ProgramDirectory & "\High Scores\Visual Pinball"
            Else
                ScoreFilePath = AppPaths.ProgramDirectory & "\High Scores\Future Pinball"
            End If

            ' The file name comes from AppPaths.HighScoreFileStem applied to the game's Rom, with
            ' .txt appended.
            ScoreFilePath &= "\" & AppPaths.HighScoreFileStem(Games(SelectedIndex).Rom) & ".txt"

            Try
                ' A missing file is not an error; it simply adds nothing. Read failures are
                ' swallowed by the Catch so the popup is still built.
                If FileExistsAt(ScoreFilePath) = True Then
                    Dim FSReader As System.IO.StreamReader = OpenTextFile(ScoreFilePath)
                    Dim FSContents As String = FSReader.ReadToEnd()
                    FSReader.Close()

                    ' remove trailing line breaks.
                    If Len(FSContents) > 3 Then
                        ' Each pass strips one CR+LF pair and stops once 3 or fewer characters
                        ' remain. For example, "abc" followed by two line breaks (length 7)
                        ' becomes length 5 and then "abc" (length 3).
                        Do While Len(FSContents) > 3 And Microsoft.VisualBasic.Right(FSContents, 2) = vbNewLine
                            FSContents = Mid(FSContents, 1, Len(FSContents) - 2)
                        Loop
                    End If
                    ' Three line breaks separate the score text from the statistics that follow.
                    InfoText &= FSContents & vbNewLine & vbNewLine & vbNewLine
                End If
            Catch
                ' failed to get summary file contents, just skip adding it
            End Try
        End If

        Dim StatsSystemName As String = Games(SelectedIndex).SystemSection
        ' These three systems are stored in the statistics without spaces, so the section name is
        ' collapsed before the key is built.
        If StringHelper2.ToLowerCase(StatsSystemName) = StringHelper2.ToLowerCase("Pinball FX2") Then StatsSystemName = "PinballFX2"
        If StringHelper2.ToLowerCase(StatsSystemName) = StringHelper2.ToLowerCase("Pinball FX3") Then StatsSystemName = "PinballFX3"
        If StringHelper2.ToLowerCase(StatsSystemName) = StringHelper2.ToLowerCase("Pinball Arcade") Then StatsSystemName = "PinballArcade"
        ' This builds the stats key from the system and ROM with spaces replaced by underscores,
        ' before StatsSectionName is applied. The three named systems are first collapsed without spaces, so
        ' "Pinball FX3" with ROM "a b" becomes "PinballFX3_a_b".
        Dim StatsSection As String = AppPaths.StatsSectionName(Replace(StatsSystemName & "_" & Games(SelectedIndex).Rom, " ", "_"))

        ' The whole statistics block depends on a non-empty LastPlayed value. Once it is present,
        ' InfoText always gains at least the Times Played line, so the placeholder text further
        ' down is skipped.
        If Not SaveData.GetString(StatsSection, "LastPlayed", "") = "" Then
            Dim LastPlayedDate As DateTime
            Try
                ' TryParse leaves LastPlayedDate unset and skips the line when the stored text is
                ' not a date.
                If DateTime.TryParse(SaveData.GetString(StatsSection, "LastPlayed", ""), LastPlayedDate) = True Then
                    InfoText &= "Last Played: " & LastPlayedDate.ToLongDateString & vbNewLine
                End If
            Catch
                ' just dont add that part if something goes wrong
            End Try

            InfoText &= "Times Played: " & SaveData.GetString(StatsSection, "TimesPlayed", "") & vbNewLine

            ' Play time is shown only above 61 seconds. Shorter totals produce no Played For line.
            If SaveData.GetLong(StatsSection, "SecondsPlayed", 0) > 61 Then
                Dim PlaySeconds As Long = SaveData.GetLong(StatsSection, "SecondsPlayed", 0)
                Dim EpochDate As New DateTime(2000, 1, 1)
                ' The seconds are added to 1 January 2000 so the calendar fields can be read off
                ' as a duration. For example, 90061 seconds gives 2 January 01:01:01, which reads
                ' as 1 day, 1 hour, 1 minute.
                Dim ElapsedDate As DateTime = DateAdd(DateInterval.Second, PlaySeconds, EpochDate)
                Dim DurationText As String = ""


                ' Month and Day start at 1, so one is subtracted for the count. After a month is
                ' counted the date is moved back to January, so the day count that follows comes
                ' from the same date. 32 days gives 2 February, which becomes "1 month, 1 day".
                If ElapsedDate.Month > 1 Then
                    If ElapsedDate.Month = 2 Then DurationText &= "1 month, " Else DurationText &= (ElapsedDate.Month - 1).ToString & " months, "
                    ElapsedDate = DateAdd(DateInterval.Month, 1 - ElapsedDate.Month, ElapsedDate)
                End If

                If ElapsedDate.Day > 1 Then
                    If ElapsedDate.Day = 2 Then DurationText &= "1 day, " Else DurationText &= (ElapsedDate.Day - 1).ToString & " days, "
                    ElapsedDate = DateAdd(DateInterval.Day, 1 - ElapsedDate.Day, ElapsedDate)
                End If

                ' Hour and Minute start at 0, so they are used as they stand. Seconds are never
                ' shown.
                If ElapsedDate.Hour > 0 Then
                    If ElapsedDate.Hour = 1 Then DurationText &= "1 hour, " Else DurationText &= ElapsedDate.Hour.ToString & " hours, "
                    ElapsedDate = DateAdd(DateInterval.Hour, 0 - ElapsedDate.Hour, ElapsedDate)
                End If

                If ElapsedDate.Minute > 0 Then
                    If ElapsedDate.Minute = 1 Then DurationText &= "1 minute, " Else DurationText &= ElapsedDate.Minute.ToString & " minutes, "
                End If

                If Not DurationText = "" Then
                    ' Removes the trailing ", " left by the last unit appended.
                    DurationText = Mid(DurationText, 1, Len(DurationText) - 2)
                    InfoText &= "Played For: " & DurationText & vbNewLine
                End If

            End If
            ' Two line breaks always close the statistics block, whether or not a duration was
            ' added.
            InfoText &= vbNewLine & vbNewLine
        End If

        ' Reached when there is neither a score file nor a LastPlayed entry.
        If InfoText = "" Then InfoText = "This game has not been played." & vbNewLine & vbNewLine & vbNewLine

        ' The most-played list is added only when the save file exists, the program is not in
        ' desktop mode, and the screen is rotated or uses a vertical list or media layout. This is
        ' the complement of the desktop branch test further down.
        If FileExistsAt(SaveData.FilePath) = True And DesktopMode = False And (DisplayConfig.ScreenRotate > 0 Or DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) Then
            ' don't add most played list if the play database is not found or running in desktop mode.
            If Not SaveData.Sections Is Nothing Then
                If SaveData.Sections.Count > 4 Then ' only show most played games if there are at least 5 games in the database
                    ' most played games
                    Dim MostPlayedLast As Integer = -1
                    ' The buffer is oversized and is trimmed with ReDim Preserve once the real
                    ' count is known.
                    Dim MostPlayedKeys(50000) As String

                    For Each SectionHeader As String In SaveData.Sections
                        Dim LineENT As String = SectionHeader
                        ' Square brackets are removed so the header can be used as a section name
                        ' in SaveData lookups.
                        Dim EntrySection As String = Replace(Replace(LineENT, "[", ""), "]", "")
                        Dim StatsDescription As String = SaveData.GetString(EntrySection, "Description", "")

                        ' Sections without a Description are skipped, so entries that are not
                        ' games never reach the ranking.
                        If Not StatsDescription = "" Then
                            Dim TimesPlayedCount As Long = SaveData.GetLong(EntrySection, "TimesPlayed", 0)

                            If TimesPlayedCount > 0 Then ' don't include games that have not been played yet
                                MostPlayedLast += 1
                                ' At most 10001 entries are stored (indices 0 to 10000), which
                                ' keeps writes inside the MostPlayedKeys buffer.
                                If MostPlayedLast > 10000 Then Exit For
                                ' The count is zero-padded to 9 digits so that a plain string sort
                                ' matches numeric order. For example, 12 plays becomes
                                ' "000000012|-|" followed by the description. Games with equal
                                ' counts are ordered by description.
                                MostPlayedKeys(MostPlayedLast) = Microsoft.VisualBasic.Right("000000000000000000000" & TimesPlayedCount.ToString, 9) & "|-|" & StatsDescription
                            End If
                        End If
                    Next

                    ' At least five ranked entries are needed, because the loop below reads MostPlayedKeys(0)
                    ' to MostPlayedKeys(4) unconditionally.
                    If MostPlayedLast >= 4 Then
                        ' Trimming to the filled entries keeps the unused Nothing slots out of the
                        ' sort.
                        ReDim Preserve MostPlayedKeys(MostPlayedLast)
                        Array.Sort(MostPlayedKeys)
                        ' Sort is ascending, so reversing puts the highest play counts first. The
                        ' five names are then taken from the text after the "|-|" separator.
                        Array.Reverse(MostPlayedKeys)
                        InfoText &= "Most Played:" & vbNewLine & vbNewLine

                        For RankIndex = 0 To 4
                            InfoText &= Split(MostPlayedKeys(RankIndex), "|-|")(1) & vbNewLine
                        Next
                    End If
                End If
            End If
        End If

        ' game description/summary
        If Games(SelectedIndex).Rating > 0 Then
            ' A positive rating is shown out of 5.
            InfoText = Games(SelectedIndex).Description & vbNewLine & "Rated " & Games(SelectedIndex).Rating.ToString & "/5" & vbNewLine & vbNewLine & vbNewLine & InfoText
        Else
            ' A rating of -1 is shown as 0/5. Zero and any other negative value leave the rating
            ' line out, so only the description is shown.
            If Games(SelectedIndex).Rating = -1 Then
                InfoText = Games(SelectedIndex).Description & vbNewLine & "Rated " & (0).ToString & "/5" & vbNewLine & vbNewLine & vbNewLine & InfoText
            Else
                InfoText = Games(SelectedIndex).Description & vbNewLine & vbNewLine & vbNewLine & InfoText
            End If
        End If

        ' This is the desktop or horizontal, unrotated layout, the exact complement of the
        ' condition that adds the most-played list.
        If DesktopMode = True Or (DisplayConfig.ScreenRotate = 0 And Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True)) Then
            If PopupFont Is Nothing Then
                ' The font is 30 pixels at a display width of 1920 and scales linearly with it.
                ' For example, a width of 1280 gives 20 pixels.
                PopupFont = New Font("Consolas", Convert.ToInt32(30 * (DisplayConfig.DisplayWidth / 1920)), GraphicsUnit.Pixel)
            End If

            Using b As New SolidBrush(Color.White)
                ' The text box has a margin of 2.5% of the panel width on the left and top and is
                ' 95% of the width wide. Its height is the panel height minus 5% of the width, so
                ' text that does not fit is clipped by DrawString.
                g2.DrawString(InfoText, PopupFont, b, New RectangleF(CType(((PanelImage.Width) * 0.025), Integer), CType(((PanelImage.Width) * 0.025), Integer), CType(((PanelImage.Width) * 0.95), Integer), CType(PanelImage.Height, Integer) - CType(((PanelImage.Width) * 0.05), Integer)))
            End Using
        Else
            If PopupFont Is Nothing Then
                PopupFont = New Font("Consolas", Convert.ToInt32(30 * (DisplayConfig.DisplayWidth / 1920)), GraphicsUnit.Pixel)
            End If

            Using b As New SolidBrush(Color.White)
                g2.DrawString(InfoText, PopupFont, b, New RectangleF(CType(((PanelImage.Width) * 0.025), Integer), CType(((PanelImage.Width) * 0.025), Integer), CType(((PanelImage.Width) * 0.95), Integer), CType(PanelImage.Height, Integer) - CType(((PanelImage.Width) * 0.05), Integer)))
            End Using
        End If

        ' The panel is copied at the same 5% offset used for the backdrop, then disposed together
        ' with its Graphics.
        g.DrawImage(PanelImage, New Point(CType(((img.Width) * 0.05), Integer), CType(((img.Height) * 0.05), Integer)))
        PanelImage.Dispose()
        g2.Dispose()

        ' The previous popup texture is released before the new one replaces it.
        ReleaseImage(IMG_Popup)
        BackBuffer.ResetDefaults()

        ' convert bitmap to texture
        IMG_Popup = CreateTexture(img)

        ' release graphics/images
        img.Dispose()
        g.Dispose()
        ' PopupFont is always created in one of the two branches above, so it is disposed here on
        ' every successful run.
        If Not PopupFont Is Nothing Then
            PopupFont.Dispose()
            PopupFont = Nothing ' make sure no memory leaks. this is important!
        End If

        Return True

    End Function
    ''' <summary>
    ''' Returns False when the media file at MediaPaths(MediaIndex) cannot be loaded as a bitmap or
    ''' the texture cannot be created. In both cases nothing new is stored in IMG_Popup.
    ''' </summary>
    Private Function RenderGameImage() As Boolean

        Dim ArtImage As Bitmap
        Try
            ' Any exception here, such as a missing file or an unsupported format, makes the
            ' method return False before any drawing starts.
            ArtImage = New Bitmap(Games(SelectedIndex).MediaPaths(MediaIndex))
        Catch
            Return False
        End Try

        ' create new bitmap object for the popup image, then create graphics object to work with
        ' the image.
        Dim img As New Bitmap(DisplayConfig.ScreenWidth, DisplayConfig.ScreenHeight)
        Dim g As Graphics = Graphics.FromImage(img)

        ' shade whole image so the popup is more visible
        g.Clear(Color.FromArgb(120, 0, 0, 0))

        Using b As New SolidBrush(Color.FromArgb(190, 255, 255, 255))
            ' 1) take up more vertical screen space, less space on left and right. add border at edges of video resolution.
            If DisplayConfig.ScreenRotate > 0 Or DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True Then
                ' Art with a height-to-width ratio below 1.3 is fitted to the full screen width
                ' and centred vertically inside a 3-pixel frame. Taller art is stretched over the
                ' whole screen with no frame. For example, 800x600 art on a 1080x1920 screen has a
                ' ratio of 0.75 and a scale of 1.35, giving a height of 810 starting at y 555.
                If ArtImage.Height / ArtImage.Width < 1.3 Then
                    Dim ScaleWidth As Integer = img.Width
                    Dim ArtScale As Double = img.Width / ArtImage.Width
                    Dim ScaleHeight As Integer = Convert.ToInt32(ArtImage.Height * ArtScale)
                    Dim StartX As Integer = Convert.ToInt32(img.Width / 2 - ScaleWidth / 2)
                    Dim StartY As Integer = Convert.ToInt32(img.Height / 2 - ScaleHeight / 2)
                    ' The four fills draw the top, left, bottom and right 3-pixel strips. The side
                    ' strips are shortened by 6 pixels so they do not overlap the top and bottom
                    ' strips.
                    g.FillRectangle(b, New Rectangle(StartX, StartY, ScaleWidth, 3))
                    g.FillRectangle(b, New Rectangle(StartX, StartY + 3, 3, ScaleHeight - 6))
                    g.FillRectangle(b, New Rectangle(StartX, StartY + (ScaleHeight - 3), ScaleWidth, 3))
                    g.FillRectangle(b, New Rectangle(StartX + (ScaleWidth - 3), StartY + 3, 3, ScaleHeight - 6))
                    ' The art is then inset by 3 pixels on every side so it sits inside the frame
                    ' rather than covering it.
                    StartX = StartX + 3
                    StartY = StartY + 3
                    ScaleWidth = ScaleWidth - 6
                    ScaleHeight = ScaleHeight - 6
                    g.DrawImage(ArtImage, New Rectangle(StartX, StartY, ScaleWidth, ScaleHeight))
                Else
                    g.DrawImage(ArtImage, New Rectangle(0, 0, img.Width, img.Height))
                End If
            Else
                ' The art is fitted to the width first and, if the result would be taller than the
                ' screen, refitted to the height. For example, 600x800 art on a 1920x1080 screen
                ' scales to a height of 2560, so it is refitted at 1.35 to 810x1080 starting at x
                ' 555.
                Dim ScaleWidth As Integer = img.Width
                Dim ArtScale As Double = img.Width / ArtImage.Width
                Dim ScaleHeight As Integer = Convert.ToInt32(ArtImage.Height * ArtScale)
                If ScaleHeight > img.Height Then
                    ScaleHeight = img.Height
                    ArtScale = img.Height / ArtImage.Height
                    ScaleWidth = Convert.ToInt32(ArtImage.Width * ArtScale)
                End If
                Dim StartX As Integer = Convert.ToInt32(img.Width / 2 - ScaleWidth / 2)
                Dim StartY As Integer = Convert.ToInt32(img.Height / 2 - ScaleHeight / 2)
                g.FillRectangle(b, New Rectangle(StartX, StartY, ScaleWidth, 3))
                g.FillRectangle(b, New Rectangle(StartX, StartY + 3, 3, ScaleHeight - 6))
                g.FillRectangle(b, New Rectangle(StartX, StartY + (ScaleHeight - 3), ScaleWidth, 3))
                g.FillRectangle(b, New Rectangle(StartX + (ScaleWidth - 3), StartY + 3, 3, ScaleHeight - 6))
                StartX = StartX + 3
                StartY = StartY + 3
                ScaleWidth = ScaleWidth - 6
                ScaleHeight = ScaleHeight - 6
                g.DrawImage(ArtImage, New Rectangle(StartX, StartY, ScaleWidth, ScaleHeight))
            End If
        End Using


        ' If the release or texture creation throws, the bitmaps are disposed, IMG_Popup is
        ' released again and the method returns False.
        Try
            ReleaseImage(IMG_Popup)
            IMG_Popup = CreateTexture(img)
        Catch ' image already was picked up or whatever, don't worry about it
            g.Dispose()
            img.Dispose()
            ArtImage.Dispose()
            ReleaseImage(IMG_Popup)
            Return False
        End Try

        ' release graphics/images
        g.Dispose()
        img.Dispose()
        ArtImage.Dispose()

        Return True

    End Function
    ''' <summary>
    ''' Disposes the worker objects first, so no new work is started while textures are being
    ''' released. It then waits for LoadThread before releasing image fields that the loader may
    ''' still use.
    ''' </summary>
    Private Sub ReleaseResources()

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
        Dim WaitUnloadLoops As Integer = 0
        If LoadThread IsNot Nothing Then
            ' Each pass sleeps 5 ms, and the loop gives up once the pass count times 5 exceeds
            ' 5000. That is 1001 passes, about five seconds, after which the release continues
            ' even if the thread is still alive.
            Do While LoadThread.IsAlive
                Threading.Thread.Sleep(5)
                WaitUnloadLoops += 1
                If WaitUnloadLoops * 5 > 5000 Then ' prevent deadlock, only wait up to 5 seconds
                    Exit Do
                End If
            Loop
        End If
        ReleaseImage(MusicImage)
        ReleaseImage(LauncherImage)
        ReleaseImage(PowerImage)
        ReleaseImage(SplashImage)
        ' Every slot from 0 to the upper bound is released, so both arrays must already exist when
        ' this runs.
        Dim Max1 As Integer = UBound(StillSlots)
        For SlotIndex As Integer = 0 To Max1
            ReleaseImage(StillSlots(SlotIndex))
        Next
        Dim Max2 As Integer = UBound(VideoFrameSlots)
        For SlotIndex As Integer = 0 To Max2
            ReleaseImage(VideoFrameSlots(SlotIndex))
        Next
        ' The game-ended state is reset together with its image.
        GameEndedState = 0
        ReleaseImage(GameEndedImage)
        ReleaseImage(JoyLabel)
        ReleaseImage(JoyLabel2)
        ReleaseImage(JoyLabelBack)
        ReleaseImage(JoyLabelBack2)
        ReleaseImage(JoyLabelBack3)
        ReleaseImage(NotesImage)
        ReleaseImage(SplashImage)
        ReleaseImage(DmdImage)
        ReleaseImage(IMG_Popup)
        ReleaseImage(LauncherImage)
        ReleaseImage(DmdPicture)
        ReleaseImage(PowerImage)
        ReleaseImage(MusicImage)
        ReleaseImage(TableImage)
        ReleaseImage(PlayfieldImage)
        ReleaseImage(InstructionsImage)
        ReleaseImage(OverlayImage)
        ReleaseImage(JoyLabelBackRed)
        ReleaseImage(JoyLabelBackYellow)
        ReleaseImage(TurnImage)
        ReleaseImage(UnderlayImage)
        ReleaseImage(VideoFrameSlots(0))
        ReleaseImage(VideoFrameSlots(1))
        ReleaseImage(VideoFrameSlots(2))

        ' Each game's thumbnail texture is released. Games must be allocated, since UBound is
        ' called on it without a check.
        Dim Max3 As Integer = UBound(Games)
        For GameIndex As Integer = 0 To Max3
            ReleaseImage(Games(GameIndex).Thumbnail)
        Next

        ' EffectImages may be Nothing, so it is checked before UBound is called.
        If EffectImages IsNot Nothing Then
            Dim Max4 As Integer = UBound(EffectImages)
            For SlotIndex As Integer = 0 To Max4
                ReleaseImage(EffectImages(SlotIndex))
            Next
        End If

        ReleaseImage(TurnImage)

    End Sub
    ''' <summary>
    ''' With rebuildPaths True, it resolves the underlay and overlay file of every system into
    ''' SystemsDB and always returns False. With False, it loads the layers for the selected game's
    ''' system and returns True only if at least one layer was newly created.
    ''' </summary>
    Private Function RefreshBackgroundMedia(rebuildPaths As Boolean) As Boolean

        Dim ReturnValue As Boolean = False

        If rebuildPaths = True Then

            ' Clearing the trackers forces the next quick call to reload both layers even if the
            ' system has not changed.
            CurrentDatabase = ""
            CurrentUnderlay = ""
            CurrentOverlay = ""

            Dim UnderlayFolder As String = AppPaths.ProgramDirectory & "\Media\System Underlays\"
            Dim OverlayFolder As String = AppPaths.ProgramDirectory & "\Media\System Overlays\"

            ' Desktop mode, or a horizontal and unrotated layout, uses the Desktop folder
            ' variants. The same test picks the horizontal defaults in the quick-load branch.
            If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then
                UnderlayFolder = AppPaths.ProgramDirectory & "\Media\System Underlays Desktop\"
                OverlayFolder = AppPaths.ProgramDirectory & "\Media\System Overlays Desktop\"
            End If

            For EntryIndex = 0 To UBound(SystemsDB)
                SystemsDB(EntryIndex).systemunderlay = ""
                SystemsDB(EntryIndex).systemoverlay = ""
                ' handle loading background underlay image
                If FileExistsAt(UnderlayFolder & SystemsDB(EntryIndex).systemname & ".gif") = True Then
                    SystemsDB(EntryIndex).systemunderlay = UnderlayFolder & SystemsDB(EntryIndex).systemname & ".gif"
                Else
                    If FileExistsAt(UnderlayFolder & SystemsDB(EntryIndex).systemname & ".apng") = True Then
                        SystemsDB(EntryIndex).systemunderlay = UnderlayFolder & SystemsDB(EntryIndex).systemname & ".apng"
                    Else
                        If FileExistsAt(UnderlayFolder & SystemsDB(EntryIndex).systemname & ".png") = True Then
                            SystemsDB(EntryIndex).systemunderlay = UnderlayFolder & SystemsDB(EntryIndex).systemname & ".png"
                        End If
                    End If
                End If

                ' handle loading background overlay image
                If FileExistsAt(OverlayFolder & SystemsDB(EntryIndex).systemname & ".gif") = True Then
                    SystemsDB(EntryIndex).systemoverlay = OverlayFolder & SystemsDB(EntryIndex).systemname & ".gif"
                Else
                    If FileExistsAt(OverlayFolder & SystemsDB(EntryIndex).systemname & ".apng") = True Then
                        SystemsDB(EntryIndex).systemoverlay = OverlayFolder & SystemsDB(EntryIndex).systemname & ".apng"
                    Else
                        If FileExistsAt(OverlayFolder & SystemsDB(EntryIndex).systemname & ".png") = True Then
                            SystemsDB(EntryIndex).systemoverlay = OverlayFolder & SystemsDB(EntryIndex).systemname & ".png"
                        End If
                    End If
                End If
            Next

            Return False

        Else ' quick loading an image
            Dim SystemKey As String

            ' An out-of-range SelectedIndex, including -1 when nothing is selected, returns False
            ' without touching any state.
            If SelectedIndex < 0 Or SelectedIndex > UBound(Games) Then
                Return False ' no valid game selected
            End If

            SystemKey = StringHelper2.ToLowerCase(Games(SelectedIndex).SystemSection)

            ' CurrentDatabase holds the lower-cased section of the last system handled, so
            ' selecting another game of the same system does nothing.
            If SystemKey = CurrentDatabase Then
                Return False ' already showing that music or image, we are done and don't need to reload anything
            End If

            Dim MatchedDatabaseIndex As Integer = -1
            For EntryIndex = 0 To UBound(SystemsDB)
                ' The comparison is exact against the lower-cased key, so a system matches only if
                ' its systemsectionname is stored in lower case. If several entries match, the
                ' last one is used.
                If SystemsDB(EntryIndex).systemsectionname = SystemKey Then
                    MatchedDatabaseIndex = EntryIndex
                End If
            Next

            ' Handle loading filler images, overlay + underlay
            CurrentDatabase = SystemKey

            If MatchedDatabaseIndex < 0 Then
                Return False
            End If

            ' The default paths are resolved only once, on first use. If neither .gif nor .apng
            ' exists the .png path is kept without checking it, and the one-time existence check
            ' below decides whether anything is loaded.
            If OVERLAY_DEFAULT = "" Then ' Handle loading filler images, overlays + underlays
                If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Overlay.gif") = True Then
                    OVERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Overlay.gif"
                Else
                    If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Overlay.apng") = True Then
                        OVERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Overlay.apng"
                    Else
                        OVERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Overlay.png"
                    End If
                End If
            End If

            If UNDERLAY_DEFAULT = "" Then
                If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Underlay.gif") = True Then
                    UNDERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Underlay.gif"
                Else
                    If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Underlay.apng") = True Then
                        UNDERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Underlay.apng"
                    Else
                        UNDERLAY_DEFAULT = AppPaths.ProgramDirectory & "\Media\Images\Underlay.png"
                    End If
                End If
            End If

            ' The horizontal defaults are resolved only in the desktop or horizontal layout, the
            ' only case in which they are used.
            If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then
                If OVERLAY_DEFAULT_HORIZ = "" Then
                    If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Overlay_Horiz.gif") = True Then
                        OVERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Overlay_Horiz.gif"
                    Else
                        If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Overlay_Horiz.apng") = True Then
                            OVERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Overlay_Horiz.apng"
                        Else
                            OVERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Overlay_Horiz.png"
                        End If
                    End If
                End If
                If UNDERLAY_DEFAULT_HORIZ = "" Then
                    If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Underlay_Horiz.gif") = True Then
                        UNDERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Underlay_Horiz.gif"
                    Else
                        If FileExistsAt(AppPaths.ProgramDirectory & "\Media\Images\Underlay_Horiz.apng") = True Then
                            UNDERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Underlay_Horiz.apng"
                        Else
                            UNDERLAY_DEFAULT_HORIZ = AppPaths.ProgramDirectory & "\Media\Images\Underlay_Horiz.png"
                        End If
                    End If
                End If
            End If

            If SystemsDB(MatchedDatabaseIndex).systemunderlay = "" Then
                Dim UnderlayToLoad As String = UNDERLAY_DEFAULT
                ' With no system-specific underlay, the horizontal default replaces the standard
                ' one under the same layout test used for the folders.
                If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then UnderlayToLoad = UNDERLAY_DEFAULT_HORIZ
                ' The underlay goes into UnderlayImage and is tracked by
                ' CurrentUnderlay. Matching the cached path skips the reload.
                If Not CurrentUnderlay = UnderlayToLoad Then
                    ReleaseImage(UnderlayImage)
                    CurrentUnderlay = UnderlayToLoad
                    ' File existence is checked only once, for the first default underlay path
                    ' seen. Every later default underlay, including a switch between the vertical
                    ' and horizontal defaults, reuses that cached result in UnderlayExists.
                    If UnderlayChecked = False Then
                        UnderlayChecked = True
                        If FileExistsAt(UnderlayToLoad) = True Then UnderlayExists = True
                    End If
                    If UnderlayExists = True Then
                        UnderlayFrame = 0
                        ' Loading restarts the animation at frame 0 and marks the call as having
                        ' changed a layer.
                        UnderlayImage = New AnimatedLayer(UnderlayToLoad, Device)
                        ReturnValue = True
                    End If
                End If
            Else
                ' A system-specific underlay skips the existence check, since its path was only
                ' stored after FileExistsAt found the file.
                If Not CurrentUnderlay = SystemsDB(MatchedDatabaseIndex).systemunderlay Then
                    UnderlayFrame = 0
                    CurrentUnderlay = SystemsDB(MatchedDatabaseIndex).systemunderlay
                    ReleaseImage(UnderlayImage)
                    UnderlayImage = New AnimatedLayer(SystemsDB(MatchedDatabaseIndex).systemunderlay, Device)
                    ReturnValue = True
                End If
            End If

            If SystemsDB(MatchedDatabaseIndex).systemoverlay = "" Then
                Dim OverlayToLoad As String = OVERLAY_DEFAULT
                ' The overlay follows the same default and horizontal-default rules as the
                ' underlay.
                If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then OverlayToLoad = OVERLAY_DEFAULT_HORIZ
                ' The overlay goes into OverlayImage and is tracked by
                ' CurrentOverlay.
                If Not CurrentOverlay = OverlayToLoad Then
                    CurrentOverlay = OverlayToLoad
                    ReleaseImage(OverlayImage)
                    ' The same one-time existence check as for the underlay, cached in OverlayExists.
                    If OverlayChecked = False Then
                        OverlayChecked = True
                        If FileExistsAt(OverlayToLoad) = True Then OverlayExists = True
                    End If
                    If OverlayExists = True Then
                        OverlayFrame = 0
                        OverlayImage = New AnimatedLayer(OverlayToLoad, Device)
                        ReturnValue = True
                    End If
                End If
            Else
                ' As with the underlay, the animation restarts at frame 0 and the old layer is
                ' released before the new one is assigned.
                If Not CurrentOverlay = SystemsDB(MatchedDatabaseIndex).systemoverlay Then
                    OverlayFrame = 0
                    CurrentOverlay = SystemsDB(MatchedDatabaseIndex).systemoverlay
                    ReleaseImage(OverlayImage)
                    OverlayImage = New AnimatedLayer(SystemsDB(MatchedDatabaseIndex).systemoverlay, Device)
                    ReturnValue = True
                End If
            End If

            ' True means at least one of the two layers was replaced during this call.
            Return ReturnValue

        End If

    End Function

End Class
