Imports System.Drawing.Text
Imports System.Drawing
Imports Direct3D9 = SharpDX.Direct3D9

''' <summary>
''' Clase encargada de la gestión de creacion de fuentes en modo Texto y 2D
''' </summary>
Partial Friend NotInheritable Class D3DTextRenderer
  ''' <summary>
  ''' Indica si se utiliza la fuente Direct3D en lugar de los caracteres pre-generados
  ''' </summary>
  Dim ModoGL As Boolean = False
  ''' <summary>
  ''' Indica si se desea renderizar manualmente el texto en 3D o no
  ''' </summary>
  Dim RenderManual As Boolean = False

  Dim NombreTexto As String
  Dim TamanoFuente As Single
  Dim EstiloFuente As FontStyle

  ''' <summary>
  '''  Lista de caracteres 3D pre-generados.
  ''' </summary>
  Dim ListaFuentes3D As New ArrayList

  ''' <summary>
  '''  RenderState Estado de renderizado Afecta a como se muestran los gráficos
  ''' </summary>
  Public _options As New RenderState

#Region "   Constructor   "

  ''' <summary>
  '''  Constructor para la fuente de texto
  ''' </summary>
  ''' <param name="fontName">Nombre de la fuente</param>
  ''' <param name="gr">GraphicsContext sobre la que trabajará el sistema de fuentes</param>
  ''' <param name="fo">Referencia al Form principal de la aplicación</param>
  ''' <param name="nombre">Nombre de texto de la fuente</param>
  ''' <param name="tam">Tamaño de la fuente (modo normal)</param>
  ''' <param name="gl">Boolean indicando si se utiliza el modo normal o GL</param>
  ''' <param name="fst">FontStyle con estilo de la fuente</param>
  Sub New(ByVal fontName As String, ByVal gr As RenderContext, ByVal fo As Form, ByVal nombre As String, ByVal tam As Single, ByVal gl As Boolean, ByVal fst As FontStyle)
    Me.New(fontName, gr, fo, nombre, tam, gl, fst, False)

  End Sub

  ''' <summary>
  '''  Constructor para la fuente de texto
  ''' </summary>
  ''' <param name="fontName">Nombre de la fuente</param>
  ''' <param name="gr">GraphicsContext sobre la que trabajará el sistema de fuentes</param>
  ''' <param name="fo">Referencia al Form principal de la aplicación</param>
  ''' <param name="nombre">Nombre de texto de la fuente</param>
  ''' <param name="tam">Tamaño de la fuente (modo normal)</param>
  ''' <param name="gl">Boolean indicando si se utiliza el modo normal o GL</param>
  ''' <param name="fst">FontStyle con estilo de la fuente</param>
  ''' <param name="ManualRender3D">Indica si se desea manejar el render 3D para la fuente en lugar de el control automatizado. </param>
  Sub New(ByVal fontName As String, ByVal gr As RenderContext, ByVal fo As Form, ByVal nombre As String, ByVal tam As Single, ByVal gl As Boolean, ByVal fst As FontStyle, ByVal ManualRender3D As Boolean)
    RenderManual = ManualRender3D
    ModoGL = gl
    sprFlags = Direct3D9.SpriteFlags.AlphaBlend
    contador = 0
    MyGraphicContext = gr
    NombreFuente = StringHelper.FontNameKey(fontName)
    OwnerForm = fo
    NombreTexto = nombre
    TamanoFuente = tam
    EstiloFuente = fst
    LastGlyphSizeList = New ArrayList
    _options = New RenderState()
    ' These offsets of 16 apply only until the first measurement replaces them with the text size.
    _options.SetContentHeight(16)
    _options.SetContentWidth(16)
    _options._autoEnabled = True

    If MyGraphicContext.Direct3DFontDisabled = False Then
      ' The GDI font is 1.25 pixels smaller than requested, while the Direct3D height is 1 larger.
      ' For tam 20 that is 18.75 and 21.
      GdiFont = New Font(fontName, System.Convert.ToSingle(tam - 1.25), fst, GraphicsUnit.Pixel)
      Dim desc As Direct3D9.FontDescription

      desc.Height = System.Convert.ToInt32(tam + 1.0F)
      desc.Italic = False
      desc.CharacterSet = Direct3D9.FontCharacterSet.Ansi
      desc.FaceName = nombre

      desc.MipLevels = 0
      desc.OutputPrecision = Direct3D9.FontPrecision.TrueType
      desc.PitchAndFamily = Direct3D9.FontPitchAndFamily.Default
      desc.Quality = Direct3D9.FontQuality.Antialiased
      ' Only plain Bold maps to a bold weight. Bold combined with Italic, and every other style,
      ' come out Regular, and Italic is always False.
      Select Case fst
        Case FontStyle.Regular
          desc.Weight = Direct3D9.FontWeight.Regular
        Case FontStyle.Bold
          desc.Weight = Direct3D9.FontWeight.Bold
        Case Else
          desc.Weight = Direct3D9.FontWeight.Regular
      End Select

      MyD3DFont = New Direct3D9.Font(gr.GetDevice(), desc)
      FontSprite = New Direct3D9.Sprite(gr.GetDevice())
      Ancho = MyGraphicContext.GetDevice().GetDisplayMode(0).Width
      Alto = MyGraphicContext.GetDevice().GetDisplayMode(0).Height
    Else
      Ancho = OwnerForm.ClientSize.Width
      Alto = OwnerForm.ClientSize.Height
    End If


    ReiniciarDevice = False


  End Sub
  ''' <summary>
  '''  Constructor para la fuente de texto
  ''' </summary>
  ''' <param name="prv">PrivateFontCollection familia a buscar en la coleccion privada</param>
  ''' <param name="fontName">Nombre de la Familia de fuente a buscar en la colección de fuentes privada</param>
  ''' <param name="gr">GraphicsContext sobre la que trabajará el sistema de fuentes</param>
  ''' <param name="fo">Referencia al Form principal de la aplicación</param>
  ''' <param name="nombre">Nombre de texto de la fuente</param>
  ''' <param name="tam">Tamaño de la fuente (modo normal)</param>
  ''' <param name="gl">Boolean indicando si se utiliza el modo normal o GL</param>
  ''' <param name="fst">FontStyle con estilo de la fuente</param>
  Sub New(ByRef prv As System.Drawing.Text.PrivateFontCollection, ByVal fontName As String, ByVal gr As RenderContext, ByVal fo As Form, ByVal nombre As String, ByVal tam As Single, ByVal gl As Boolean, ByVal fst As FontStyle)
    Me.New(prv, fontName, gr, fo, nombre, tam, gl, fst, False)
  End Sub
  ''' <summary>
  '''  Constructor para la fuente de texto
  ''' </summary>
  ''' <param name="prv">PrivateFontCollection familia a buscar en la coleccion privada</param>
  ''' <param name="fontName">Nombre de la Familia de fuente a buscar en la colección de fuentes privada</param>
  ''' <param name="gr">GraphicsContext sobre la que trabajará el sistema de fuentes</param>
  ''' <param name="fo">Referencia al Form principal de la aplicación</param>
  ''' <param name="nombre">Nombre de texto de la fuente</param>
  ''' <param name="tam">Tamaño de la fuente (modo normal)</param>
  ''' <param name="gl">Boolean indicando si se utiliza el modo normal o GL</param>
  ''' <param name="fst">FontStyle con estilo de la fuente</param>
  ''' <param name="ManualRender3D">Indica si se desea manejar el render 3D para la fuente en lugar de el control automatizado. </param>
  Sub New(ByRef prv As System.Drawing.Text.PrivateFontCollection, ByVal fontName As String, ByVal gr As RenderContext, ByVal fo As Form, ByVal nombre As String, ByVal tam As Single, ByVal gl As Boolean, ByVal fst As FontStyle, ByVal ManualRender3D As Boolean)
    ModoGL = gl
    RenderManual = ManualRender3D


    NombreTexto = nombre
    TamanoFuente = tam

    EstiloFuente = fst
    sprFlags = Direct3D9.SpriteFlags.AlphaBlend
    _options = New RenderState()
    _options.SetContentHeight(16)
    _options.SetContentWidth(16)
    _options._autoEnabled = True

    contador = 0
    If prv IsNot Nothing Then
      For Each item As System.Drawing.FontFamily In prv.Families

        ' Names are compared only after both pass through the same StringHelper calls. If several
        ' families match, the last one is kept.
        If StringHelper.FontNameKey(StringHelper.TrimmedText(item.Name)) = StringHelper.FontNameKey(StringHelper.TrimmedText(nombre)) Then GdiFont = New Font(item, System.Convert.ToSingle(tam - 1.25), fst, GraphicsUnit.Pixel)

      Next
    End If
    ' If no private family matched, the installed font named nombre is used at tam+1. For tam 20
    ' that is 21 rather than 18.75.
    If GdiFont Is Nothing Then GdiFont = New Font(nombre, tam + 1, fst, GraphicsUnit.Pixel)

    MyGraphicContext = gr
    NombreFuente = StringHelper.FontNameKey(fontName)


    OwnerForm = fo

    LastGlyphSizeList = New ArrayList


    If MyGraphicContext.Direct3DFontDisabled = False Then
        Try

          Dim desc As New Direct3D9.FontDescription()
          ' The height follows the GDI font, not tam. With a private match at tam 20 it is 20, and
          ' with the installed fallback it is 22.
          desc.Height = System.Convert.ToInt32(GdiFont.Size + 1.0F)
          desc.Italic = False
          desc.CharacterSet = Direct3D9.FontCharacterSet.Ansi
          desc.FaceName = GdiFont.Name
          desc.MipLevels = 0
          desc.OutputPrecision = Direct3D9.FontPrecision.TrueType
          desc.PitchAndFamily = Direct3D9.FontPitchAndFamily.Default
          desc.Quality = Direct3D9.FontQuality.Antialiased
          Select Case fst
            Case FontStyle.Regular
              desc.Weight = Direct3D9.FontWeight.Regular
            Case FontStyle.Bold
              desc.Weight = Direct3D9.FontWeight.Bold
            Case Else
              desc.Weight = Direct3D9.FontWeight.Regular
          End Select

          MyD3DFont = New Direct3D9.Font(gr.GetDevice(), desc)

        Catch

          GdiFont.Dispose()
          GdiFont = Nothing
          GdiFont = New Font(nombre, tam + 1, fst, GraphicsUnit.Pixel)
          Dim desc2 As New Direct3D9.FontDescription()

          desc2.Height = System.Convert.ToInt32(GdiFont.Size + 1.0F)
          desc2.Italic = False
          desc2.CharacterSet = Direct3D9.FontCharacterSet.Ansi
          desc2.FaceName = GdiFont.Name
          desc2.MipLevels = 0
          desc2.OutputPrecision = Direct3D9.FontPrecision.TrueType
          desc2.PitchAndFamily = Direct3D9.FontPitchAndFamily.Default
          desc2.Quality = Direct3D9.FontQuality.Antialiased
          Select Case fst
            Case FontStyle.Regular
              desc2.Weight = Direct3D9.FontWeight.Regular
            Case FontStyle.Bold
              desc2.Weight = Direct3D9.FontWeight.Bold
            Case Else
              desc2.Weight = Direct3D9.FontWeight.Regular
          End Select

          MyD3DFont = New Direct3D9.Font(gr.GetDevice(), desc2)
        End Try

      FontSprite = New Direct3D9.Sprite(gr.GetDevice())
      Ancho = MyGraphicContext.GetDevice().GetDisplayMode(0).Width
      Alto = MyGraphicContext.GetDevice().GetDisplayMode(0).Height
    Else

      Ancho = OwnerForm.ClientSize.Width
      Alto = OwnerForm.ClientSize.Height

    End If
    ReiniciarDevice = False

  End Sub

#End Region

  ''' <summary>
  ''' Función que da el tamaño de la cadena de texto a pintar
  ''' </summary>
  ''' <param name="pTexto">Texto a medir</param>
  ''' <returns>Tamaño de la cadena en un rectángulo</returns>
  Public Function MeasureText(ByVal pTexto As String) As System.Drawing.Rectangle

    ' Empty text returns a 1x1 box rather than zero, so a caller dividing by the height never
    ' divides by zero.
    If MyGraphicContext.Direct3DFontDisabled OrElse pTexto = "" Then Return New Rectangle(0, 0, 1, 1)
    ' Repeating the same text returns the last result without scanning the list.
    If UltimoTextoMedido = pTexto Then
      Return LastMeasuredBounds
    End If

    For Each cachedMeasure As MeasuredText In LastGlyphSizeList
      If pTexto = cachedMeasure.SourceText Then
        LastMeasuredBounds = cachedMeasure.TextExtent
        UltimoTextoMedido = pTexto
        Return cachedMeasure.TextExtent
      End If
    Next
    ' At most 201 measures are kept. Once the list exceeds 200, the oldest added entry is dropped,
    ' and cache hits do not move an entry.
    If LastGlyphSizeList.Count > 200 Then
      LastGlyphSizeList.RemoveAt(0)
    End If
    Dim rtn = MyGraphicContext.ToRectangle(MyD3DFont.MeasureText(Nothing, pTexto, Direct3D9.FontDrawFlags.Left))
    Dim newMeasure As MeasuredText
    newMeasure.TextExtent = rtn
    newMeasure.SourceText = pTexto
    LastMeasuredBounds = newMeasure.TextExtent
    UltimoTextoMedido = pTexto
    LastGlyphSizeList.Add(newMeasure)
    Return rtn
  End Function

  Public Function DrawPixelText(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Integer, ByVal centrar As Boolean, ByVal colorTexto As Color) As Integer
    Return RenderText(texto, x, y, altura, centrar, colorTexto, 1.0F, False, False, 0.0F, False)
  End Function

  Public Function DrawPixelTextAligned(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Integer, ByVal centrar As Boolean, ByVal colorTexto As Color) As Integer
    Return RenderText(texto, x, y, altura, centrar, colorTexto, 1.0F, False, True, 0.0F, False)
  End Function

  Public Function DrawText(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Single, ByVal centrar As Boolean, ByVal colorTexto As Color) As Integer
    Return RenderText(texto, x, y, altura, centrar, colorTexto, 1.0F, False, True, 0.0F, False)
  End Function

  Public Function DrawTextAlpha(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Single, ByVal centrar As Boolean, ByVal alpha As Byte) As Integer
    ' Always white; only the alpha varies.
    Return RenderText(texto, x, y, altura, centrar, Color.FromArgb(alpha, 255, 255, 255), 1.0F, False, True, 0.0F, False)
  End Function

  Public Function DrawScaledText(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Single, ByVal centrar As Boolean, ByVal colorTexto As Color, ByVal escala As Single, ByVal soloMedir As Boolean) As Integer
    Return RenderText(texto, x, y, altura, centrar, colorTexto, escala, soloMedir, True, 0.0F, False)
  End Function

  ''' <summary>
  ''' Pinta el texto y devuelve el ancho ocupado
  ''' </summary>
  Public Function RenderText(ByVal texto As String, ByVal x As Single, ByVal y As Single, ByVal altura As Single, ByVal centrar As Boolean, ByVal colorTexto As Color, ByVal escala As Single, ByVal soloMedir As Boolean, ByVal manual As Boolean, ByVal angulo As Single, ByVal rotar As Boolean) As Integer
    If Not ModoGL Then
      ' Off the Direct3D font path the height is rounded to a whole number, so it can match the
      ' integer SizeKey of each atlas. For example, 15.6 becomes 16.
      altura = CInt(altura)
    End If

    If altura < 2.0F Then
      Return 0
    ElseIf texto = "" Then
      Return 0
    ElseIf Not MyGraphicContext.CanDraw() Then
      Return 0
    ElseIf MyGraphicContext.Direct3DFontDisabled Then
      Return 0
    End If

    Dim limite As Integer = 24
    ' The cut-off for atlas glyphs starts at 24 and doubles at each threshold of LayoutWidth() times LayoutHeight()
    ' that is reached. A product of 2,000,000 gives 48, and 5,000,000 gives 96.
    If MyGraphicContext.LayoutWidth() * MyGraphicContext.LayoutHeight() >= 1040400 Then
      limite = limite * 2
    End If
    If MyGraphicContext.LayoutWidth() * MyGraphicContext.LayoutHeight() >= 4161600 Then
      limite = limite * 2
    End If
    If MyGraphicContext.LayoutWidth() * MyGraphicContext.LayoutHeight() >= 16646400 Then
      limite = limite * 2
    End If

    ' Heights under the cut-off use a cached atlas while ModoGL is off. Any other call sets ModoGL
    ' and frees every atlas. ModoGL is never cleared afterwards, so this instance stays on the
    ' Direct3D font path.
    If altura < limite And Not ModoGL Then
      Dim atlas As FontAtlas = Nothing
      ' In manual mode the first atlas is used whatever its size, so one atlas serves every
      ' height.
      If RenderManual Then
        For Each entrada As SizedFontEntry In ListaFuentes3D
          atlas = entrada.Surface
          Exit For
        Next
      Else
        For Each entrada As SizedFontEntry In ListaFuentes3D
          If entrada.SizeKey = altura Then
            atlas = entrada.Surface
            Exit For
          End If
        Next
      End If

      If atlas Is Nothing Then
        ' Past 75 cached sizes no new atlas is built. Instead every atlas is released and the call
        ' falls through with atlas still Nothing, so this text is drawn by the Direct3D font.
        If ListaFuentes3D.Count > 75 Then
          ModoGL = True
          Dim ultimo As Integer = ListaFuentes3D.Count - 1
          ' The upper bound is fixed before the loop starts, and index 0 is removed each pass, so
          ' every entry is released exactly once.
          For indice As Integer = 0 To ultimo
            atlas = CType(ListaFuentes3D(0), SizedFontEntry).Surface
            atlas.ReleaseRenderer()
            atlas = Nothing
            ListaFuentes3D.RemoveAt(0)
          Next
          ListaFuentes3D.Clear()
        Else
          Dim usarCache As Boolean = True
          ' The atlas is built at the rounded height, the same value stored as its SizeKey, so
          ' later calls at that height find it.
          atlas = New FontAtlas(GdiFont, NombreTexto, altura, GdiFont.Bold, 255, 255, 255, 255, False, False, usarCache, MyGraphicContext)
          Dim entradaNueva As SizedFontEntry
          entradaNueva.SizeKey = System.Convert.ToInt32(altura)
          entradaNueva.Surface = atlas
          ListaFuentes3D.Add(entradaNueva)
        End If
      End If

      If atlas IsNot Nothing Then
        Return System.Convert.ToInt32(atlas.DrawText(texto, x, y, altura, centrar, colorTexto, soloMedir, angulo, rotar))
      End If
    Else
      ModoGL = True
      Dim ultimo As Integer = ListaFuentes3D.Count - 1
      If ultimo >= 0 Then
        For indice As Integer = 0 To ultimo
          CType(ListaFuentes3D(0), SizedFontEntry).Surface.ReleaseRenderer()
          ListaFuentes3D.RemoveAt(0)
        Next
        ListaFuentes3D.Clear()
      End If
    End If

    MyGraphicContext.TextDrawn = True
    ' Any nonzero angle takes the explicit rotation path, even when rotar was passed as False.
    If angulo <> 0.0F Then
      rotar = True
    End If
    colorTexto = Color.FromArgb(MyGraphicContext.ApplyGlobalAlpha(colorTexto.A), colorTexto.R, colorTexto.G, colorTexto.B)
    ' Text is measured again only when it differs from the last text drawn, or when only
    ' measuring. Otherwise LastDrawnBounds keeps the size from the earlier call.
    If UltimoTextoPintado <> texto OrElse soloMedir Then
      LastDrawnBounds = MeasureText(texto)
      _options.SetContentWidth(LastDrawnBounds.Width)
      _options.SetContentHeight(LastDrawnBounds.Height)
      If soloMedir Then
        ' A measure-only call returns before Begin, so the sprite is never left open. The width is
        ' scaled to the requested height: a 120x20 measure at height 30 returns 180.
        Return System.Convert.ToInt32(LastDrawnBounds.Width * (altura / LastDrawnBounds.Height))
      End If
      UltimoTextoPintado = texto
    End If

    FontSprite.Begin(Direct3D9.SpriteFlags.AlphaBlend)
    If centrar Then
      ' Centring moves x left by half the scaled width and y up by height/1.5. At height 30 that
      ' is 90 and 20 for the 180-wide text above.
      x = x - System.Convert.ToInt32(LastDrawnBounds.Width * (altura / LastDrawnBounds.Height) / 2.0F)
      y = y - System.Convert.ToInt32(altura / 1.5)
    End If
    Dim tamanoDestino As SizeF = MyGraphicContext.ToDeviceSize(New SizeF(System.Convert.ToInt32(LastDrawnBounds.Width * (altura / LastDrawnBounds.Height)), altura))
    Dim posicion As PointF = MyGraphicContext.ToDevicePosition(New PointF(x, y), New SizeF(System.Convert.ToInt32(LastDrawnBounds.Width * (altura / LastDrawnBounds.Height)), altura))
    If escala <> 1.0F Then
      Dim escalado As SizeF = tamanoDestino
      escalado.Width = escalado.Width * escala
      escalado.Height = escalado.Height * escala
      ' Scaling is kept about the centre. A 180x30 box at scale 1.5 becomes 270x45, so the
      ' position moves left 45 and up 7.5.
      Dim desplazamientoX As Single = (escalado.Width - tamanoDestino.Width) / 2.0F
      Dim desplazamientoY As Single = (escalado.Height - tamanoDestino.Height) / 2.0F
      posicion.X = posicion.X - desplazamientoX
      posicion.Y = posicion.Y - desplazamientoY
      tamanoDestino.Width = escalado.Width
      tamanoDestino.Height = escalado.Height
    End If

    ' At 90 or 270 with no explicit angle, a fixed quarter turn (pi/2 or 3pi/2 radians) is applied
    ' about the origin (0,0).
    If MyGraphicContext.Rotation = 90 And Not rotar Then
      Dim temporal As Single = x
      x = MyGraphicContext.DeviceWidth() - y
      y = temporal
      MyGraphicContext.DrawTextureRotated(FontSprite, MyGraphicContext.TextBackground, New Rectangle(0, 0, LastDrawnBounds.Width, LastDrawnBounds.Height), New Rectangle(System.Convert.ToInt32(posicion.X), System.Convert.ToInt32(posicion.Y), LastDrawnBounds.Width, LastDrawnBounds.Height), tamanoDestino, New PointF(0.0F, 0.0F), System.Convert.ToSingle(Math.PI / 2), posicion, Color.White, _options)
    ElseIf MyGraphicContext.Rotation = 270 And Not rotar Then
      Dim temporal As Single = x
      x = y
      y = MyGraphicContext.DeviceHeight() - temporal
      MyGraphicContext.DrawTextureRotated(FontSprite, MyGraphicContext.TextBackground, New Rectangle(0, 0, LastDrawnBounds.Width, LastDrawnBounds.Height), New Rectangle(System.Convert.ToInt32(posicion.X), System.Convert.ToInt32(posicion.Y), LastDrawnBounds.Width, LastDrawnBounds.Height), tamanoDestino, New PointF(0.0F, 0.0F), System.Convert.ToSingle(3 * Math.PI / 2), posicion, Color.White, _options)
    ElseIf rotar Then
      ' An explicit angle in degrees gets the 90 or 270 offset added, then becomes radians through
      ' pi/180. It turns about the centre of the measured text, so 30 at 90 gives 120 degrees,
      ' about 2.094 radians.
      If MyGraphicContext.Rotation = 90 Then
        angulo = angulo + 90.0F
      End If
      If MyGraphicContext.Rotation = 270 Then
        angulo = angulo + 270.0F
      End If
      MyGraphicContext.DrawTextureRotated(FontSprite, MyGraphicContext.TextBackground, New Rectangle(0, 0, LastDrawnBounds.Width, LastDrawnBounds.Height), New Rectangle(System.Convert.ToInt32(posicion.X), System.Convert.ToInt32(posicion.Y), LastDrawnBounds.Width, LastDrawnBounds.Height), tamanoDestino, New PointF(System.Convert.ToSingle(LastDrawnBounds.Width / 2), System.Convert.ToSingle(LastDrawnBounds.Height / 2)), System.Convert.ToSingle(angulo * (Math.PI / 180)), posicion, Color.White, _options)
    Else
      MyGraphicContext.DrawTexture(FontSprite, MyGraphicContext.TextBackground, New Rectangle(0, 0, LastDrawnBounds.Width, LastDrawnBounds.Height), New Rectangle(System.Convert.ToInt32(posicion.X), System.Convert.ToInt32(posicion.Y), LastDrawnBounds.Width, LastDrawnBounds.Height), tamanoDestino, posicion, Color.White, _options)
    End If
    MyD3DFont.DrawText(FontSprite, texto, 0, 0, MyGraphicContext.ToRawColor(colorTexto))
    FontSprite.End()
    Return System.Convert.ToInt32(LastDrawnBounds.Width * (altura / LastDrawnBounds.Height))
  End Function

  ''' <summary>
  ''' Libera los recursos de la fuente
  ''' </summary>
  Public Sub Dispose3()
    If FontSprite IsNot Nothing Then
      FontSprite.Dispose()
      FontSprite = Nothing
    End If
    If MyD3DFont IsNot Nothing Then
      MyD3DFont.Dispose()
      MyD3DFont = Nothing
    End If
    If _options IsNot Nothing Then
      _options.ResetDefaults()
      _options = Nothing
    End If
    Try
      ' Each atlas is released inside its own Try, so one failure does not stop the rest from
      ' being released.
      For Each entrada As SizedFontEntry In ListaFuentes3D
        Try
          entrada.Surface.ReleaseRenderer()
        Catch
        End Try
        Try
          entrada.Surface = Nothing
        Catch
        End Try
      Next
    Catch
    End Try
    Try
      ListaFuentes3D.Clear()
    Catch ex As Exception
    End Try
    If GdiFont IsNot Nothing Then
      GdiFont.Dispose()
      GdiFont = Nothing
    End If
  End Sub

