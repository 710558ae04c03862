''' <summary>
''' Builds one texture sheet holding 256 glyphs and keeps a rectangle per character code. DrawText
''' copies cells from that sheet.
''' </summary>
Friend NotInheritable Class FontAtlas

#Region " Local Vars "
    Private pfc As Drawing.Text.PrivateFontCollection = Nothing
    Private m_Texture As AnimatedLayer = Nothing
    ''' <summary>
    ''' Indexed by character code 0 to 255. Each entry holds the cell's X and Y on the sheet, the
    ''' glyph width and the shared row height.
    ''' </summary>
    Private glyphRects(255) As RectangleF
    Private m_D2dGraphicsWrapper As RenderContext
    ''' <summary>
    ''' When True, DrawText copies glyphs at their sheet pixel size instead of scaling them by
    ''' FontScale.
    ''' </summary>
    Private m_IsD2dCacheFont As Boolean
#End Region

#Region " Init "
    ''' <summary>
    ''' The cache key joins, with no separators, the file name of f.Name, size, bold, the outline
    ''' bytes in R, B, G, A order, and the outline and gradient flags. fName is not part of the key.
    ''' The same key is built again for the .png and .txt saves, so all three must stay identical.
    ''' </summary>
    Public Sub New(
                f As Font,
                fName As String,
                fSize As Single,
                fIsBold As Boolean,
                outlineR As Byte,
                outlineB As Byte,
                outlineG As Byte,
                outlineA As Byte,
                isOutline As Boolean,
                isGradient As Boolean,
                drawAtSheetSize As Boolean,
                DxWrapper As RenderContext
            )
        'Call up the parent
        MyBase.New()

        'Remember whether text is drawn at the cached size
        m_IsD2dCacheFont = drawAtSheetSize

        'First check for font confirmation
        If f Is Nothing Then
            ' Fails before any cache lookup, so no files are touched for a missing font.
            Throw New Exception("Bad Font Name")
        End If

        'Keep the font name for the cache file name
        Dim OriginalFontName As String = f.Name

        'Get a reference to the D2dWrapper
        m_D2dGraphicsWrapper = DxWrapper

        'Now - does file already exist?
        If LoadCache(System.IO.Path.GetTempPath() & "/d2d_fontcache0001/" & System.IO.Path.GetFileName(OriginalFontName) & fSize.ToString() & fIsBold.ToString() & outlineR.ToString() & outlineB.ToString() & outlineG.ToString() & outlineA.ToString() & isOutline.ToString() & isGradient.ToString()) = False Then
            ' LoadCache has already filled glyphRects and m_Texture when it returns True. This
            ' branch runs only when a file is missing or the .txt holds fewer than 256 lines.
            Dim aFont As Font

            'Character codes used for the space substitute
            Dim yChar As Integer = Asc("y")
            Dim spaceChar As Integer = Asc(" ")

            'Build the drawing font, slightly smaller to account for DirectX's larger margins
            Try
                If fName <> "" And 0 Then
                    If fIsBold Then
                        ' Example: fSize 32 gives a 27.936 pixel font.
                        aFont = New Font(fName, Convert.ToSingle(fSize * 0.873), FontStyle.Bold, GraphicsUnit.Pixel)
                    Else
                        aFont = New Font(fName, Convert.ToSingle(fSize * 0.873), FontStyle.Regular, GraphicsUnit.Pixel)
                    End If
                Else
                    aFont = New Font(f.FontFamily, Convert.ToSingle(fSize * 0.873), f.Style, GraphicsUnit.Pixel)
                End If
            Catch nf As Exception
                ' This constructor has no GraphicsUnit, so the fallback size is in points rather
                ' than pixels.
                aFont = New Font("Arial", Convert.ToSingle(fSize * 0.873), FontStyle.Regular)
            End Try

            'Build character map
            Dim sheetBitmap As Bitmap

            Dim aPaddingFactor As Double = 20.4
            ' The sheet is square. Example: fSize 32 gives 20.4 * 32 = 652.8, rounded to 653, plus
            ' 2, for 655 x 655.
            sheetBitmap = New Bitmap(Convert.ToInt32(aPaddingFactor * fSize) + 2, Convert.ToInt32(aPaddingFactor * fSize) + 2)
            Dim bWidth As Integer = sheetBitmap.Width
            'Get a graphics surface for the bitmap
            Dim gfx As Graphics = Graphics.FromImage(sheetBitmap)

            'Make gfx sharp
            gfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            gfx.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
            gfx.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            gfx.CompositingQuality = Drawing.Drawing2D.CompositingQuality.HighQuality
            gfx.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality

            'Build an array of character sizes
            Dim RectsArray(255) As RectangleF
            ' All 256 cells share one height, measured over a sample with tall and descending
            ' characters and padded by 15%.
            Dim fontheight As Single = Convert.ToSingle(gfx.MeasureString("yYVmgcGCgjuexvlipqWWWWWW@@||\waA][{}():#!`¬`<>?:;'@}{[]=+_)(*&^\/£!&^%", aFont).Height * 1.15)

            'Fix for outlines/glow need to allow for larger text to be draw in end
            Dim gMargin As Single = fSize / 16
            ' With an outline every cell grows by 2 * gMargin. Example: fSize 32 gives gMargin 2
            ' and 4 extra pixels.
            For i As Integer = 0 To UBound(RectsArray)
                RectsArray(i) = Nothing
                RectsArray(i).Height = fontheight
                If isOutline Then
                    RectsArray(i).Height += gMargin * 2
                End If
            Next

            'Row height and starting position
            Dim rowHeight As Integer = Convert.ToInt32(RectsArray(0).Height * 1.1)
            ' cellAdvance first serves as the left indent of the first row. Inside the loop it is
            ' reused as the per-character advance.
            Dim cellAdvance As Integer = Convert.ToInt32(gfx.MeasureString("WW", aFont).Width + 7)
            If isOutline = True Then
                cellAdvance += Convert.ToInt32(gMargin * 2)
            End If

            Dim xpos As Integer = cellAdvance, ypos As Integer = 3, yinc = 0

            'Draw the text
            Dim bOutlineBrush As SolidBrush = Nothing
            Dim bWhiteBrush As SolidBrush = New SolidBrush(Drawing.Color.White)
            Dim bGradientBrush As Drawing.Drawing2D.LinearGradientBrush = Nothing
            For i As Integer = 0 To 255 Step 1
                Dim CharStr As String = ""

                'Build a line of text containing the character
                For a As Integer = 1 To 25 Step 1
                    If i = 0 Then
                        ' Code 0 is measured and drawn as Chr(1), so Chr(0) never goes into a
                        ' string.
                        CharStr += Chr(1)
                    ElseIf i = spaceChar Then
                        CharStr += Chr(yChar)
                    Else
                        CharStr += Chr(i)
                    End If
                Next
                'Measure the line of text
                Dim SingleCharWidth As Single = Convert.ToSingle(gfx.MeasureString(CharStr, aFont).Width / 25) 'Measured over a run of chars to avoid rounding errors
                'due to directx differences in
                'width measurement
                If i = spaceChar Then
                    ' The space cell is measured from a run of 'y' and kept at 64% of that width.
                    SingleCharWidth = Convert.ToSingle(SingleCharWidth * 0.64)
                End If
                'Character advance, padded to avoid unwanted kerning effects
                cellAdvance = Convert.ToInt32(SingleCharWidth * 1.3) + 1
                If isOutline Then
                    'Slightly bigger if the text is stroked
                    cellAdvance += Convert.ToInt32(gMargin * 2) + 1
                    SingleCharWidth += gMargin * 2
                End If

                'Do we need to wrap now?
                If xpos + cellAdvance > bWidth - 2 Then
                    xpos = Convert.ToInt32(gMargin + 2)
                    ypos += rowHeight
                    If bGradientBrush IsNot Nothing Then
                        bGradientBrush.Dispose()
                        bGradientBrush = Nothing
                    End If
                End If

                'Map the results to the sizes array
                RectsArray(i).Width = SingleCharWidth
                ' The stored width is the glyph width, not the advance, so DrawText never samples
                ' the padding between cells.
                RectsArray(i).X = xpos
                RectsArray(i).Y = ypos

                'Finally, draw the character into the bitmap
                Dim aChar As String = ""
                If i = 0 Then
                    aChar = Chr(1)
                Else
                    aChar = Chr(i)
                End If

                'Draw Shadows if included
                If isOutline Then
                    If bOutlineBrush Is Nothing Then
                        bOutlineBrush = New SolidBrush(Drawing.Color.Black)
                    End If

                    ' The black copies go down before the fill so the fill sits on top. They cover
                    ' every whole-pixel offset within gMargin except the centre: with gMargin 2
                    ' that is 5 * 5 - 1 = 24 draws per character.
                    Dim x1 As Integer = Convert.ToInt32(xpos - gMargin)
                    Dim x2 As Integer = Convert.ToInt32(xpos + gMargin)
                    For xo As Integer = x1 To x2 Step 1
                        Dim y1 As Integer = Convert.ToInt32(ypos - gMargin)
                        Dim y2 As Integer = Convert.ToInt32(ypos + gMargin)
                        For yo As Integer = y1 To y2 Step 1
                            If Not (xo = xpos And yo = ypos) Then
                                gfx.DrawString(aChar, aFont, bOutlineBrush, xo, yo - yinc)
                            End If
                        Next
                    Next
                End If

                'Draw the text for each character
                If isGradient = True Then

                    ' Each reduced channel is the byte divided by 130 and rounded, so 255 becomes
                    ' 2 and the gradient starts near black.
                    Dim reducedR As Integer = outlineR
                    Dim reducedG As Integer = outlineG
                    Dim reducedB As Integer = outlineB

                    If reducedR > 0 Then
                        reducedR = Convert.ToInt32(reducedR / 130)
                    End If
                    If reducedG > 0 Then
                        reducedG = Convert.ToInt32(reducedG / 130)
                    End If
                    If reducedB > 0 Then
                        reducedB = Convert.ToInt32(reducedB / 130)
                    End If

                    ' One brush per row, running from ypos down to ypos + rowHeight - 1, so every row
                    ' shades the same way from top to bottom.
                    If bGradientBrush Is Nothing Then
                        bGradientBrush = New Drawing.Drawing2D.LinearGradientBrush(New Drawing.Point(1, ypos), New Drawing.Point(1, ypos + (rowHeight - 1)), Drawing.Color.FromArgb(outlineA, reducedR, reducedG, reducedB), Drawing.Color.FromArgb(outlineA, outlineR, outlineG, outlineB))
                    End If
                    gfx.DrawString(aChar, aFont, bGradientBrush, xpos, ypos - yinc)
                Else
                    ' The plain fill is always white. The colour is passed separately at draw time
                    ' in DrawText.
                    gfx.DrawString(aChar, aFont, bWhiteBrush, xpos, ypos - yinc)
                End If

                'Move writing position ready for next char
                xpos += cellAdvance

            Next

            'Release the graphics surface
            gfx.Dispose()
            gfx = Nothing

            'Save the result in the main cache
            If System.IO.Directory.Exists(System.IO.Path.GetTempPath() & "/d2d_fontcache0001") = False Then
                IO.Directory.CreateDirectory(System.IO.Path.GetTempPath() & "/d2d_fontcache0001")
            End If

            ' LoadCache needs both the .png and the .txt, so they share one base name.
            sheetBitmap.Save(System.IO.Path.GetTempPath() & "/d2d_fontcache0001/" & System.IO.Path.GetFileName(OriginalFontName) & fSize.ToString() & fIsBold.ToString() & outlineR.ToString() & outlineB.ToString() & outlineG.ToString() & outlineA.ToString() & isOutline.ToString() & isGradient.ToString() & ".png", System.Drawing.Imaging.ImageFormat.Png)

            'save the size data
            Dim tb As System.IO.StreamWriter = System.IO.File.CreateText(System.IO.Path.GetTempPath() & "/d2d_fontcache0001/" & System.IO.Path.GetFileName(OriginalFontName) & fSize.ToString() & fIsBold.ToString() & outlineR.ToString() & outlineB.ToString() & outlineG.ToString() & outlineA.ToString() & isOutline.ToString() & isGradient.ToString() & ".txt")
            ' Writes one "X|Y|Width|Height" line per character, 256 lines in order. LoadCache
            ' splits on the same "|".
            For i As Integer = 0 To UBound(RectsArray)
                With RectsArray(i)
                    tb.WriteLine(Convert.ToString(.X) & "|" & Convert.ToString(.Y) & "|" & Convert.ToString(.Width) & "|" & Convert.ToString(.Height))
                End With
            Next
            tb.Flush()
            tb.Close()
            tb.Dispose()

            'Save sizes array
            Array.Copy(RectsArray, glyphRects, 256)

            'Write texture to D2D wrapper
            m_Texture = New AnimatedLayer(sheetBitmap, m_D2dGraphicsWrapper)

            'Finally, clear up the bitmap
            If sheetBitmap IsNot Nothing Then
                Try
                    sheetBitmap.Dispose()
                Catch t As Exception 'Oh well, couldn't dispose it
                End Try
                sheetBitmap = Nothing
            End If

            'Tidy up the pen that writes the chars
            bWhiteBrush.Dispose()
            bWhiteBrush = Nothing

            If bOutlineBrush IsNot Nothing Then
                bOutlineBrush.Dispose()
                bOutlineBrush = Nothing
            End If

            If bGradientBrush IsNot Nothing Then
                bGradientBrush.Dispose()
                bGradientBrush = Nothing
            End If

            'Delete the font now operation is complete
            aFont.Dispose()
            aFont = Nothing

            'Delete the private font collection
            If pfc IsNot Nothing Then
                pfc.Dispose()
                pfc = Nothing
            End If
        End If
    End Sub
#End Region

#Region " Try to load the cached .png and .txt files if they exist "
    ''' <summary>
    ''' Returns False when either file is missing or fewer than 256 lines are read, and the caller
    ''' then rebuilds and overwrites both files. A line with fewer than four fields or non-numeric
    ''' text throws instead.
    ''' </summary>
    Public Function LoadCache(aFileNameBase As String) As Boolean

        '*** First check if the font exists
        If System.IO.File.Exists(aFileNameBase & ".png") = True AndAlso System.IO.File.Exists(aFileNameBase & ".txt") = True Then

            '*** Then try to load the size data - this must exist and contain data for 256 characters
            Dim tr As System.IO.StreamReader = System.IO.File.OpenText(aFileNameBase & ".txt")
            ' WriteLine ends the last line too, so a full file splits into 257 entries and the
            ' test below needs at least 256.
            Dim sizeData() As String = Split(tr.ReadToEnd(), Environment.NewLine)
            tr.Close()
            tr.Dispose()

            ' UBound 255 means 256 entries.
            If UBound(sizeData) < 255 Then
                'Not enough sizes for 256 characters, the font has to be captured again
                Return False

            End If

            'Read the data into the sizes array
            For i As Integer = 0 To 255 Step 1
                Dim lineArr() As String = Split(sizeData(i), "|")
                glyphRects(i) = New RectangleF(Convert.ToSingle(lineArr(0)), Convert.ToSingle(lineArr(1)), Convert.ToSingle(lineArr(2)), Convert.ToSingle(lineArr(3)))
            Next

            '** If we are here, the sizes are read and we can now make the font texture
            m_Texture = New AnimatedLayer(aFileNameBase & ".png", m_D2dGraphicsWrapper)

            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region " Measure String "
    ''' <summary>
    ''' X and Y stay 0. Height comes from the first rectangle alone, since every cell shares one
    ''' height. Width is the sum of the glyph widths, in sheet pixels.
    ''' </summary>
    Public Function MeasureBounds(arr As RectangleF()) As RectangleF
        Dim totalRect As RectangleF = New RectangleF(0, 0, 0, 0)
        If arr Is Nothing Then Return totalRect
        If UBound(arr) < 0 Then Return totalRect
        totalRect.Height = arr(0).Height
        For Each a As RectangleF In arr
            totalRect.Width += a.Width
        Next
        Return totalRect
    End Function
