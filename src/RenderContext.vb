Imports SharpDX.Mathematics.Interop

''' <summary>
''' The program's Direct3D9 render context for one window: it owns the device, sized to the
''' window's client area when the context is made, and converts the layout's coordinates into the
''' device's, which differ when the screen is turned by 90 or 270 degrees. The layout sees a
''' screen LayoutWidth() wide and LayoutHeight() high; the device is DeviceWidth() wide and DeviceHeight() high.
''' </summary>
Public Class RenderContext
    Implements IDisposable

    ''' <summary>No Direct3D font is made while this is set; text then goes through other paths.</summary>
    Public Direct3DFontDisabled As Boolean
    ''' <summary>Set by the text renderer when it draws a string.</summary>
    Public TextDrawn As Boolean
    ''' <summary>The texture the text renderer draws under each string; Nothing draws no texture.</summary>
    Public TextBackground As SharpDX.Direct3D9.Texture
    ''' <summary>The global alpha, 0 to 255, that ApplyGlobalAlpha() applies to every alpha given to it.</summary>
    Public GlobalAlpha As Integer = 255

    Private ReadOnly _owner As Control
    Private _device As SharpDX.Direct3D9.Device
    Private _direct3D As SharpDX.Direct3D9.Direct3D
    Private _width As Integer
    Private _height As Integer
    Private _rotation As Integer
    Private _disposed As Boolean

    ''' <summary>
    ''' Makes the device for the client area of owner. If no device can be made, the context is
    ''' still made: Device stays Nothing, IsDeviceValid() is False and Direct3DFontDisabled is set.
    ''' </summary>
    Public Sub New(ByVal owner As Control)
        Me.New(owner, 0)
    End Sub

    ''' <summary>As above, with the screen turned by rotation degrees (0, 90 or 270).</summary>
    Public Sub New(ByVal owner As Control, ByVal rotation As Integer)
        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
        _owner = owner
        Me.Rotation = rotation
        ' A minimised window has an empty client area; the device keeps at least one pixel.
        _width = Math.Max(1, owner.ClientSize.Width)
        _height = Math.Max(1, owner.ClientSize.Height)
        Try
            _direct3D = New SharpDX.Direct3D9.Direct3D()
            _device = New SharpDX.Direct3D9.Device(_direct3D, _width, _height)
            Dim mode As SharpDX.Direct3D9.DisplayMode = Device.GetDisplayMode(0)
            _width = mode.Width
            _height = mode.Height
        Catch
            If _device IsNot Nothing Then _device.Dispose()
            _device = Nothing
            If _direct3D IsNot Nothing Then _direct3D.Dispose()
            _direct3D = Nothing
            Direct3DFontDisabled = True
        End Try
    End Sub

#Region " Devices "

    ''' <summary>The Direct3D9 device, or Nothing when none could be made or after Dispose.</summary>
    Public ReadOnly Property Device As SharpDX.Direct3D9.Device
        Get
            Return _device
        End Get
    End Property

    ''' <summary>
    ''' The Ex view of Device. Assigning a device that was not made as Direct3D9Ex fails with an
    ''' InvalidCastException, which the video player takes to mean "no Direct3D9Ex".
    ''' </summary>
    Public Property Direct3DEx As SharpDX.Direct3D9.DeviceEx

    ''' <summary>The Direct3D11 device sharing textures with Direct3DEx; none is made here.</summary>
    Public Property Device3D11 As SharpDX.Direct3D11.Device

    ''' <summary>The Media Foundation device manager bound to Device3D11; none is made here.</summary>
    Public Property DeviceManager As SharpDX.MediaFoundation.DXGIDeviceManager

    ''' <summary>
    ''' The Direct3D11 device when a Direct3D9Ex device and a Direct3D11 device exist together, so
    ''' that Media Foundation can write frames into textures the Direct3D9 side draws. Nothing
    ''' otherwise, which makes the video controller use its sample grabber.
    ''' </summary>
    Public ReadOnly Property SharedDevice As SharpDX.Direct3D11.Device
        Get
            If Not IsDeviceValid() OrElse Direct3DEx Is Nothing Then Return Nothing
            Return Device3D11
        End Get
    End Property

    ''' <summary>True while the context has a device that can be drawn on.</summary>
    Public Function IsDeviceValid() As Boolean
        Return Not _disposed AndAlso Device IsNot Nothing
    End Function

    ''' <summary>True while the device is valid and its window still exists.</summary>
    Public Function CanDraw() As Boolean
        Return IsDeviceValid() AndAlso Not _owner.IsDisposed
    End Function

    Public Function GetDevice() As SharpDX.Direct3D9.Device
        Return Device
    End Function

#End Region

#Region " Sizes and rotation "

    ''' <summary>How far the screen is turned, clockwise: 0, 90 or 270 degrees.</summary>
    Public Property Rotation As Integer
        Get
            Return _rotation
        End Get
        Set(ByVal value As Integer)
            If value <> 0 AndAlso value <> 90 AndAlso value <> 270 Then Throw New ArgumentOutOfRangeException(NameOf(Rotation), value, "The rotation must be 0, 90 or 270.")
            _rotation = value
        End Set
    End Property

    ''' <summary>True when the layout's axes are the device's axes swapped.</summary>
    Private ReadOnly Property IsTurned As Boolean
        Get
            Return _rotation = 90 OrElse _rotation = 270
        End Get
    End Property

    ''' <summary>The layout width: the device width, or its height when the screen is turned.</summary>
    Public Function LayoutWidth() As Integer
        Return If(IsTurned, _height, _width)
    End Function

    ''' <summary>The layout height: the device height, or its width when the screen is turned.</summary>
    Public Function LayoutHeight() As Integer
        Return If(IsTurned, _width, _height)
    End Function

    ''' <summary>The device width, the extent a 90 degree turn maps layout y across.</summary>
    Public Function DeviceWidth() As Integer
        Return _width
    End Function

    ''' <summary>The device height, the extent a 270 degree turn maps layout x across.</summary>
    Public Function DeviceHeight() As Integer
        Return _height
    End Function

    ''' <summary>The size on the device of a box of the given layout size: swapped when turned.</summary>
    Public Function ToDeviceSize(ByVal size As SizeF) As SizeF
        If IsTurned Then Return New SizeF(size.Height, size.Width)
        Return size
    End Function

    ''' <summary>
    ''' The device top-left corner of the layout box at position with the given size. A 90 degree
    ''' turn maps layout (x, y) to device (DeviceWidth() - y, x), and 270 degrees maps it to (y, DeviceHeight() - x).
    ''' </summary>
    Public Function ToDevicePosition(ByVal position As PointF, ByVal size As SizeF) As PointF
        Select Case _rotation
            Case 90
                Return New PointF(DeviceWidth() - position.Y - size.Height, position.X)
            Case 270
                Return New PointF(position.Y, DeviceHeight() - position.X - size.Width)
            Case Else
                Return position
        End Select
    End Function

    Public Function ToRectangle(ByVal rect As RawRectangle) As Rectangle
        Return Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom)
    End Function