#Region "        PRIVADOS"

  ''' <summary>
  ''' Nombre de la fuente que utilizaremos para generar los glifos
  ''' </summary>
  Dim NombreFuente As String
  Private UltimoTextoMedido As String
  Private UltimoTextoPintado As String

  ''' <summary>
  ''' Kept in an ArrayList, so reading an entry yields a copy. SizeKey is the whole-number height
  ''' the atlas was built for.
  ''' </summary>
  Private Structure SizedFontEntry
    Dim Surface As FontAtlas
    Dim SizeKey As Integer
  End Structure

  ''' <summary>
  '''  Graphics Context utilizado por la clase
  ''' </summary>
  Dim MyGraphicContext As RenderContext
  ''' <summary>
  ''' Fuente 3D Directx
  ''' </summary>
  Dim MyD3DFont As Direct3D9.Font
  ''' <summary>
  ''' Sprite para el renderizado de los caracteres 
  ''' </summary>
  Dim FontSprite As Direct3D9.Sprite
  ''' <summary>
  ''' Sprite flags
  ''' </summary>
  Dim sprFlags As Direct3D9.SpriteFlags
  ''' <summary>
  '''  Contador de errores
  ''' </summary>
  Dim contador As Integer

  Dim Ancho As Integer
  Dim Alto As Integer
  Dim ReiniciarDevice As Boolean
  ''' <summary>
  ''' Lista de tamaños de texto ya medidos
  ''' </summary>
  Dim LastGlyphSizeList As ArrayList
#End Region
End Class
