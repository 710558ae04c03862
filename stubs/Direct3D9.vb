' Stand-in for SharpDX.Direct3D9 (the renderer): only the members the program calls, plus the few
' pixel members its render layer needs. Devices, textures, surfaces, sprites and fonts hold their
' sizes and pixel buffers (32-bit BGRA, one Integer per pixel); StretchRectangle really copies
' pixels (nearest neighbour). Clearing, drawing and presenting show nothing. Direct3D reports no
' adapters. No native code is called: NativePointer values are unique numbers, not addresses.
Imports System.Runtime.InteropServices
Imports SharpDX.Mathematics.Interop

Namespace SharpDX.Direct3D9

    Public Enum Format As Integer
        A8R8G8B8 = 21
    End Enum

    <Flags()>
    Public Enum Usage As Integer
        None = 0
        RenderTarget = 1
    End Enum

    Public Enum Pool As Integer
        [Default] = 0
        Managed = 1
    End Enum

    Public Enum TextureFilter As Integer
        None = 0
    End Enum

    <Flags()>
    Public Enum LockFlags As Integer
        None = 0
        [ReadOnly] = 16
    End Enum

    <Flags()>
    Public Enum ClearFlags As Integer
        Target = 1
    End Enum

    <Flags()>
    Public Enum SpriteFlags As Integer
        AlphaBlend = 16
    End Enum

    <Flags()>
    Public Enum FontDrawFlags As Integer
        Left = 0
    End Enum

    Public Enum FontCharacterSet As Byte
        Ansi = 0
    End Enum

    Public Enum FontPrecision As Byte
        TrueType = 4
    End Enum

    Public Enum FontPitchAndFamily As Byte
        [Default] = 0
    End Enum

    Public Enum FontQuality As Byte
        Antialiased = 4
    End Enum

    Public Enum FontWeight As Integer
        Regular = 400
        Bold = 700
    End Enum

    Public Structure DisplayMode
        Public Width As Integer
        Public Height As Integer
    End Structure

    Public Structure SurfaceDescription
        Public Width As Integer
        Public Height As Integer
        Public Format As Format
    End Structure

    Public Structure FontDescription
        Public Height As Integer
        Public Italic As Boolean
        Public CharacterSet As FontCharacterSet
        Public FaceName As String
        Public MipLevels As Integer
        Public OutputPrecision As FontPrecision
        Public PitchAndFamily As FontPitchAndFamily
        Public Quality As FontQuality
        Public Weight As FontWeight
    End Structure

    ''' <summary>Hands out the unique numbers that stand for native pointers.</summary>
    Friend NotInheritable Class NativePointers
        Private Shared _last As Long = &H10000

        Public Shared Function Allocate() As IntPtr
            Return New IntPtr(Threading.Interlocked.Add(_last, 16))
        End Function
    End Class

    ''' <summary>A display adapter. Direct3D reports none, so no instance is ever made.</summary>
    Public NotInheritable Class AdapterInformation
        Private Sub New()
        End Sub
    End Class

    Public Class Direct3D
        Implements IDisposable

        Public ReadOnly Property Adapters As IList(Of AdapterInformation) = New List(Of AdapterInformation)().AsReadOnly()

        ''' <summary>There are no adapters, so no adapter has a monitor.</summary>
        Public Function GetAdapterMonitor(ByVal adapter As Integer) As IntPtr
            Return IntPtr.Zero
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer

        Public Sub New(ByVal direct3D As Direct3D, ByVal width As Integer, ByVal height As Integer)
            If direct3D Is Nothing Then Throw New ArgumentNullException(NameOf(direct3D))
            If width <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(width))
            If height <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(height))
            Me.Direct3D = direct3D
            _width = width
            _height = height
            NativePointer = NativePointers.Allocate()
        End Sub

        Public ReadOnly Property Direct3D As Direct3D
        Public ReadOnly Property NativePointer As IntPtr

        ''' <summary>The size of the device's one swap chain (number 0).</summary>
        Public Function GetDisplayMode(ByVal swapChain As Integer) As DisplayMode
            If swapChain <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(swapChain))
            Dim mode As DisplayMode
            mode.Width = _width
            mode.Height = _height
            Return mode
        End Function

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As RawColorBGRA, ByVal z As Single, ByVal stencil As Integer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
        End Sub

        Public Sub StretchRectangle(ByVal sourceSurface As Surface, ByVal destSurface As Surface, ByVal filter As TextureFilter)
            StretchRectangle(sourceSurface, Nothing, destSurface, Nothing, filter)
        End Sub

        ''' <summary>
        ''' Copies the source rectangle of one surface into the destination rectangle of another,
        ''' scaling by nearest neighbour. A rectangle left as Nothing means the whole surface.
        ''' </summary>
        Public Sub StretchRectangle(ByVal sourceSurface As Surface, ByVal sourceRect As RawRectangle?, ByVal destSurface As Surface, ByVal destRect As RawRectangle?, ByVal filter As TextureFilter)
            ' The filter argument is ignored, so scaling is always nearest neighbour. SharpDX
            ' passes the filter to Direct3D 9, which applies point or linear filtering there and
            ' requires both surfaces to be in the default pool. This stub does not check the pool.
            If sourceSurface Is Nothing Then Throw New ArgumentNullException(NameOf(sourceSurface))
            If destSurface Is Nothing Then Throw New ArgumentNullException(NameOf(destSurface))
            If sourceSurface Is destSurface Then Throw New ArgumentException("The source and destination must be different surfaces.")
            Dim src As RawRectangle = If(sourceRect.HasValue, sourceRect.Value, sourceSurface.Bounds)
            Dim dst As RawRectangle = If(destRect.HasValue, destRect.Value, destSurface.Bounds)
            sourceSurface.CheckRectangle(src, NameOf(sourceRect))
            destSurface.CheckRectangle(dst, NameOf(destRect))

            Dim srcPixels As Integer() = sourceSurface.Pixels
            Dim dstPixels As Integer() = destSurface.Pixels
            Dim srcPitch As Integer = sourceSurface.Description.Width
            Dim dstPitch As Integer = destSurface.Description.Width
            Dim srcWidth As Integer = src.Right - src.Left
            Dim srcHeight As Integer = src.Bottom - src.Top
            Dim dstWidth As Integer = dst.Right - dst.Left
            Dim dstHeight As Integer = dst.Bottom - dst.Top

            ' Each destination pixel takes the source pixel under its centre.
            Dim columns(dstWidth - 1) As Integer
            For x As Integer = 0 To dstWidth - 1
                columns(x) = src.Left + CInt((2L * x + 1) * srcWidth \ (2L * dstWidth))
            Next
            For y As Integer = 0 To dstHeight - 1
                Dim srcRow As Integer = (src.Top + CInt((2L * y + 1) * srcHeight \ (2L * dstHeight))) * srcPitch
                Dim dstRow As Integer = (dst.Top + y) * dstPitch + dst.Left
                If srcWidth = dstWidth Then
                    Array.Copy(srcPixels, srcRow + src.Left, dstPixels, dstRow, dstWidth)
                Else
                    For x As Integer = 0 To dstWidth - 1
                        dstPixels(dstRow + x) = srcPixels(srcRow + columns(x))
                    Next
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The Ex view of a device. A device made as a plain Device is not one, so converting it to
    ''' DeviceEx fails, as it does without Direct3D9Ex.
    ''' </summary>
    Public Class DeviceEx
        Inherits Device

        Public Sub New(ByVal direct3D As Direct3D, ByVal width As Integer, ByVal height As Integer)
            MyBase.New(direct3D, width, height)
        End Sub
    End Class

    ''' <summary>
    ''' A surface of 32-bit BGRA pixels, one Integer each, rows packed (the pitch is Width * 4
    ''' bytes). Every surface belongs to a texture level.
    ''' </summary>
    Public Class Surface
        Implements IDisposable

        Private ReadOnly _pixels As Integer()
        Private _lock As GCHandle

        Friend Sub New(ByVal width As Integer, ByVal height As Integer, ByVal format As Format)
            Dim description As SurfaceDescription
            description.Width = width
            description.Height = height
            description.Format = format
            Me.Description = description
            _pixels = New Integer(width * height - 1) {}
            NativePointer = NativePointers.Allocate()
        End Sub

        Public ReadOnly Property Description As SurfaceDescription
        Public ReadOnly Property NativePointer As IntPtr

        Friend ReadOnly Property Pixels As Integer()
            Get
                Return _pixels
            End Get
        End Property

        Friend ReadOnly Property Bounds As RawRectangle
            Get
                Return New RawRectangle(0, 0, Description.Width, Description.Height)
            End Get
        End Property

        Friend Sub CheckRectangle(ByVal rect As RawRectangle, ByVal name As String)
            If rect.Left < 0 OrElse rect.Top < 0 OrElse rect.Right > Description.Width OrElse rect.Bottom > Description.Height OrElse rect.Right <= rect.Left OrElse rect.Bottom <= rect.Top Then
                Throw New ArgumentException("The rectangle is empty or lies outside the surface.", name)
            End If
        End Sub

        ''' <summary>Pins the pixels and returns their address and pitch until UnlockRectangle.</summary>
        Public Function LockRectangle(ByVal flags As LockFlags) As DataRectangle
            ' The flags, ReadOnly included, are ignored, and the returned pitch is always Width *
            ' 4 bytes. Direct3D 9 may return a larger pitch, with padding at the end of each row,
            ' so code that steps through rows by the width works here but not on padded rows.
            SyncLock _pixels
                If _lock.IsAllocated Then Throw New InvalidOperationException("The surface is already locked.")
                _lock = GCHandle.Alloc(_pixels, GCHandleType.Pinned)
                Return New DataRectangle(_lock.AddrOfPinnedObject(), Description.Width * 4)
            End SyncLock
        End Function

        Public Sub UnlockRectangle()
            SyncLock _pixels
                If Not _lock.IsAllocated Then Throw New InvalidOperationException("The surface is not locked.")
                _lock.Free()
            End SyncLock
        End Sub

        ''' <summary>Releases a lock still held. The pixels live as long as the texture.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _pixels
                If _lock.IsAllocated Then _lock.Free()
            End SyncLock
        End Sub
    End Class

    Public Class Texture
        Implements IDisposable

        Private ReadOnly _levels As New List(Of Surface)
        Private _disposed As Boolean

        ''' <summary>A levelCount of 0 makes the full chain of levels down to 1x1.</summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal levelCount As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            ' The device, usage and pool go only through the null check here. Direct3D 9 rejects
            ' Usage.RenderTarget outside Pool.Default and refuses to lock a default-pool texture
            ' that is not dynamic. This stub creates and locks every combination.
            If device Is Nothing Then Throw New ArgumentNullException(NameOf(device))
            If width <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(width))
            If height <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(height))
            If levelCount < 0 Then Throw New ArgumentOutOfRangeException(NameOf(levelCount))
            Do
                _levels.Add(New Surface(width, height, format))
                If width = 1 AndAlso height = 1 Then Exit Do
                width = Math.Max(1, width \ 2)
                height = Math.Max(1, height \ 2)
            Loop Until _levels.Count = levelCount
            NativePointer = NativePointers.Allocate()
        End Sub

        ''' <summary>
        ''' As above; a sharedHandle of IntPtr.Zero receives a new share handle for the texture.
        ''' </summary>
        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal levelCount As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, ByRef sharedHandle As IntPtr)
            Me.New(device, width, height, levelCount, usage, format, pool)
            ' A share handle is given here for any pool and any device. Direct3D 9 shares textures
            ' only on a Direct3D9Ex device and in Pool.Default.
            If sharedHandle = IntPtr.Zero Then sharedHandle = NativePointers.Allocate()
        End Sub

        Public ReadOnly Property NativePointer As IntPtr

        Public Function GetSurfaceLevel(ByVal level As Integer) As Surface
            If _disposed Then Throw New ObjectDisposedException(NameOf(Texture))
            If level < 0 OrElse level >= _levels.Count Then Throw New ArgumentOutOfRangeException(NameOf(level))
            Return _levels(level)
        End Function

        Public Function GetLevelDescription(ByVal level As Integer) As SurfaceDescription
            Return GetSurfaceLevel(level).Description
        End Function

        Public Function LockRectangle(ByVal level As Integer, ByVal flags As LockFlags) As DataRectangle
            Return GetSurfaceLevel(level).LockRectangle(flags)
        End Function

        Public Sub UnlockRectangle(ByVal level As Integer)
            GetSurfaceLevel(level).UnlockRectangle()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            For Each level As Surface In _levels
                level.Dispose()
            Next
        End Sub
    End Class

    ''' <summary>Draws textures; nothing is shown.</summary>
    Public Class Sprite
        Implements IDisposable

        Public Sub New(ByVal device As Device)
            If device Is Nothing Then Throw New ArgumentNullException(NameOf(device))
        End Sub

        Public Property Transform As RawMatrix

        Public Sub Begin(ByVal flags As SpriteFlags)
        End Sub

        Public Sub Draw(ByVal texture As Texture, ByVal color As RawColorBGRA, Optional ByVal sourceRect As RawRectangle? = Nothing, Optional ByVal center As RawVector3? = Nothing, Optional ByVal position As RawVector3? = Nothing)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A font that measures text with the GDI+ font its description names; drawing shows nothing.
    ''' </summary>
    Public Class Font
        Implements IDisposable

        Private _font As System.Drawing.Font

        Public Sub New(ByVal device As Device, ByVal description As FontDescription)
            If device Is Nothing Then Throw New ArgumentNullException(NameOf(device))
            Dim style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
            If description.Weight >= 600 Then style = style Or System.Drawing.FontStyle.Bold
            If description.Italic Then style = style Or System.Drawing.FontStyle.Italic
            ' Positive and negative heights are treated alike here, and the size is taken as the
            ' em height. For a Direct3D 9 font, as in GDI, a positive height is the cell height
            ' and a negative one the character height. So for a positive height, text measured
            ' here can be larger than the real font draws it.
            Dim size As Single = Math.Max(1, Math.Abs(description.Height))
            If String.IsNullOrEmpty(description.FaceName) Then
                _font = New System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, size, style, System.Drawing.GraphicsUnit.Pixel)
            Else
                _font = New System.Drawing.Font(description.FaceName, size, style, System.Drawing.GraphicsUnit.Pixel)
            End If
        End Sub

        ''' <summary>The box the text needs, from (0, 0).</summary>
        Public Function MeasureText(ByVal sprite As Sprite, ByVal text As String, ByVal drawFlags As FontDrawFlags) As RawRectangle
            If String.IsNullOrEmpty(text) Then Return New RawRectangle(0, 0, 0, 0)
            Using bitmap As New System.Drawing.Bitmap(1, 1), graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bitmap), format As System.Drawing.StringFormat = CType(System.Drawing.StringFormat.GenericTypographic.Clone(), System.Drawing.StringFormat)
                format.FormatFlags = format.FormatFlags Or System.Drawing.StringFormatFlags.MeasureTrailingSpaces
                Dim size As System.Drawing.SizeF = graphics.MeasureString(text, _font, New System.Drawing.PointF(0, 0), format)
                Return New RawRectangle(0, 0, CInt(Math.Ceiling(size.Width)), CInt(Math.Ceiling(size.Height)))
            End Using
        End Function

        ''' <summary>Draws nothing; returns the height of the text, as the real call does.</summary>
        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal color As RawColorBGRA) As Integer
            Dim box As RawRectangle = MeasureText(sprite, text, FontDrawFlags.Left)
            Return box.Bottom - box.Top
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _font IsNot Nothing Then
                _font.Dispose()
                _font = Nothing
            End If
        End Sub
    End Class

End Namespace
