' Loads the instruction card for the selected GameList entry and tracks window size changes. For a
' png it builds InstructionCard as an AnimatedLayer. For an swf it renders one frame through
' SWFPlayer, scales it to at most 1920 pixels high and turns it into a texture. Both paths also
' rebuild InstructionShade as a translucent black overlay the size of the render area. The resize
' handlers switch to fullscreen or rebuild DirectX when the window changes, and store the normal
' window bounds in the configuration.
Imports System.IO

Partial Public Class MainForm


#Region "File Functions"
    ''' <summary>
    ''' Tries "&lt;name&gt; &lt;n&gt;&lt;ext&gt;" and then "&lt;name&gt;&lt;n&gt;&lt;ext&gt;", where
    ''' n is ForceImageNumber. If neither exists it falls back to the base path and resets
    ''' ForceImageNumber to 0. For example, with Cards\game.png and n = 2 it checks "Cards\game
    ''' 2.png" and then "Cards\game2.png".
    ''' </summary>
    Private Sub LoadInstructionImage(preload As Boolean)
        If GameList(SelectedIndex).ImageInstructions = "" Then Return
        Dim TargetPath As String = Path.GetDirectoryName(GameList(SelectedIndex).ImageInstructions)
        ' Adds a separator so the file name can be appended directly; a root directory that
        ' already ends in "\" is not doubled.
        If (Strings.Right(TargetPath, 1) <> "\") Then
            TargetPath &= "\"
        End If
        Dim TargetFileName As String = TargetPath & Path.GetFileNameWithoutExtension(GameList(SelectedIndex).ImageInstructions) & " " & ForceImageNumber.ToString() & Path.GetExtension(GameList(SelectedIndex).ImageInstructions)
        If FileExistsAt(TargetFileName) = False Then
            TargetFileName = TargetPath & Path.GetFileNameWithoutExtension(GameList(SelectedIndex).ImageInstructions) & ForceImageNumber.ToString() & Path.GetExtension(GameList(SelectedIndex).ImageInstructions)
            If FileExistsAt(TargetFileName) = False Then
                TargetFileName = GameList(SelectedIndex).ImageInstructions
                ForceImageNumber = 0
            End If
        End If
        ' A step of 10 is kept and any other value becomes 130.
        If CardScrollStep <> 10 Then CardScrollStep = 130

        ' The extension is lowercased and its dot removed, so "Card.PNG" gives "png". Other types
        ' match no case and leave the current textures as they are.
        Dim FileType As String = LCase(Replace(Path.GetExtension(TargetFileName), ".", ""))
        Select Case FileType
            Case "png"
                DisposeAndClear(InstructionCard)
                BackBuffer.ResetDefaults()
                InstructionCard = New AnimatedLayer(TargetFileName, Device)
                Dim newimg As New Bitmap(DisplayConfig.RENDERWIDTH, DisplayConfig.RENDERHEIGHT)
                Dim NewGraphics As Graphics = Graphics.FromImage(newimg)
                ' Black at alpha 120 of 255, about 47% opacity, covering the full render size.
                NewGraphics.Clear(Color.FromArgb(120, 0, 0, 0))
                DisposeAndClear(InstructionShade)
                InstructionShade = CreateTexture(newimg)
                newimg.Dispose()
                NewGraphics.Dispose()
                ' Records which entry the loaded card belongs to.
                LastTableIndexLoaded = SelectedIndex
                DisposeAndClear(InstructionCard)
                InstructionCard = New AnimatedLayer(TargetFileName, Device)
                Exit Sub
            Case "swf"
                Dim UseFlash As Boolean = True
                DisposeAndClear(InstructionCard)
                If UseFlash Then
                    ' Without a player, the swf branch only disposes InstructionCard and leaves no
                    ' card.
                    If Not SWFPlayer Is Nothing Then
                        ' bFlashReseted is set after the previous swf load already released the
                        ' interfaces, so only Initialize is needed then.
                        If bFlashReseted Then
                            SWFPlayer.Initialize()
                        Else
                            SWFPlayer.ReleaseInterfaces()
                            SWFPlayer.Initialize()
                        End If
                        bFlashReseted = False
                        ' MaxFlashX is min(RENDERWIDTH, 1920) and MaxFlashY is min(max(2 ×
                        ' MaxFlashX, RENDERHEIGHT), 1920). For 800×600 this gives 800×1600, and
                        ' for 1080×1920 it gives 1080×1920.
                        Dim MaxFlashX As Integer = DisplayConfig.RENDERWIDTH
                        If MaxFlashX > 1920 Then MaxFlashX = 1920
                        Dim MaxFlashY As Integer = MaxFlashX * 2
                        If DisplayConfig.RENDERHEIGHT > MaxFlashY Then MaxFlashY = DisplayConfig.RENDERHEIGHT
                        If MaxFlashY > 1920 Then MaxFlashY = 1920
                        Dim MaxFlashHeight As Integer = DisplayConfig.RENDERHEIGHT
                        If MaxFlashHeight > 1920 Then
                            MaxFlashHeight = 1920
                        End If
                        ' Plays, buffers and updates once, then stops, so the captured bitmap
                        ' holds a single rendered frame.
                        SWFPlayer.LoadMovie(TargetFileName, MaxFlashX, MaxFlashY, Headsoft.SWF.SizeOption.GrowAndShrink)
                        SWFPlayer.Play()
                        SWFPlayer.CreateBuffer()
                        SWFPlayer.Update()
                        SWFPlayer.Stop()

                        Dim PreHBmp As IntPtr = IntPtr.Zero
                        SWFPlayer.GetHBITMAP(PreHBmp)
                        ' FromHbitmap makes a managed copy and does not take over the GDI handle,
                        ' which is why DeleteObject frees it further down.
                        Dim PreImage As Bitmap = Image.FromHbitmap(PreHBmp)

                        Dim newWidth As Integer = MaxFlashX, newHeight As Integer = 0
                        Dim origHeight As Integer = SWFPlayer.SwfHeight, origWidth As Integer = SWFPlayer.SwfWidth

                        ' Keeps the movie's aspect ratio and narrows the width in steps of 10
                        ' until the height fits 1920. For example, an 800×2000 movie starting at
                        ' width 1080 ends at 760×1900, because 770 would give 1925.
                        newHeight = Convert.ToInt32(origHeight * (CDbl(newWidth) / CDbl(origWidth)))
                        While newHeight > 1920
                            newWidth -= 10
                            newHeight = Convert.ToInt32(origHeight * (CDbl(newWidth) / CDbl(origWidth)))
                        End While
                        Dim imgNew As Bitmap = New Bitmap(newWidth, newHeight)

                        Dim g As Graphics = Graphics.FromImage(imgNew)
                        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                        ' Stretches the captured frame into the scaled size using high-quality
                        ' bicubic filtering.
                        g.DrawImage(PreImage, New Rectangle(0, 0, newWidth, newHeight))
                        g.Dispose()
                        g = Nothing
                        DeleteObject(PreHBmp)
                        PreImage.Dispose()
                        PreImage = Nothing
                        ' The scaled frame is also saved as tmp_instructions.png in the temp
                        ' folder, replacing any earlier copy.
                        imgNew.Save(Path.GetTempPath() & "\tmp_instructions.png", System.Drawing.Imaging.ImageFormat.Png)
                        TargetFileName = Path.GetTempPath() & "\tmp_instructions.png"
                        LastTableIndexLoaded = SelectedIndex
                        DisposeAndClear(InstructionCard)
                        InstructionCard = CreateTexture(imgNew)
                        imgNew.Dispose()
                        imgNew = Nothing
                        SWFPlayer.ReleaseInterfaces()
                        ' Marks the interfaces as released so the next swf load does not release
                        ' them again.
                        bFlashReseted = True
                        Dim newimg As New Bitmap(DisplayConfig.RENDERWIDTH, DisplayConfig.RENDERHEIGHT)
                        Dim NewGraphics As Graphics = Graphics.FromImage(newimg)
                        NewGraphics.Clear(Color.FromArgb(120, 0, 0, 0))
                        DisposeAndClear(InstructionShade)
                        InstructionShade = CreateTexture(newimg)
                        newimg.Dispose()
                        NewGraphics.Dispose()
                        newimg = Nothing
                        NewGraphics = Nothing


                    End If
                End If
        End Select

    End Sub
#End Region

#Region "Resiz Check"

    ''' <summary>
    ''' Maximizing a windowed form switches to fullscreen instead. The change is saved to the
    ''' configuration, the form is returned to Normal state, a plain frame is drawn and DirectX is
    ''' rebuilt. While windowed and Normal, any size that differs from the AppArgs screen size also
    ''' triggers a redraw and rebuild.
    ''' </summary>
    Private Sub HandleWindowStateChanged()
        'fullscreen
        If Me.WindowState = FormWindowState.Maximized And DisplayConfig.Windowed Then
            LastWndState = 0
            DisplayConfig.Windowed = False
            Me.WindowState = FormWindowState.Normal
            ConfigStore.WriteValue("Display", "Windowed", False)
            DrawPlainFrame()
            SetupDX()
        Else
            If DisplayConfig.Windowed And (Not Me.Width = AppArgs.ScreenWidth Or Me.Height <> AppArgs.ScreenHeight) And Me.WindowState = FormWindowState.Normal Then
                'change resolution windowed
                LastWndState = 0
                DrawPlainFrame()
                SetupDX()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Bounds are saved only when a device exists and the form is windowed in Normal state, so
    ''' maximized or minimized sizes are never stored.
    ''' </summary>
    Private Sub SaveWindowBounds()
        If Not Device Is Nothing And DisplayConfig.Windowed And Me.WindowState = FormWindowState.Normal Then
            ConfigReader.WriteInt("Display", "WindowWidth", Me.Width)
            ConfigReader.WriteInt("Display", "WindowHeight", Me.Height)
            ConfigReader.WriteInt("Display", "WindowX", Me.Left)
            ConfigReader.WriteInt("Display", "WindowY", Me.Top)
        End If
    End Sub

#End Region

End Class