#End Region

#Region " Colours "

    ''' <summary>alpha (0 to 255) scaled by GlobalAlpha, rounded.</summary>
    Public Function ApplyGlobalAlpha(ByVal alpha As Integer) As Integer
        Dim a As Integer = Math.Max(0, Math.Min(255, alpha))
        Dim g As Integer = Math.Max(0, Math.Min(255, GlobalAlpha))
        Return (a * g + 127) \ 255
    End Function

    ''' <summary>The colour as Direct3D takes it.</summary>
    Public Function ToRawColor(ByVal color As System.Drawing.Color) As RawColorBGRA
        Return New RawColorBGRA(color.B, color.G, color.R, color.A)
    End Function

#End Region

#Region " Drawing "

    ''' <summary>
    ''' Draws the source rectangle of texture through sprite into the device box at position with
    ''' size dstSize (both as ToDevicePosition() and ToDeviceSize() give them), turned with the screen. The sprite keeps the
    ''' transform, so text drawn through it at (0, 0) lands in the same box. dst gives the size used
    ''' when dstSize is empty; the state's offsets, when set, limit the part of the source drawn.
    ''' </summary>
    Public Sub DrawTexture(ByVal sprite As SharpDX.Direct3D9.Sprite, ByVal texture As SharpDX.Direct3D9.Texture, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal dstSize As SizeF, ByVal position As PointF, ByVal color As System.Drawing.Color, ByVal state As RenderState)
        DrawTextureRotated(sprite, texture, src, dst, dstSize, New PointF(0.0F, 0.0F), Convert.ToSingle(_rotation * Math.PI / 180.0), position, color, state)
    End Sub

    ''' <summary>
    ''' As DrawTexture, turned by angle radians in all. The part of the angle beyond the screen's own turn
    ''' rotates the box about center, given in source pixels from the source's top-left corner.
    ''' </summary>
    Public Sub DrawTextureRotated(ByVal sprite As SharpDX.Direct3D9.Sprite, ByVal texture As SharpDX.Direct3D9.Texture, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal dstSize As SizeF, ByVal center As PointF, ByVal angle As Single, ByVal position As PointF, ByVal color As System.Drawing.Color, ByVal state As RenderState)
        If sprite Is Nothing Then Throw New ArgumentNullException(NameOf(sprite))
        src = VisibleSource(texture, src, state)
        If src.Width <= 0 OrElse src.Height <= 0 Then Return
        If dstSize.Width <= 0 OrElse dstSize.Height <= 0 Then dstSize = ToDeviceSize(New SizeF(dst.Width, dst.Height))
        If dstSize.Width <= 0 OrElse dstSize.Height <= 0 Then Return
        sprite.Transform = BuildTransform(New SizeF(src.Width, src.Height), dstSize, center, angle, position, False)
        If texture IsNot Nothing Then
            sprite.Draw(texture, ToRawColor(color), New RawRectangle(src.Left, src.Top, src.Right, src.Bottom), Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The part of src inside the texture and, when the state's offsets are set, inside the
    ''' offsets' width and height from the texture's corner.
    ''' </summary>
    Friend Shared Function VisibleSource(ByVal texture As SharpDX.Direct3D9.Texture, ByVal src As Rectangle, ByVal state As RenderState) As Rectangle
        If texture IsNot Nothing Then
            Dim description As SharpDX.Direct3D9.SurfaceDescription = texture.GetLevelDescription(0)
            src = Rectangle.Intersect(src, New Rectangle(0, 0, description.Width, description.Height))
        End If
        If state IsNot Nothing AndAlso state.GetContentWidth() > 0 AndAlso state.GetContentHeight() > 0 Then
            src = Rectangle.Intersect(src, New Rectangle(0, 0, state.GetContentWidth(), state.GetContentHeight()))
        End If
        Return src
    End Function

    ''' <summary>
    ''' The sprite transform that takes a source of srcSize (its top-left corner at the origin) to
    ''' the device box at position with size dstSize, turned with the screen, further rotated about
    ''' center by what angle adds to the screen's turn, upside down when flipVertical is set and
    ''' mirrored left to right when flipHorizontal is set.
    ''' </summary>
    Friend Function BuildTransform(ByVal srcSize As SizeF, ByVal dstSize As SizeF, ByVal center As PointF, ByVal angle As Single, ByVal position As PointF, ByVal flipVertical As Boolean, Optional ByVal flipHorizontal As Boolean = False) As RawMatrix
        ' The box's own size, along the source's axes.
        Dim boxSize As SizeF = ToDeviceSize(dstSize)
        Dim sx As Double = boxSize.Width / srcSize.Width
        Dim sy As Double = boxSize.Height / srcSize.Height

        ' Where the source's top-left corner goes: the device corner that the layout box's top-left
        ' corner is turned onto.
        Dim anchorX As Double = position.X
        Dim anchorY As Double = position.Y
        Select Case _rotation
            Case 90
                anchorX += dstSize.Width
            Case 270
                anchorY += dstSize.Height
        End Select

        Dim screenAngle As Double = _rotation * Math.PI / 180.0
        Dim screenCos As Double = ExactCos(screenAngle)
        Dim screenSin As Double = ExactSin(screenAngle)
        Dim cos As Double = ExactCos(angle)
        Dim sin As Double = ExactSin(angle)

        ' A source point q goes to anchor + Rscreen * c + Rangle * (S * q - c), c being the scaled
        ' centre: the box turns about c by the extra angle, then the whole box turns with the screen.
        Dim cx As Double = sx * center.X
        Dim cy As Double = sy * center.Y
        Dim tx As Double = anchorX + (screenCos * cx - screenSin * cy) - (cos * cx - sin * cy)
        Dim ty As Double = anchorY + (screenSin * cx + screenCos * cy) - (sin * cx + cos * cy)

        ' Upside down: q.y becomes srcHeight - q.y before scaling.
        Dim fy As Double = sy
        If flipVertical Then
            fy = -sy
            tx += -sin * sy * srcSize.Height
            ty += cos * sy * srcSize.Height
        End If

        ' Mirrored: q.x becomes srcWidth - q.x before scaling.
        Dim fx As Double = sx
        If flipHorizontal Then
            fx = -sx
            tx += cos * sx * srcSize.Width
            ty += sin * sx * srcSize.Width
        End If

        ' Row vectors, as Direct3D uses them: x' = x * M11 + y * M21 + M41, y' = x * M12 + y * M22 + M42.
        Dim m As New RawMatrix()
        m.M11 = CSng(cos * fx)
        m.M12 = CSng(sin * fx)
        m.M21 = CSng(-sin * fy)
        m.M22 = CSng(cos * fy)
        m.M33 = 1.0F
        m.M41 = CSng(tx)
        m.M42 = CSng(ty)
        m.M44 = 1.0F
        Return m
    End Function

    ''' <summary>Cosine, exact at whole quarter turns so that turned boxes keep whole pixels.</summary>
    Private Shared Function ExactCos(ByVal radians As Double) As Double
        Dim quarters As Double = radians / (Math.PI / 2.0)
        If Math.Abs(quarters - Math.Round(quarters)) < 0.000001 Then
            Select Case ((CLng(Math.Round(quarters)) Mod 4) + 4) Mod 4
                Case 0 : Return 1.0
                Case 2 : Return -1.0
                Case Else : Return 0.0
            End Select
        End If
        Return Math.Cos(radians)
    End Function

    ''' <summary>Sine, exact at whole quarter turns like ExactCos (a quarter turn before it).</summary>
    Private Shared Function ExactSin(ByVal radians As Double) As Double
        Return ExactCos(radians - Math.PI / 2.0)
    End Function

    ''' <summary>
    ''' Begins a frame on the device, first filling the back buffer with black when clear is set.
    ''' Every BeginFrame is matched by an EndFrame(), which ends the frame and presents it.
    ''' </summary>
    Public Sub BeginFrame(ByVal clear As Boolean)
        If Not IsDeviceValid() Then Throw New ObjectDisposedException(NameOf(RenderContext))
        If clear Then _device.Clear(SharpDX.Direct3D9.ClearFlags.Target, New RawColorBGRA(0, 0, 0, 255), 1.0F, 0)
        _device.BeginScene()
    End Sub

    ''' <summary>Ends the frame BeginFrame began and presents the back buffer in the window.</summary>
    Public Sub EndFrame()
        If Not IsDeviceValid() Then Throw New ObjectDisposedException(NameOf(RenderContext))
        _device.EndScene()
        _device.Present()
    End Sub

#End Region

    ''' <summary>Frees the device; the context is then no longer valid.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Direct3DEx = Nothing
        If _device IsNot Nothing Then
            _device.Dispose()
            _device = Nothing
        End If
        If _direct3D IsNot Nothing Then
            _direct3D.Dispose()
            _direct3D = Nothing
        End If
    End Sub

End Class