#End Region

#Region " Convert Strings to arrays of rectangles "
    ''' <summary>
    ''' Null or empty input returns a single space rectangle. Input longer than 500 characters is
    ''' cut to 500. Codes outside 0 to 255 are dropped. If every character is dropped, the full
    ''' array of empty rectangles is returned.
    ''' </summary>
    Public Function GetGlyphRects(nStr As String) As RectangleF()
        Dim newRect(0) As RectangleF
        newRect(0) = glyphRects(Asc(" "))

        If nStr Is Nothing Then Return newRect
        If nStr = "" Then Return newRect
        If nStr.Length > 500 Then nStr = Mid(nStr, 1, 500)

        ' ReDim with Length gives Length + 1 slots. The array is trimmed to the used count below.
        ReDim newRect(nStr.Length)
        Dim lastFilledIndex As Integer = -1
        For i As Integer = 1 To nStr.Length Step 1
            Dim x As Integer = Asc(Mid(nStr, i, 1))
            If x >= 0 And x <= 255 Then
                lastFilledIndex += 1
                newRect(lastFilledIndex) = glyphRects(x)
            End If
        Next

        If lastFilledIndex < 0 Then Return newRect
        Dim newRect2(lastFilledIndex) As RectangleF
        Array.Copy(newRect, newRect2, lastFilledIndex + 1)
        Return newRect2
    End Function
#End Region

#Region " Dispose "
    ''' <summary>
    ''' A second call does nothing because m_Texture is cleared.
    ''' </summary>
    Public Sub ReleaseRenderer()
        If m_Texture IsNot Nothing Then
            m_Texture.Release()
            m_Texture = Nothing
        End If
    End Sub
