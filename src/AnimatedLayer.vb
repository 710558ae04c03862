Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports SharpDX.Mathematics.Interop

''' <summary>
''' A picture the render context draws: a Direct3D9 texture of 32-bit BGRA pixels, made from an
''' image file, from a Bitmap, or blank at a RenderState's size for video frames. Its pixels can be
''' locked for frame copies and read back with ToBitmap.
''' </summary>
Public Class AnimatedLayer
    Implements IDisposable

    ''' <summary>The texture drawn for this layer. The VMR presenter may hand it another one.</summary>
    Public m_Surface As SharpDX.Direct3D9.Texture

    Private ReadOnly _context As RenderContext
    Private ReadOnly _state As RenderState
    Private ReadOnly _surface As LayerSurface = New LayerSurface(Me)
    ''' <summary>The frames of an animated picture, their textures and their display times in ms.</summary>
    Private ReadOnly _frames As New List(Of SharpDX.Direct3D9.Texture)
    Private ReadOnly _frameDelays As New List(Of Integer)
    Private ReadOnly _animationClock As Stopwatch = Stopwatch.StartNew()
    Private _sprite As SharpDX.Direct3D9.Sprite
    Private _batchDepth As Integer
    Private _lockedTexture As SharpDX.Direct3D9.Texture
    Private _lockedPointer As IntPtr
    Private _lockedPitch As Integer

    ''' <summary>
    ''' The flags the drawing and the video copy keep on the layer, and its size. While UpsideDown is set
    ''' DrawScaled() draws the layer upside down (the sample-grabber copy sets it before every frame, its
    ''' frames arriving bottom-up); while MirroredLeftRight is set DrawScaled() mirrors it left to
    ''' right. InvertUpsideDownOnce asks the caller to invert UpsideDown for a single draw. LayerWidth and
    ''' LayerHeight are the layer's width and height.
    ''' </summary>
    Public NotInheritable Class LayerSurface
        Private ReadOnly _layer As AnimatedLayer
        Public InvertUpsideDownOnce As Boolean
        Public UpsideDown As Boolean
        Public MirroredLeftRight As Boolean

        Friend Sub New(ByVal layer As AnimatedLayer)
            _layer = layer
        End Sub

        Public ReadOnly Property LayerWidth As Integer
            Get
                Return _layer.State.GetContentWidth()
            End Get
        End Property

        Public ReadOnly Property LayerHeight As Integer
            Get
                Return _layer.State.GetContentHeight()
            End Get
        End Property
    End Class

#Region " Constructors "

    ''' <summary>A layer holding a copy of the bitmap's pixels, at its size.</summary>
    Public Sub New(ByVal bitmap As Bitmap, ByVal context As RenderContext)
        If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))
        _context = CheckContext(context)
        _state = StateOfSize(bitmap.Width, bitmap.Height)
        m_Surface = NewTexture(context, bitmap.Width, bitmap.Height, False, False)
        CopyFromBitmap(bitmap)
    End Sub

    ''' <summary>A layer holding the picture in the image file (its first frame, if animated).</summary>
    Public Sub New(ByVal path As String, ByVal context As RenderContext)
        If String.IsNullOrEmpty(path) Then Throw New ArgumentNullException(NameOf(path))
        _context = CheckContext(context)
        ' The file is read through a stream, so it is not held open once the layer is made.
        Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), image As New Bitmap(stream)
            _state = StateOfSize(image.Width, image.Height)
            m_Surface = NewTexture(context, image.Width, image.Height, False, False)
            CopyFromBitmap(image)
        End Using
    End Sub

    ''' <summary>
    ''' A layer holding the picture in the image file, its texture made as for a blank layer (see
    ''' below). An animated picture (a GIF of several frames) keeps every frame: IsAnimated is then set
    ''' and each draw shows the frame due at that moment, looping.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal context As RenderContext, ByVal mipmaps As Boolean, ByVal renderTarget As Boolean)
        If String.IsNullOrEmpty(path) Then Throw New ArgumentNullException(NameOf(path))
        _context = CheckContext(context)
        Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), image As New Bitmap(stream)
            _state = StateOfSize(image.Width, image.Height)
            Dim count As Integer = 1
            If Array.IndexOf(image.FrameDimensionsList, FrameDimension.Time.Guid) >= 0 Then count = Math.Max(1, image.GetFrameCount(FrameDimension.Time))
            For index As Integer = 0 To count - 1
                If count > 1 Then image.SelectActiveFrame(FrameDimension.Time, index)
                m_Surface = NewTexture(context, image.Width, image.Height, mipmaps, renderTarget)
                CopyFromBitmap(image)
                _frames.Add(m_Surface)
                _frameDelays.Add(FrameDelay(image, index))
            Next
            m_Surface = _frames(0)
        End Using
    End Sub

    ''' <summary>
    ''' The display time in ms of frame index of an animated picture, from its frame delay tag
    ''' (hundredths of a second per frame); 100 ms where the tag is missing or zero.
    ''' </summary>
    Private Shared Function FrameDelay(ByVal image As Bitmap, ByVal index As Integer) As Integer
        Try
            Dim delays As Byte() = image.GetPropertyItem(&H5100).Value
            If delays IsNot Nothing AndAlso delays.Length >= (index + 1) * 4 Then
                Dim hundredths As Integer = BitConverter.ToInt32(delays, index * 4)
                If hundredths > 0 Then Return hundredths * 10
            End If
        Catch
        End Try
        Return 100
    End Function

    ''' <summary>True when the layer holds an animated picture of several frames.</summary>
    Public ReadOnly Property IsAnimated As Boolean
        Get
            Return _frames.Count > 1
        End Get
    End Property

    ''' <summary>Makes the frame of an animated picture that is due now the texture drawn.</summary>
    Private Sub SelectDueFrame()
        If _frames.Count < 2 Then Return
        Dim total As Long = 0
        For Each delay As Integer In _frameDelays
            total += delay
        Next
        Dim due As Long = _animationClock.ElapsedMilliseconds Mod total
        For index As Integer = 0 To _frames.Count - 1
            due -= _frameDelays(index)
            If due < 0 Then
                m_Surface = _frames(index)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' A blank (transparent black) layer of state.GetContentWidth() by state.GetContentHeight() pixels, which
    ''' keeps state as its own. mipmaps gives the texture its full chain of smaller levels;
    ''' renderTarget makes it a render target, which StretchRectangle copies into.
    ''' </summary>
    Public Sub New(ByVal state As RenderState, ByVal context As RenderContext, ByVal mipmaps As Boolean, ByVal renderTarget As Boolean)
        If state Is Nothing Then Throw New ArgumentNullException(NameOf(state))
        _context = CheckContext(context)
        _state = state
        m_Surface = NewTexture(context, state.GetContentWidth(), state.GetContentHeight(), mipmaps, renderTarget)
    End Sub

    ''' <summary>A 32-bit ARGB texture; mipmaps gives it its full chain of smaller levels, renderTarget makes it a render target.</summary>
    Private Shared Function NewTexture(ByVal context As RenderContext, ByVal width As Integer, ByVal height As Integer, ByVal mipmaps As Boolean, ByVal renderTarget As Boolean) As SharpDX.Direct3D9.Texture
        Return New SharpDX.Direct3D9.Texture(context.Device, width, height, If(mipmaps, 0, 1), If(renderTarget, SharpDX.Direct3D9.Usage.RenderTarget, SharpDX.Direct3D9.Usage.None), SharpDX.Direct3D9.Format.A8R8G8B8, If(renderTarget, SharpDX.Direct3D9.Pool.Default, SharpDX.Direct3D9.Pool.Managed))
    End Function

    Private Shared Function CheckContext(ByVal context As RenderContext) As RenderContext
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        If Not context.IsDeviceValid() Then Throw New InvalidOperationException("The render context has no Direct3D device.")
        Return context
    End Function

    Private Shared Function StateOfSize(ByVal width As Integer, ByVal height As Integer) As RenderState
        Dim state As New RenderState()
        state.SetContentWidth(width)
        state.SetContentHeight(height)
        Return state
    End Function

    ''' <summary>Copies the bitmap's pixels, as 32-bit ARGB, into the texture's top level.</summary>
    Private Sub CopyFromBitmap(ByVal bitmap As Bitmap)
        Dim bounds As New Rectangle(0, 0, bitmap.Width, bitmap.Height)
        Dim converted As Bitmap = Nothing
        Dim source As Bitmap = bitmap
        If bitmap.PixelFormat <> PixelFormat.Format32bppArgb Then
            ' Other formats (24-bit, indexed, ...) are drawn into a 32-bit ARGB copy first.
            converted = New Bitmap(bitmap.Width, bitmap.Height, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(converted)
                g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.Half
                g.DrawImage(bitmap, bounds, 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel)
            End Using
            source = converted
        End If
        Try
            Dim bits As BitmapData = source.LockBits(bounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                Dim data As SharpDX.DataRectangle = m_Surface.LockRectangle(0, SharpDX.Direct3D9.LockFlags.None)
                Try
                    CopyRows(bits.Scan0, bits.Stride, data.DataPointer, data.Pitch, bitmap.Width * 4, bitmap.Height)
                Finally
                    m_Surface.UnlockRectangle(0)
                End Try
            Finally
                source.UnlockBits(bits)
            End Try
        Finally
            If converted IsNot Nothing Then converted.Dispose()
        End Try
    End Sub

    ''' <summary>Copies rowBytes bytes of each of rows rows between two pitched buffers.</summary>
    Private Shared Sub CopyRows(ByVal source As IntPtr, ByVal sourcePitch As Integer, ByVal destination As IntPtr, ByVal destinationPitch As Integer, ByVal rowBytes As Integer, ByVal rows As Integer)
        Dim row(rowBytes - 1) As Byte
        For y As Integer = 0 To rows - 1
            Marshal.Copy(IntPtr.Add(source, y * sourcePitch), row, 0, rowBytes)
            Marshal.Copy(row, 0, IntPtr.Add(destination, y * destinationPitch), rowBytes)
        Next
    End Sub

