Imports System.Drawing

''' <summary>
''' The drawing jobs: system underlays and overlays, the splash, menu and fade band of the drawing
''' loop, outlined and shadowed text, the glyph atlas and its cache files, the game info image and
''' the framed image. Results are read from the layers' pixels and the atlas cache files.
''' </summary>
<Collection("MainForm")>
Public Class DrawingTests
    ''' <summary>
    ''' Folder under the system temp path where the glyph atlases keep their cache files. CacheFile
    ''' and the gradient name further down build base names inside it. DeleteCache removes a base
    ''' name's .png and .txt pair, so a test only sees files written during its own run.
    ''' </summary>
    Private Shared ReadOnly CacheFolder As String = Path.Combine(Path.GetTempPath(), "d2d_fontcache0001")

    ''' <summary>
    ''' Looks up the named layer field, casts it to AnimatedLayer and copies its pixels into a new
    ''' Bitmap. The caller owns that bitmap, which is why every caller wraps it in Using.
    ''' </summary>
    Private Shared Function Pixels(ByVal form As MainForm, ByVal layer As String) As Bitmap
        Return DirectCast(GetField(form, layer), AnimatedLayer).ToBitmap()
    End Function

    ''' <summary>The base name of the atlas cache files of the window font at size, as FontAtlas names them.</summary>
    Private Shared Function CacheFile(ByVal form As MainForm, ByVal size As Integer) As String
        ' The 10-point font is only made to get its Name. The base name is that name, the size,
        ' then the remaining atlas options in the order the FontAtlas constructor takes them
        ' (False, the four 255 colour bytes, False, False). For a family F at size 17 it is
        ' F17False255255255255FalseFalse.
        Using font As New Font(form.Font.Name, 10)
            Return Path.Combine(CacheFolder, font.Name & size & "False255255255255FalseFalse")
        End Using
    End Function

    ''' <summary>
    ''' File.Delete does not throw for a missing file, so this can run before an atlas of that name
    ''' was ever built.
    ''' </summary>
    Private Shared Sub DeleteCache(ByVal baseName As String)
        IO.File.Delete(baseName & ".png")
        IO.File.Delete(baseName & ".txt")
    End Sub

    ''' <summary>True when the cached glyph sheet holds 256 cells and light glyph pixels.</summary>
    Private Shared Function HoldsGlyphs(ByVal baseName As String) As Boolean
        ' A missing sheet, or a size file without exactly 256 lines, means there is no usable
        ' atlas, and the pixels are not examined.
        If Not IO.File.Exists(baseName & ".png") OrElse IO.File.ReadAllLines(baseName & ".txt").Length <> 256 Then Return False
        Using sheet As New Bitmap(baseName & ".png")
            ' Only every second row is scanned. A glyph more than one pixel tall still crosses a
            ' scanned row. The first pixel more than half opaque (alpha over 128) is enough.
            For y As Integer = 0 To sheet.Height - 1 Step 2
                For x As Integer = 0 To sheet.Width - 1
                    If sheet.GetPixel(x, y).A > 128 Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    <Fact>
    Public Sub TheStartLoadsTheSelectedSystemsUnderlayAndTheDefaultOverlay()
        ' The underlay file is named after the system, and the overlay has a fixed name. The
        ' different sizes (8x4 and 6x3) and colours show which file each layer came from.
        WriteBaseFolder(VisualPinballOnly)
        WriteImage("Media/System Underlays Desktop/Visual Pinball.png", Color.Red, 8, 4)
        WriteImage("Media/Images/Overlay_Horiz.png", Color.Blue, 6, 3)
        Run(Sub(form)
                Using underlay As Bitmap = Pixels(form, "UnderlayImage"), overlay As Bitmap = Pixels(form, "OverlayImage")
                    Assert.Equal(New Size(8, 4), underlay.Size)
                    Assert.Equal(Color.Red.ToArgb(), underlay.GetPixel(3, 2).ToArgb())
                    Assert.Equal(New Size(6, 3), overlay.Size)
                    Assert.Equal(Color.Blue.ToArgb(), overlay.GetPixel(1, 1).ToArgb())
                End Using
                ' The same system again loads nothing new.
                Assert.False(CBool(CallMethod(form, "RefreshOverlays", False)))
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutArtNoOverlayLayerIsMade()
        ' No underlay or overlay file is written, so both layer fields must stay Nothing rather
        ' than hold an empty layer.
        WriteBaseFolder(VisualPinballOnly)
        Run(Sub(form)
                Assert.Null(GetField(form, "UnderlayImage"))
                Assert.Null(GetField(form, "OverlayImage"))
            End Sub)
    End Sub

    <Fact>
    Public Sub TheLoopFadesInTheSplashMenuAndBandAndDrawsTheMenuText()
        WriteBaseFolder(VisualPinballOnly)
        Dim menuText As String = Nothing
        Dim failure As Exception = Nothing
        ' The test needs the program's own drawing loop across several ticks. So it uses a
        ' WinForms timer started before the constructor below, which only returns once the handler
        ' has closed the form.
        Dim ticks As Integer = 0
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   Dim form As MainForm = AppConstants.MainForm
                                   ticks += 1
                                   Try
                                       If ticks = 1 Then
                                           ' What nothing in the program makes yet: the layers and one menu item.
                                           menuText = CacheFile(form, 17)
                                           DeleteCache(menuText)
                                           For Each layer As String In {"SplashForeground", "SplashBackground", "FadeBandImage", "MenuBackground", "MenuSelectedRow", "MenuRow", "ListRowImage"}
                                               ' MenuBackground is 200x100 and ListRowImage is
                                               ' 10x20, whose height sets the menu text size. Every
                                               ' other layer is 200x30.
                                               Dim size As Size = If(layer = "MenuBackground", New Size(200, 100), If(layer = "ListRowImage", New Size(10, 20), New Size(200, 30)))
                                               SetField(form, layer, New AnimatedLayer(New Bitmap(size.Width, size.Height), form.Device))
                                           Next
                                           ' One shortcut gives the menu exactly one row, whose
                                           ' caption text "Play" is drawn through the atlas.
                                           SetField(form, "Shortcuts", New ShortcutSlot() {New ShortcutSlot With {.CaptionText = "Play", .SideText = "F1"}})
                                           ' The second tick comes 3 seconds later, giving every
                                           ' fade time to reach its end value before the checks.
                                           timer.Interval = 3000
                                           Return
                                       End If
                                       ' The timer is stopped before asserting, so no further tick
                                       ' can run while the form closes.
                                       timer.Stop()
                                       Assert.Equal(255, CInt(GetField(form, "SplashForegroundAlpha")))
                                       Assert.Equal(255, CInt(GetField(form, "SplashBackgroundAlpha")))
                                       Assert.Equal(1.0, CDbl(GetField(form, "MenuFade")))
                                       Assert.Equal(255, CInt(GetField(form, "FadeBandAlpha")))
                                   Catch ex As Exception
                                       timer.Stop()
                                       failure = ex
                                   End Try
                                   form.Close()
                               End Sub
        timer.Start()
        Dim program As New MainForm()
        timer.Dispose()
        ' The inner assertion stays reachable as InnerException.
        If failure IsNot Nothing Then Throw New Exception("The test failed inside the running program.", failure)
        ' The menu text at full size (0.85 of ListRowImage's 20 pixel height) went through a glyph atlas.
        Assert.True(HoldsGlyphs(menuText))
    End Sub

    <Fact>
    Public Sub OutlinedAndShadowedTextGoThroughTheTextRendererOnlyWithTextEffects()
        WriteBaseFolder(VisualPinballOnly)
        Run(Sub(form)
                Dim renderer As Object = GetField(form, "ScreenTextRenderer")
                ' Sizes 13 and 14 give each draw its own cache files, so neither check can be
                ' satisfied by the other draw's atlas.
                Dim outlined As String = CacheFile(form, 13)
                Dim shadowed As String = CacheFile(form, 14)
                DeleteCache(outlined)
                DeleteCache(shadowed)
                CallMethod(form, "DrawOutline", renderer, "Caption", 10.0F, 10.0F, 13, False, Color.White, Color.Black)
                Assert.True(HoldsGlyphs(outlined))

                ' With text effects off, DrawShadow writes no size-14 atlas. Turning them back on
                ' makes the same call build it.
                SetField(form, "TextEffectsEnabled", False)
                CallMethod(form, "DrawShadow", renderer, "Caption", 10.0F, 10.0F, 14, False, Color.White, Color.Black)
                Assert.False(IO.File.Exists(shadowed & ".png"))
                SetField(form, "TextEffectsEnabled", True)
                CallMethod(form, "DrawShadow", renderer, "Caption", 10.0F, 10.0F, 14, False, Color.White, Color.Black)
                Assert.True(HoldsGlyphs(shadowed))

                ' A renderer on a private font collection in manual mode measures with its Direct3D
                ' font, and DrawText draws (a measure alone leaves the last drawn text unset).
                Dim manual As New D3DTextRenderer(New Text.PrivateFontCollection(), form.Font.Name, form.Device, form, form.Font.Name, 20, False, FontStyle.Regular, True)
                ' A width above 0 shows that the measure went through the renderer's font.
                Assert.True(manual.MeasureText("Caption").Width > 0)
                manual.DrawText("Caption", 10.0F, 10.0F, 200.0F, False, Color.White)
                ' The private field is read by reflection. After DrawText it must equal the string
                ' just drawn.
                Assert.Equal("Caption", GetType(D3DTextRenderer).GetField("UltimoTextoPintado", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(manual))
            End Sub)
    End Sub

    <Fact>
    Public Sub AGlyphAtlasIsCachedReadBackAndRebuiltWhenItsSizesAreCutShort()
        WriteBaseFolder(VisualPinballOnly)
        Run(Sub(form)
                ' Size 19 is not used by the other tests, so this atlas and its cache files belong
                ' to this test alone.
                Dim baseName As String = CacheFile(form, 19)
                DeleteCache(baseName)
                Using font As New Font(form.Font.Name, 10)
                    Dim built As New FontAtlas(font, "", 19, False, 255, 255, 255, 255, False, False, True, form.Device)
                    Assert.True(HoldsGlyphs(baseName))
                    ' The returned width is the reference that the read-back and rebuilt atlases
                    ' must match exactly.
                    Dim width As Single = built.DrawText("Cabinet", 0, 0, 19, False, Color.White, True, 0, False)
                    Assert.True(width > 0)

                    ' Read back from the cache files: the same sizes, the same measure.
                    Dim written As Date = IO.File.GetLastWriteTimeUtc(baseName & ".png")
                    Dim read As New FontAtlas(font, "", 19, False, 255, 255, 255, 255, False, False, True, form.Device)
                    Assert.Equal(written, IO.File.GetLastWriteTimeUtc(baseName & ".png"))
                    Assert.Equal(width, read.DrawText("Cabinet", 0, 0, 19, False, Color.White, True, 0, False))
                    ' The same atlas is also called with that flag False. This must complete
                    ' without throwing.
                    read.DrawText("Cabinet", 0, 0, 19, False, Color.White, False, 0, False)

                    ' A size file of fewer than 256 lines makes the atlas build both files again.
                    IO.File.WriteAllLines(baseName & ".txt", IO.File.ReadAllLines(baseName & ".txt").Take(10))
                    Dim rebuilt As New FontAtlas(font, "", 19, False, 255, 255, 255, 255, False, False, True, form.Device)
                    Assert.True(HoldsGlyphs(baseName))
                    Assert.Equal(width, rebuilt.DrawText("Cabinet", 0, 0, 19, False, Color.White, True, 0, False))
                End Using
                ' Assert.Throws requires the exact type Exception, not a subtype, from a Nothing
                ' font.
                Assert.Throws(Of Exception)(Function() New FontAtlas(Nothing, "", 19, False, 255, 255, 255, 255, False, False, True, form.Device))

                ' A red gradient atlas (bytes R, B, G, A) has opaque red glyph pixels.
                Using font As New Font(form.Font.Name, 10)
                    ' The name is written out by hand because the colour bytes 255, 0, 0, 255 and
                    ' the final True flag differ from CacheFile's fixed suffix.
                    Dim gradient As String = Path.Combine(CacheFolder, font.Name & "19False25500255FalseTrue")
                    DeleteCache(gradient)
                    Dim tinted As New FontAtlas(font, "", 19, False, 255, 0, 0, 255, False, True, True, form.Device)
                    Using sheet As New Bitmap(gradient & ".png")
                        ' Each pixel is reached through one flat index: x is i Mod width and y is
                        ' i \ width. For a width of 100, i = 250 gives (50, 2).
                        Assert.True(Enumerable.Range(0, sheet.Width * sheet.Height).Select(Function(i) sheet.GetPixel(i Mod sheet.Width, i \ sheet.Width)).Any(Function(p) p.A > 128 AndAlso p.R > 128 AndAlso p.B < 64))
                    End Using
                End Using
            End Sub)
    End Sub

    ''' <summary>The right edge of each text line of the info panel (rows holding light pixels).</summary>
    Private Shared Function TextLines(ByVal image As Bitmap) As List(Of Integer)
        Dim lines As New List(Of Integer)
        Dim inLine As Boolean = False
        ' Only the inner part of the image is scanned: 5% of each side plus 4 pixels is skipped,
        ' leaving out the panel's border.
        For y As Integer = CInt(image.Height * 0.05) + 4 To CInt(image.Height * 0.95) - 4
            Dim right As Integer = -1
            For x As Integer = CInt(image.Width * 0.05) + 4 To CInt(image.Width * 0.95) - 4
                If image.GetPixel(x, y).R > 128 Then right = x
            Next
            ' A run of rows holding light pixels (red above 128) counts as one text line, keeping
            ' its largest right edge. For rows with edges 50, 60 and 55, the line's entry is 60.
            If right >= 0 AndAlso Not inLine Then lines.Add(right)
            If right >= 0 AndAlso inLine Then lines(lines.Count - 1) = Math.Max(lines(lines.Count - 1), right)
            ' A row with no light pixel ends the current line, so the next light row starts a new
            ' entry.
            inLine = right >= 0
        Next
        Return lines
    End Function

    <Fact>
    Public Sub TheInfoImageShowsTheSelectedGamesRatingAndTimesPlayed()
        WriteBaseFolder(VisualPinballOnly)
        WriteFile("Databases/Visual Pinball/Visual Pinball.xml",
            "<menu>" & vbLf & "<game name=""Space Race (Acme 1980)"">" & vbLf & "<description>Space Race (Acme 1980)</description>" & vbLf &
            "<rom>spcrace</rom>" & vbLf & "<rating>3</rating>" & vbLf & "<enabled>True</enabled>" & vbLf & "</game>" & vbLf & "</menu>" & vbLf)
        ' Statistics.ini gets a section for the game's rom with TimesPlayed 7, and a high score
        ' file is written for the same rom. This gives the panel its six lines.
        WriteFile("Databases/Statistics.ini", "[General]" & vbLf & "Version=2" & vbLf & "[VisualPinball_spcrace]" & vbLf &
                  "LastPlayed=2024-05-01 10:00:00" & vbLf & "TimesPlayed=7" & vbLf & "SecondsPlayed=3700" & vbLf & "Description=Space Race (Acme 1980)" & vbLf)
        WriteFile("High Scores/Visual Pinball/spcrace.txt", "ACE 1000000" & vbLf)
        Run(Sub(form)
                Assert.True(CBool(CallMethod(form, "BuildGameInfoImage")))
                Dim rated As List(Of Integer)
                Using image As Bitmap = Pixels(form, "MainImage")
                    Assert.Equal(New Size(AppArgs.ScreenWidth, AppArgs.ScreenHeight), image.Size)
                    ' The screen outside the panel is dimmed black at alpha 130.
                    Assert.Equal(Color.FromArgb(130, 0, 0, 0).ToArgb(), image.GetPixel(1, 1).ToArgb())
                    rated = TextLines(image)
                End Using
                ' Title, rating, score, last played, times played, played for.
                Assert.Equal(6, rated.Count)

                ' More times played: only that line grows.
                DirectCast(GetField(form, "StatsStore"), StatsStore).WriteValue("VisualPinball_spcrace", "TimesPlayed", "7777777")
                CallMethod(form, "BuildGameInfoImage")
                Using image As Bitmap = Pixels(form, "MainImage")
                    Dim more As List(Of Integer) = TextLines(image)
                    Assert.Equal(6, more.Count)
                    ' Exactly one of the six right edges moves right.
                    Assert.Equal(1, Enumerable.Range(0, 6).Count(Function(i) more(i) > rated(i)))
                    Assert.True(more(4) > rated(4))
                End Using

                ' Unrated and never played: the title and the "not been played" line only.
                form.GameList(0).Rating = 0
                ' With the rom "other", neither the Statistics.ini section nor the high score file
                ' written above match the game.
                form.GameList(0).Rom = "other"
                CallMethod(form, "BuildGameInfoImage")
                Using image As Bitmap = Pixels(form, "MainImage")
                    Assert.Equal(2, TextLines(image).Count)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub TheFramedImageIsTheSelectedGamesPictureInAFrameOverTheDimmedScreen()
        WriteBaseFolder(VisualPinballOnly)
        WriteImage("Media/Flyer Images/Front/Space Race (Acme 1980).png", Color.Red, 40, 20)
        Run(Sub(form)
                ' MediaPaths is set directly to the 40x20 red picture, so the framed image has a
                ' known centre colour.
                form.GameList(0).MediaPaths = {Path.Combine(BaseFolder, "Media/Flyer Images/Front/Space Race (Acme 1980).png")}
                Assert.True(CBool(CallMethod(form, "RenderFramedImage")))
                Dim framed As AnimatedLayer = DirectCast(GetField(form, "MainImage"), AnimatedLayer)
                Using image As Bitmap = framed.ToBitmap()
                    Assert.Equal(New Size(AppArgs.ScreenWidth, AppArgs.ScreenHeight), image.Size)
                    Dim x As Integer = image.Width \ 2
                    ' The screen outside the frame is dimmed black at alpha 120, while the centre
                    ' column at half height is the picture's red.
                    Assert.Equal(Color.FromArgb(120, 0, 0, 0).ToArgb(), image.GetPixel(x, 1).ToArgb())
                    Assert.Equal(Color.Red.ToArgb(), image.GetPixel(x, image.Height \ 2).ToArgb())
                    ' Down from the top: the dimmed screen, the light frame (the scaled picture's
                    ' soft edge reaches over it), then the picture.
                    Dim top As Integer = 0
                    ' Walks down the centre column until the pixel stops being the dimmed colour,
                    ' which is where the frame begins.
                    Do While image.GetPixel(x, top).ToArgb() = Color.FromArgb(120, 0, 0, 0).ToArgb()
                        top += 1
                    Loop
                    ' Both the dimmed black and the red picture have a green channel of 0. A green
                    ' value above 100 within 8 rows therefore marks the light frame.
                    Assert.Contains(Enumerable.Range(top, 8), Function(row) image.GetPixel(x, row).G > 100)
                End Using

                ' A picture that cannot be loaded leaves the image as it was.
                form.GameList(0).MediaPaths = {Path.Combine(BaseFolder, "Media/none.png")}
                ' With a picture that cannot be loaded, the call returns False, and Assert.Same
                ' checks that MainImage is still the very same layer object.
                Assert.False(CBool(CallMethod(form, "RenderFramedImage")))
                Assert.Same(framed, GetField(form, "MainImage"))
            End Sub)
    End Sub
End Class
