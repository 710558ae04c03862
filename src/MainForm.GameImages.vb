Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Builds the full-screen info popup texture in IMG_Popup: the description, rating, high score
    ''' summary, play stats and most played list. It always returns True.
    ''' </summary>
    Private Function RenderGameInfoImage() As Boolean

        Dim EmuTypeSpecialOverride As Boolean = False
        Dim EmuTypeSpecialOverride2 As Boolean = False
        If ConfigStore.GetInt(Games(CurrentSystem).SystemSection, "SystemType", 0) = 1 Then EmuTypeSpecialOverride = True ' override specifically for Visual Pinball and Future Pinball
        If ConfigStore.GetInt(Games(CurrentSystem).SystemSection, "SystemType", 0) = 2 Then EmuTypeSpecialOverride2 = True ' override specifically for Pinball X games

        Dim OV As Font = Nothing

        ' create new bitmap object for the popup image, then create graphics object to work with
        ' the image.
        Dim img As New Bitmap(DisplayConfig.ScreenWidth, DisplayConfig.ScreenHeight)
        Dim g As Graphics = Graphics.FromImage(img)

        ' shade whole image so the popup is more visible
        g.Clear(Color.FromArgb(130, 0, 0, 0))

        Using b As New SolidBrush(Color.FromArgb(210, 230, 230, 230))
            g.FillRectangle(b, New Rectangle(CType(((img.Width) * 0.05), Integer) - 4, CType(((img.Height) * 0.05), Integer) - 4, CType(((img.Width) * 0.9), Integer) + 8, CType(((img.Height) * 0.9), Integer) + 8))
        End Using

        Dim Bmap2 As New Bitmap(CType(((img.Width) * 0.9), Integer), CType(((img.Height) * 0.9), Integer))
        Dim g2 As Graphics = Graphics.FromImage(Bmap2)
        g2.Clear(Color.FromArgb(200, 25, 25, 25))

        ' Add game summary text file to description, if found.
        Dim OV2 As String = ""
        Dim FLST As String

        ' The high score summary is read for Visual Pinball and Future Pinball system names, or
        ' for SystemType 1 or 2.
        If (StringHelper2.GetWOE(Games(CurrentSystem).SystemSection) = "visualpinball" OrElse StringHelper2.GetWOE(Games(CurrentSystem).SystemSection) = "futurepinball" OrElse EmuTypeSpecialOverride = True) = True OrElse EmuTypeSpecialOverride2 = True Then
            FLST = ""

            ' SystemType 2 reads from the Future Pinball folder unless the system name is
            ' visualpinball.
            If StringHelper2.GetWOE(Games(CurrentSystem).SystemSection) = "visualpinball" OrElse EmuTypeSpecialOverride = True Then
                FLST = AppPaths.aePath & "\High Scores\Visual Pinball"
            Else
                FLST = AppPaths.aePath & "\High Scores\Future Pinball"
            End If

            ' The file name is the trimmed ROM name plus ".txt".
            FLST &= "\" & AppPaths.TrimSpecial(Games(CurrentSystem).Rom) & ".txt"

            Try
                If File_Exists(FLST) = True Then
                    Dim FSReader As System.IO.StreamReader = File_OpenText(FLST)
                    Dim FSContents As String = FSReader.ReadToEnd()
                    FSReader.Close()

                    ' remove trailing line breaks.
                    If Len(FSContents) > 3 Then
                        ' Trailing CRLF pairs are stripped only while more than 3 characters
                        ' remain. For example, "ABC" followed by two CRLFs becomes "ABC", but a
                        ' file of 3 characters or fewer is left untouched.
                        Do While Len(FSContents) > 3 And Microsoft.VisualBasic.Right(FSContents, 2) = vbNewLine
                            FSContents = Mid(FSContents, 1, Len(FSContents) - 2)
                        Loop
                    End If
                    OV2 &= FSContents & vbNewLine & vbNewLine & vbNewLine
                End If
            Catch
                ' failed to get summary file contents, just skip adding it
            End Try
        End If

        Dim ST As String = Games(CurrentSystem).SystemSection
        If StringHelper2.GetWOE(ST) = StringHelper2.GetWOE("Pinball FX2") Then ST = "PinballFX2"
        If StringHelper2.GetWOE(ST) = StringHelper2.GetWOE("Pinball FX3") Then ST = "PinballFX3"
        If StringHelper2.GetWOE(ST) = StringHelper2.GetWOE("Pinball Arcade") Then ST = "PinballArcade"
        ' This builds the stats key from the system and ROM with spaces replaced by underscores,
        ' before DBCHR is applied. The three named systems are first collapsed without spaces, so
        ' "Pinball FX3" with ROM "a b" becomes "PinballFX3_a_b".
        Dim UN As String = AppPaths.DBCHR(Replace(ST & "_" & Games(CurrentSystem).Rom, " ", "_"))

        ' Play statistics are shown only when LastPlayed is set. A game with TimesPlayed but no
        ' LastPlayed shows none of them.
        If Not SaveData.GetString(UN, "LastPlayed", "") = "" Then
            Dim DT As DateTime
            Try
                If DateTime.TryParse(SaveData.GetString(UN, "LastPlayed", ""), DT) = True Then
                    OV2 &= "Last Played: " & DT.ToLongDateString & vbNewLine
                End If
            Catch
                ' just dont add that part if something goes wrong
            End Try

            OV2 &= "Times Played: " & SaveData.GetString(UN, "TimesPlayed", "") & vbNewLine

            ' The whole "Played For" line is skipped for 61 seconds or less.
            If SaveData.GetLong(UN, "SecondsPlayed", 0) > 61 Then
                Dim TP As Long = SaveData.GetLong(UN, "SecondsPlayed", 0)
                Dim Fix As New DateTime(2000, 1, 1)
                ' Play time is added as seconds to 1 Jan 2000, and the calendar fields are then
                ' read back as a duration. Month and day start at 1, so one is subtracted from
                ' each. For example, 90061 s gives 2 Jan 01:01:01, shown as "1 day, 1 hour, 1
                ' minute". Leftover seconds are never shown.
                Dim NewDT As DateTime = DateAdd(DateInterval.Second, TP, Fix)
                Dim MsgStr As String = ""


                If NewDT.Month > 1 Then
                    If NewDT.Month = 2 Then MsgStr &= "1 month, " Else MsgStr &= (NewDT.Month - 1).ToString & " months, "
                    ' Months are stepped back to January before days are read. That way the day
                    ' count comes only from what is left over.
                    NewDT = DateAdd(DateInterval.Month, 1 - NewDT.Month, NewDT)
                End If

                If NewDT.Day > 1 Then
                    If NewDT.Day = 2 Then MsgStr &= "1 day, " Else MsgStr &= (NewDT.Day - 1).ToString & " days, "
                    NewDT = DateAdd(DateInterval.Day, 1 - NewDT.Day, NewDT)
                End If

                If NewDT.Hour > 0 Then
                    If NewDT.Hour = 1 Then MsgStr &= "1 hour, " Else MsgStr &= NewDT.Hour.ToString & " hours, "
                    NewDT = DateAdd(DateInterval.Hour, 0 - NewDT.Hour, NewDT)
                End If

                If NewDT.Minute > 0 Then
                    If NewDT.Minute = 1 Then MsgStr &= "1 minute, " Else MsgStr &= NewDT.Minute.ToString & " minutes, "
                End If

                If Not MsgStr = "" Then
                    ' This drops the trailing ", " left by the last unit added.
                    MsgStr = Mid(MsgStr, 1, Len(MsgStr) - 2)
                    OV2 &= "Played For: " & MsgStr & vbNewLine
                End If

            End If
            OV2 &= vbNewLine & vbNewLine
        End If

        ' The placeholder is used only when neither the summary file nor the stats added any text.
        If OV2 = "" Then OV2 = "This game has not been played." & vbNewLine & vbNewLine & vbNewLine

        ' The most played list is shown only in vertical or list layouts, outside desktop mode.
        If File_Exists(SaveData.FilePath) = True And DesktopMode = False And (DisplayConfig.ScreenRotate > 0 Or DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) Then
            ' don't add most played list if the play database is not found or running in desktop mode.
            If Not SaveData.Sections Is Nothing Then
                If SaveData.Sections.Count > 4 Then ' only show most played games if there are at least 5 games in the database
                    ' most played games
                    Dim MPC As Integer = -1
                    Dim MPL(50000) As String

                    For Each DBLine As String In SaveData.Sections
                        Dim LineENT As String = DBLine
                        Dim LineIteM As String = Replace(Replace(LineENT, "[", ""), "]", "")
                        Dim LP As String = SaveData.GetString(LineIteM, "Description", "")

                        If Not LP = "" Then
                            Dim TP As Long = SaveData.GetLong(LineIteM, "TimesPlayed", 0)

                            If TP > 0 Then ' don't include games that have not been played yet
                                MPC += 1
                                ' At most 10001 entries are stored (indices 0 to 10000), which
                                ' keeps writes inside the MPL buffer.
                                If MPC > 10000 Then Exit For
                                MPL(MPC) = Microsoft.VisualBasic.Right("000000000000000000000" & TP.ToString, 9) & "|-|" & LP
                            End If
                        End If
                    Next

                    ' At least five ranked entries are needed, because the loop below reads MPL(0)
                    ' to MPL(4) unconditionally.
                    If MPC >= 4 Then
                        ' The array is shrunk to the filled slots so that the empty entries of the
                        ' 50001-slot buffer are not sorted.
                        ReDim Preserve MPL(MPC)
                        Array.Sort(MPL)
                        ' Descending order, so the highest counts come first. Ties are ordered by
                        ' description, reversed.
                        Array.Reverse(MPL)
                        OV2 &= "Most Played:" & vbNewLine & vbNewLine

                        For QZ = 0 To 4
                            OV2 &= Split(MPL(QZ), "|-|")(1) & vbNewLine
                        Next
                    End If
                End If
            End If
        End If

        ' game description/summary
        If Games(CurrentSystem).Rating > 0 Then
            ' The description always goes first. A rating of -1 is shown as 0/5, and 0 or other
            ' non-positive values show no rating line.
            OV2 = Games(CurrentSystem).Description & vbNewLine & "Rated " & Games(CurrentSystem).Rating.ToString & "/5" & vbNewLine & vbNewLine & vbNewLine & OV2
        Else
            If Games(CurrentSystem).Rating = -1 Then
                OV2 = Games(CurrentSystem).Description & vbNewLine & "Rated " & (0).ToString & "/5" & vbNewLine & vbNewLine & vbNewLine & OV2
            Else
                OV2 = Games(CurrentSystem).Description & vbNewLine & vbNewLine & vbNewLine & OV2
            End If
        End If

        If DesktopMode = True Or (DisplayConfig.ScreenRotate = 0 And Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True)) Then
            If OV Is Nothing Then
                ' The font is 30 px at a display width of 1920 and scales with it, so a width of
                ' 1280 gives 20 px.
                OV = New Font("Consolas", Convert.ToInt32(30 * (DisplayConfig.DisplayWidth / 1920)), GraphicsUnit.Pixel)
            End If

            Using b As New SolidBrush(Color.White)
                ' The inset is 2.5% of the panel width on both axes. The available height is
                ' reduced by 5% of the width.
                g2.DrawString(OV2, OV, b, New RectangleF(CType(((Bmap2.Width) * 0.025), Integer), CType(((Bmap2.Width) * 0.025), Integer), CType(((Bmap2.Width) * 0.95), Integer), CType(Bmap2.Height, Integer) - CType(((Bmap2.Width) * 0.05), Integer)))
            End Using
        Else
            If OV Is Nothing Then
                OV = New Font("Consolas", Convert.ToInt32(30 * (DisplayConfig.DisplayWidth / 1920)), GraphicsUnit.Pixel)
            End If

            Using b As New SolidBrush(Color.White)
                g2.DrawString(OV2, OV, b, New RectangleF(CType(((Bmap2.Width) * 0.025), Integer), CType(((Bmap2.Width) * 0.025), Integer), CType(((Bmap2.Width) * 0.95), Integer), CType(Bmap2.Height, Integer) - CType(((Bmap2.Width) * 0.05), Integer)))
            End Using
        End If

        g.DrawImage(Bmap2, New Point(CType(((img.Width) * 0.05), Integer), CType(((img.Height) * 0.05), Integer)))
        Bmap2.Dispose()
        g2.Dispose()

        ' The previous popup texture is released before it is replaced, so it is not left
        ' orphaned.
        ReleaseImage(IMG_Popup)
        BackBuffer.ResetDefaults()

        ' convert bitmap to texture
        IMG_Popup = Image_Convert(img)

        ' release graphics/images
        img.Dispose()
        g.Dispose()
        If Not OV Is Nothing Then
            OV.Dispose()
            OV = Nothing ' make sure no memory leaks. this is important!
        End If

        Return True

    End Function
    ''' <summary>
    ''' Shows the game's custom art full screen in IMG_Popup. It returns False if the art cannot be
    ''' loaded or converted.
    ''' </summary>
    Private Function RenderGameImage() As Boolean

        Dim TE As Bitmap
        Try
            TE = New Bitmap(Games(CurrentSystem).MediaPaths(TypeAddition))
        Catch
            ' If the art fails to load, this returns before anything is drawn, so the existing
            ' popup texture is left as it is.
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
                ' For wide art (height under 1.3 times width), the image is fitted to the screen
                ' width with a 3 px frame. Taller art is stretched to the full screen regardless
                ' of its aspect ratio. For example, 1600x1200 art on a 1080x1920 screen is scaled
                ' by 0.675 to a height of 810, starting at Y 555.
                If TE.Height / TE.Width < 1.3 Then
                    Dim ScaleWidth As Integer = img.Width
                    Dim TS As Double = img.Width / TE.Width
                    Dim ScaleHeight As Integer = Convert.ToInt32(TE.Height * TS)
                    Dim StartX As Integer = Convert.ToInt32(img.Width / 2 - ScaleWidth / 2)
                    Dim StartY As Integer = Convert.ToInt32(img.Height / 2 - ScaleHeight / 2)
                    g.FillRectangle(b, New Rectangle(StartX, StartY, ScaleWidth, 3))
                    g.FillRectangle(b, New Rectangle(StartX, StartY + 3, 3, ScaleHeight - 6))
                    g.FillRectangle(b, New Rectangle(StartX, StartY + (ScaleHeight - 3), ScaleWidth, 3))
                    g.FillRectangle(b, New Rectangle(StartX + (ScaleWidth - 3), StartY + 3, 3, ScaleHeight - 6))
                    ' The image is inset 3 px on each side so that it does not cover the frame
                    ' strips.
                    StartX = StartX + 3
                    StartY = StartY + 3
                    ScaleWidth = ScaleWidth - 6
                    ScaleHeight = ScaleHeight - 6
                    g.DrawImage(TE, New Rectangle(StartX, StartY, ScaleWidth, ScaleHeight))
                Else
                    g.DrawImage(TE, New Rectangle(0, 0, img.Width, img.Height))
                End If
            Else
                Dim ScaleWidth As Integer = img.Width
                Dim TS As Double = img.Width / TE.Width
                Dim ScaleHeight As Integer = Convert.ToInt32(TE.Height * TS)
                ' If fitting to the width makes the art too tall, it is fitted to the height
                ' instead. For example, 1000x1000 art on a 1920x1080 screen becomes 1080x1080,
                ' starting at X 420.
                If ScaleHeight > img.Height Then
                    ScaleHeight = img.Height
                    TS = img.Height / TE.Height
                    ScaleWidth = Convert.ToInt32(TE.Width * TS)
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
                g.DrawImage(TE, New Rectangle(StartX, StartY, ScaleWidth, ScaleHeight))
            End If
        End Using


        Try
            ReleaseImage(IMG_Popup)
            IMG_Popup = Image_Convert(img)
        Catch ' image already was picked up or whatever, don't worry about it
            ' On conversion failure, everything is disposed and the popup is released before
            ' returning False.
            g.Dispose()
            img.Dispose()
            TE.Dispose()
            ReleaseImage(IMG_Popup)
            Return False
        End Try

        ' release graphics/images
        g.Dispose()
        img.Dispose()
        TE.Dispose()

        Return True

    End Function
    ''' <summary>
    ''' Disposes the three video players, waits for the render thread, then releases every loaded
    ''' texture.
    ''' </summary>
    Private Sub ReleaseResources()

        If VideoMan IsNot Nothing Then
            VideoMan.Dispose()
            VideoMan = Nothing
        End If
        If VideoMan2 IsNot Nothing Then
            VideoMan2.Dispose()
            VideoMan2 = Nothing
        End If
        If VideoMan3 IsNot Nothing Then
            VideoMan3.Dispose()
            VideoMan3 = Nothing
        End If
        Dim WaitUnloadLoops As Integer = 0
        If dxTHREADPROC IsNot Nothing Then
            Do While dxTHREADPROC.IsAlive
                Threading.Thread.Sleep(5)
                WaitUnloadLoops += 1
                ' The wait ends after about 1000 polls of 5 ms, roughly 5 seconds, even if the
                ' thread is still alive.
                If WaitUnloadLoops * 5 > 5000 Then ' prevent deadlock, only wait up to 5 seconds
                    Exit Do
                End If
            Loop
        End If
        ReleaseImage(PLImage)
        ReleaseImage(TEXTURE_BACKGROUND)
        ReleaseImage(TEXTURE_BACKGROUND_Horiz)
        ReleaseImage(BACKGROUND_IMAGE)
        Dim Max1 As Integer = UBound(BitmapsImages_DATA)
        For QQ As Integer = 0 To Max1
            ReleaseImage(BitmapsImages_DATA(QQ))
        Next
        Dim Max2 As Integer = UBound(LastPlayedImages_DATA)
        For QQ As Integer = 0 To Max2
            ReleaseImage(LastPlayedImages_DATA(QQ))
        Next
        ' The count is reset so that nothing treats the released slots as loaded.
        LastPlayedImages_DATA_COUNT = 0
        ReleaseImage(OVERLAY_IMAGE)
        ReleaseImage(STATIC_SELECTEDART)
        ReleaseImage(STATIC_TEXTART)
        ReleaseImage(VIDEO_SELECTED)
        ReleaseImage(VIDEO_UI)
        ReleaseImage(VIDEO_SELECTED_SUPPORT)
        ReleaseImage(LOADED_MARQUEE)
        ReleaseImage(BACKGROUND_IMAGE)
        ReleaseImage(AUX_IMAGE_1)
        ReleaseImage(IMG_Popup)
        ReleaseImage(TEXTURE_BACKGROUND)
        ReleaseImage(AUX_IMAGE_2)
        ReleaseImage(TEXTURE_BACKGROUND_Horiz)
        ReleaseImage(PLImage)
        ReleaseImage(AUX_IMAGE_3)
        ReleaseImage(AUX_IMAGE_4)
        ReleaseImage(AUX_IMAGE_5)
        ReleaseImage(MUSIC_BACKGROUND_Horiz)
        ReleaseImage(AUX_IMAGE_6)
        ReleaseImage(AUX_IMAGE_7)
        ReleaseImage(LOADED_NvramEXE)
        ReleaseImage(MUSIC_BACKGROUND)
        ReleaseImage(LastPlayedImages_DATA(0))
        ReleaseImage(LastPlayedImages_DATA(1))
        ReleaseImage(LastPlayedImages_DATA(2))

        Dim Max3 As Integer = UBound(Games)
        For QQ As Integer = 0 To Max3
            ReleaseImage(Games(QQ).Thumbnail)
        Next

        ' Only this array is checked for Nothing before UBound is called.
        If EmulatorRunning IsNot Nothing Then
            Dim Max4 As Integer = UBound(EmulatorRunning)
            For QQ As Integer = 0 To Max4
                ReleaseImage(EmulatorRunning(QQ))
            Next
        End If

        ReleaseImage(LOADED_NvramEXE)

    End Sub
    ''' <summary>
    ''' With InstantReload set, this clears the layer caches, rebuilds the per-system underlay and
    ''' overlay paths, and returns False. Otherwise it loads the current system's layers and returns
    ''' True only if at least one new layer was created.
    ''' </summary>
    Private Function RefreshBackgroundMedia(BGLM_InstantReload As Boolean) As Boolean

        Dim ReturnValue As Boolean = False

        If BGLM_InstantReload = True Then

            ' Clearing these caches forces the next quick call to reload both layers.
            TEXTURE_BACKGROUND_LOADED = ""
            TEXTURE_BACKGROUND_LOADED_VERTICAL = ""
            TEXTURE_BACKGROUND_LOADED_HORIZ = ""

            Dim SRC As String = AppPaths.aePath & "\Media\System Underlays\"
            Dim SRC2 As String = AppPaths.aePath & "\Media\System Overlays\"

            If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then
                SRC = AppPaths.aePath & "\Media\System Underlays Desktop\"
                SRC2 = AppPaths.aePath & "\Media\System Overlays Desktop\"
            End If

            ' For each system the lookup order is gif, then apng, then png. If none exists, the
            ' path stays empty and the defaults are used instead.
            For QZ = 0 To UBound(SystemsDB)
                SystemsDB(QZ).systemunderlay = ""
                SystemsDB(QZ).systemoverlay = ""
                ' handle loading background underlay image
                If File_Exists(SRC & SystemsDB(QZ).systemname & ".gif") = True Then
                    SystemsDB(QZ).systemunderlay = SRC & SystemsDB(QZ).systemname & ".gif"
                Else
                    If File_Exists(SRC & SystemsDB(QZ).systemname & ".apng") = True Then
                        SystemsDB(QZ).systemunderlay = SRC & SystemsDB(QZ).systemname & ".apng"
                    Else
                        If File_Exists(SRC & SystemsDB(QZ).systemname & ".png") = True Then
                            SystemsDB(QZ).systemunderlay = SRC & SystemsDB(QZ).systemname & ".png"
                        End If
                    End If
                End If

                ' handle loading background overlay image
                If File_Exists(SRC2 & SystemsDB(QZ).systemname & ".gif") = True Then
                    SystemsDB(QZ).systemoverlay = SRC2 & SystemsDB(QZ).systemname & ".gif"
                Else
                    If File_Exists(SRC2 & SystemsDB(QZ).systemname & ".apng") = True Then
                        SystemsDB(QZ).systemoverlay = SRC2 & SystemsDB(QZ).systemname & ".apng"
                    Else
                        If File_Exists(SRC2 & SystemsDB(QZ).systemname & ".png") = True Then
                            SystemsDB(QZ).systemoverlay = SRC2 & SystemsDB(QZ).systemname & ".png"
                        End If
                    End If
                End If
            Next

            Return False

        Else ' quick loading an image
            Dim SB_SB As String

            If CurrentSystem < 0 Or CurrentSystem > UBound(Games) Then
                Return False ' no valid game selected
            End If

            SB_SB = StringHelper2.GetWOE(Games(CurrentSystem).SystemSection)

            If SB_SB = TEXTURE_BACKGROUND_LOADED Then
                Return False ' already showing that music or image, we are done and don't need to reload anything
            End If

            Dim GetPlatformIndexID As Integer = -1
            ' There is no early exit, so if several SystemsDB entries match, the last one wins.
            For QZ = 0 To UBound(SystemsDB)
                If SystemsDB(QZ).sysdescription = SB_SB Then
                    GetPlatformIndexID = QZ
                End If
            Next

            ' Handle loading filler images, overlay + underlay
            TEXTURE_BACKGROUND_LOADED = SB_SB

            If GetPlatformIndexID < 0 Then
                Return False
            End If

            ' Defaults are resolved only once. If no gif or apng is found, the png path is stored
            ' even when that file does not exist.
            If OVERLAY_DEFAULT = "" Then ' Handle loading filler images, overlays + underlays
                If File_Exists(AppPaths.aePath & "\Media\Images\Overlay.gif") = True Then
                    OVERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Overlay.gif"
                Else
                    If File_Exists(AppPaths.aePath & "\Media\Images\Overlay.apng") = True Then
                        OVERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Overlay.apng"
                    Else
                        OVERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Overlay.png"
                    End If
                End If
            End If

            If UNDERLAY_DEFAULT = "" Then
                If File_Exists(AppPaths.aePath & "\Media\Images\Underlay.gif") = True Then
                    UNDERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Underlay.gif"
                Else
                    If File_Exists(AppPaths.aePath & "\Media\Images\Underlay.apng") = True Then
                        UNDERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Underlay.apng"
                    Else
                        UNDERLAY_DEFAULT = AppPaths.aePath & "\Media\Images\Underlay.png"
                    End If
                End If
            End If

            If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then
                If OVERLAY_DEFAULT_HORIZ = "" Then
                    If File_Exists(AppPaths.aePath & "\Media\Images\Overlay_Horiz.gif") = True Then
                        OVERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Overlay_Horiz.gif"
                    Else
                        If File_Exists(AppPaths.aePath & "\Media\Images\Overlay_Horiz.apng") = True Then
                            OVERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Overlay_Horiz.apng"
                        Else
                            OVERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Overlay_Horiz.png"
                        End If
                    End If
                End If
                If UNDERLAY_DEFAULT_HORIZ = "" Then
                    If File_Exists(AppPaths.aePath & "\Media\Images\Underlay_Horiz.gif") = True Then
                        UNDERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Underlay_Horiz.gif"
                    Else
                        If File_Exists(AppPaths.aePath & "\Media\Images\Underlay_Horiz.apng") = True Then
                            UNDERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Underlay_Horiz.apng"
                        Else
                            UNDERLAY_DEFAULT_HORIZ = AppPaths.aePath & "\Media\Images\Underlay_Horiz.png"
                        End If
                    End If
                End If
            End If

            If SystemsDB(GetPlatformIndexID).systemunderlay = "" Then
                Dim VerticalBackgroundFileNow As String = UNDERLAY_DEFAULT
                If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then VerticalBackgroundFileNow = UNDERLAY_DEFAULT_HORIZ
                ' The underlay goes into MUSIC_BACKGROUND and is tracked by
                ' TEXTURE_BACKGROUND_LOADED_VERTICAL. Matching the cached path skips the reload.
                If Not TEXTURE_BACKGROUND_LOADED_VERTICAL = VerticalBackgroundFileNow Then
                    ReleaseImage(MUSIC_BACKGROUND)
                    TEXTURE_BACKGROUND_LOADED_VERTICAL = VerticalBackgroundFileNow
                    ' File existence is checked only once, for the first default underlay path
                    ' seen. Every later default underlay, including a switch between the vertical
                    ' and horizontal defaults, reuses that cached result in VBFDIC.
                    If VBFDIC_INIT = False Then
                        VBFDIC_INIT = True
                        If File_Exists(VerticalBackgroundFileNow) = True Then VBFDIC = True
                    End If
                    If VBFDIC = True Then
                        ' The fade counter restarts with each new layer.
                        BGFadeCounter_Music = 0
                        MUSIC_BACKGROUND = New AnimatedLayer(VerticalBackgroundFileNow, FadeSpeed)
                        ReturnValue = True
                    End If
                End If
            Else
                If Not TEXTURE_BACKGROUND_LOADED_VERTICAL = SystemsDB(GetPlatformIndexID).systemunderlay Then
                    BGFadeCounter_Music = 0
                    TEXTURE_BACKGROUND_LOADED_VERTICAL = SystemsDB(GetPlatformIndexID).systemunderlay
                    ReleaseImage(MUSIC_BACKGROUND)
                    MUSIC_BACKGROUND = New AnimatedLayer(SystemsDB(GetPlatformIndexID).systemunderlay, FadeSpeed)
                    ReturnValue = True
                End If
            End If

            If SystemsDB(GetPlatformIndexID).systemoverlay = "" Then
                Dim HoriBackgroundFileNow As String = OVERLAY_DEFAULT
                If DesktopMode = True Or (Not (DisplayConfig.ListOrientation = True Or DisplayConfig.ShowMediaOnDesktopWhenVerticalAndHorizontal = True) And DisplayConfig.ScreenRotate = 0) Then HoriBackgroundFileNow = OVERLAY_DEFAULT_HORIZ
                ' The overlay goes into MUSIC_BACKGROUND_Horiz and is tracked by
                ' TEXTURE_BACKGROUND_LOADED_HORIZ.
                If Not TEXTURE_BACKGROUND_LOADED_HORIZ = HoriBackgroundFileNow Then
                    TEXTURE_BACKGROUND_LOADED_HORIZ = HoriBackgroundFileNow
                    ReleaseImage(MUSIC_BACKGROUND_Horiz)
                    ' The same one-time existence check as for the underlay, cached in HFDIC.
                    If HFDIC_INIT = False Then
                        HFDIC_INIT = True
                        If File_Exists(HoriBackgroundFileNow) = True Then HFDIC = True
                    End If
                    If HFDIC = True Then
                        BGFadeCounter_Music_Horiz = 0
                        MUSIC_BACKGROUND_Horiz = New AnimatedLayer(HoriBackgroundFileNow, FadeSpeed)
                        ReturnValue = True
                    End If
                End If
            Else
                If Not TEXTURE_BACKGROUND_LOADED_HORIZ = SystemsDB(GetPlatformIndexID).systemoverlay Then
                    BGFadeCounter_Music_Horiz = 0
                    TEXTURE_BACKGROUND_LOADED_HORIZ = SystemsDB(GetPlatformIndexID).systemoverlay
                    ReleaseImage(MUSIC_BACKGROUND_Horiz)
                    MUSIC_BACKGROUND_Horiz = New AnimatedLayer(SystemsDB(GetPlatformIndexID).systemoverlay, FadeSpeed)
                    ReturnValue = True
                End If
            End If

            Return ReturnValue

        End If

    End Function

End Class