#End Region

#Region " State and surfaces "

    ''' <summary>The layer's RenderState: its size in GetContentWidth() and GetContentHeight().</summary>
    Public ReadOnly Property State As RenderState
        Get
            Return _state
        End Get
    End Property

    ''' <summary>The flags and the size kept on the layer; see LayerSurface.</summary>
    Public ReadOnly Property SurfaceInfo As LayerSurface
        Get
            Return _surface
        End Get
    End Property

    ''' <summary>The top level of the layer's texture.</summary>
    Public Function GetSurface() As SharpDX.Direct3D9.Surface
        If m_Surface Is Nothing Then Throw New ObjectDisposedException(NameOf(AnimatedLayer))
        Return m_Surface.GetSurfaceLevel(0)
    End Function

    ''' <summary>The same surface, as the VMR presenter hands it to the video renderer.</summary>
#End Region

#Region " Pixels "

    ''' <summary>
    ''' Locks the top level of the texture and returns its memory: 32-bit BGRA rows, pitch times
    ''' height bytes in all. UnlockBuffer must follow.
    ''' </summary>
    Public Function LockBuffer() As FrameBuffer
        If m_Surface Is Nothing Then Throw New ObjectDisposedException(NameOf(AnimatedLayer))
        If _lockedTexture IsNot Nothing Then Throw New InvalidOperationException("The layer is already locked.")
        Dim data As SharpDX.DataRectangle = m_Surface.LockRectangle(0, SharpDX.Direct3D9.LockFlags.None)
        _lockedTexture = m_Surface
        _lockedPointer = data.DataPointer
        _lockedPitch = data.Pitch
        Return New FrameBuffer(data.DataPointer, CLng(data.Pitch) * m_Surface.GetLevelDescription(0).Height)
    End Function

    ''' <summary>Ends the lock LockBuffer took.</summary>
    Public Sub UnlockBuffer()
        If _lockedTexture Is Nothing Then Throw New InvalidOperationException("The layer is not locked.")
        Dim texture As SharpDX.Direct3D9.Texture = _lockedTexture
        _lockedTexture = Nothing
        _lockedPointer = IntPtr.Zero
        _lockedPitch = 0
        texture.UnlockRectangle(0)
    End Sub

    ''' <summary>A new 32-bit ARGB bitmap holding the pixels of the texture's top level, as stored.</summary>
    Public Function ToBitmap() As Bitmap
        If m_Surface Is Nothing Then Throw New ObjectDisposedException(NameOf(AnimatedLayer))
        Dim description As SharpDX.Direct3D9.SurfaceDescription = m_Surface.GetLevelDescription(0)
        Dim result As New Bitmap(description.Width, description.Height, PixelFormat.Format32bppArgb)
        Dim bits As BitmapData = result.LockBits(New Rectangle(0, 0, description.Width, description.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Try
            If _lockedTexture Is m_Surface Then
                ' Already locked through LockBuffer: read the locked memory.
                CopyRows(_lockedPointer, _lockedPitch, bits.Scan0, bits.Stride, description.Width * 4, description.Height)
            Else
                Dim data As SharpDX.DataRectangle = m_Surface.LockRectangle(0, SharpDX.Direct3D9.LockFlags.ReadOnly)
                Try
                    CopyRows(data.DataPointer, data.Pitch, bits.Scan0, bits.Stride, description.Width * 4, description.Height)
                Finally
                    m_Surface.UnlockRectangle(0)
                End Try
            End If
        Finally
            result.UnlockBits(bits)
        End Try
        Return result
    End Function

#End Region

#Region " Drawing "

    ''' <summary>Begins a batch of draws through the layer's sprite. Batches may nest; EndBatch() ends one.</summary>
    Public Sub BeginBatch()
        If m_Surface Is Nothing Then Throw New ObjectDisposedException(NameOf(AnimatedLayer))
        If _sprite Is Nothing Then _sprite = New SharpDX.Direct3D9.Sprite(_context.Device)
        If _batchDepth = 0 Then _sprite.Begin(SharpDX.Direct3D9.SpriteFlags.AlphaBlend)
        _batchDepth += 1
    End Sub

    ''' <summary>Ends the batch BeginBatch() began.</summary>
    Public Sub EndBatch()
        If _batchDepth = 0 Then Throw New InvalidOperationException("No batch has begun.")
        _batchDepth -= 1
        If _batchDepth = 0 Then _sprite.End()
    End Sub

    ''' <summary>
    ''' Draws the src part of the layer scaled into dst (layout coordinates, turned with the
    ''' screen), tinted by red, green and blue and faded by alpha (0 to 255), and turned by angle
    ''' degrees about dst's centre. Unless ignoreGlobalAlpha is set, alpha also goes through the
    ''' context's global alpha. Outside a batch the draw makes its own.
    ''' </summary>
    Public Sub DrawScaled(ByVal dst As RectangleF, ByVal src As Rectangle, ByVal alpha As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer, ByVal angle As Double, ByVal ignoreGlobalAlpha As Boolean)
        If dst.Width <= 0 OrElse dst.Height <= 0 Then Return
        BeginBatch()
        Try
            SelectDueFrame()
            Dim visible As Rectangle = RenderContext.VisibleSource(m_Surface, src, _state)
            If visible.Width <= 0 OrElse visible.Height <= 0 Then Return
            Dim opacity As Integer = ToByte(alpha)
            If Not ignoreGlobalAlpha Then opacity = _context.ApplyGlobalAlpha(opacity)
            Dim tint As System.Drawing.Color = System.Drawing.Color.FromArgb(opacity, ToByte(red), ToByte(green), ToByte(blue))
            Dim size As New SizeF(dst.Width, dst.Height)
            Dim center As New PointF(visible.Width / 2.0F, visible.Height / 2.0F)
            Dim turn As Double = (angle + _context.Rotation) * Math.PI / 180.0
            _sprite.Transform = _context.BuildTransform(New SizeF(visible.Width, visible.Height), _context.ToDeviceSize(size), center, CSng(turn), _context.ToDevicePosition(dst.Location, size), _surface.UpsideDown, _surface.MirroredLeftRight)
            _sprite.Draw(m_Surface, _context.ToRawColor(tint), New RawRectangle(visible.Left, visible.Top, visible.Right, visible.Bottom), Nothing, Nothing)
        Finally
            EndBatch()
        End Try
    End Sub

    ''' <summary>Draws the whole layer scaled into dst at alpha (0 to 255), as the SurfaceInfo flags say.</summary>
    Public Sub DrawScaled(ByVal dst As Rectangle, ByVal alpha As Integer)
        DrawScaled(New RectangleF(dst.X, dst.Y, dst.Width, dst.Height), New Rectangle(0, 0, _surface.LayerWidth, _surface.LayerHeight), alpha)
    End Sub

    ''' <summary>Draws the src part of the layer scaled into dst at alpha (0 to 255), untinted.</summary>
    Public Sub DrawScaled(ByVal dst As RectangleF, ByVal src As Rectangle, ByVal alpha As Integer)
        DrawScaled(dst, src, alpha, 255, 255, 255, 0.0, False)
    End Sub

    Private Shared Function ToByte(ByVal value As Integer) As Integer
        Return Math.Max(0, Math.Min(255, value))
    End Function

#End Region

#Region " Release "

    ''' <summary>Frees the texture and the sprite. A second call does nothing.</summary>
    Public Sub Release()
        If _lockedTexture IsNot Nothing Then UnlockBuffer()
        If _sprite IsNot Nothing Then
            If _batchDepth > 0 Then _sprite.End()
            _batchDepth = 0
            _sprite.Dispose()
            _sprite = Nothing
        End If
        For Each frame As SharpDX.Direct3D9.Texture In _frames
            frame.Dispose()
        Next
        _frames.Clear()
        _frameDelays.Clear()
        If m_Surface IsNot Nothing Then
            m_Surface.Dispose()
            m_Surface = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Release()
    End Sub

#End Region

End Class