#End Region

#Region " Draw Text to Screen "

    ''' <summary>
    ''' width is the target line height in screen pixels. Example: a sheet cell height of 40 and a
    ''' width of 20 give FontScale 0.5. With measureOnly True nothing is drawn, but the scaled
    ''' total width is still returned. With drawAtSheetSize True, x and y are always treated as the
    ''' centre.
    ''' </summary>
    Public Function DrawText(text As String, x As Single, y As Single, lineHeight As Single, isCenterOnX As Boolean, textColor As Color, measureOnly As Boolean, rotationAngle As Double, alwaysCenter As Boolean) As Single
        'x&y represent the CORNER of the text image whereas width&height represent the scale of the image.  The pointsArr represent the
        'CORNERS of the text characters relative to 0,0 - so you need to add X&Y to have it relative to the text image!
        Dim pointsArr() As RectangleF = GetGlyphRects(text)

        'Scale factor
        Dim FontScale As Double = lineHeight / glyphRects(Asc(" ")).Height

        'sorts center on x medhod
        If alwaysCenter = True Then
            isCenterOnX = True
        End If
        If isCenterOnX = True Then
            Dim TotalSize As RectangleF = MeasureBounds(pointsArr)
            Dim TotalSizePixels = New RectangleF(0, 0, Convert.ToSingle(TotalSize.Width * FontScale), Convert.ToSingle(TotalSize.Height * FontScale))
            x = x - (TotalSizePixels.Width / 2)
            y = y - (TotalSizePixels.Height / 2)
        End If

        'Draw the lines of text into the screen
        Dim TotalWidth As Single = 0

        If measureOnly = False Then
            m_Texture.BeginBatch()
        End If

        For Each r As RectangleF In pointsArr
            If measureOnly = False Then
                ' In this branch the glyph keeps its sheet size while x still advances by the
                ' scaled width.
                If m_IsD2dCacheFont = True Then

                    'Draw in size specified
                    m_Texture.DrawScaled(New RectangleF(x, y, r.Width, r.Height), New Rectangle(Convert.ToInt32(r.X), Convert.ToInt32(r.Y), Convert.ToInt32(r.Width), Convert.ToInt32(r.Height)), textColor.A, textColor.R, textColor.G, textColor.B, rotationAngle, False)

                Else 'not optimized version i.e. D3dCacheFont is false so we have to scale the letter into the correct pixel size.

                    'Draw in size specified
                    m_Texture.DrawScaled(New RectangleF(x, y, Convert.ToSingle(r.Width * FontScale), Convert.ToSingle(r.Height * FontScale)), New Rectangle(Convert.ToInt32(r.X), Convert.ToInt32(r.Y), Convert.ToInt32(r.Width), Convert.ToInt32(r.Height)), textColor.A, textColor.R, textColor.G, textColor.B, rotationAngle, False)
                End If
            End If

            x += Convert.ToSingle(r.Width * FontScale)
            TotalWidth += Convert.ToSingle(r.Width * FontScale)
        Next

        If measureOnly = False Then
            m_Texture.EndBatch()
        End If

        Return TotalWidth
    End Function

#End Region

#Region " Auto Destructor "
    ''' <summary>
    ''' Only calls the base. The texture is released through ReleaseRenderer, not here.
    ''' </summary>
    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub
#End Region


End Class
