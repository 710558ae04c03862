' Plays a local file or URL through the Media Foundation media engine and exposes its decoded
' video frames as a Direct3D9 texture. Open probes the source with a SourceReader for size, frame
' rate and pixel aspect, then builds a Direct3D9Ex render-target texture whose shared handle is
' opened on the Direct3D11 device. The engine writes each frame into that Direct3D11 view, so the
' Direct3D9 side reads it without a CPU copy. Engine callbacks arrive in OnEngineEvent, which
' updates the state flags under _syncRoot and raises Ready or Error. Callers then use TryPlay and
' pull frames with GetFrameTexture, GetFrameSurface or CopyFrameTo. DisposePlayer releases
' everything, and methods that call ThrowIfDisposed fail afterwards.
Imports SharpDX.Direct3D9

Friend NotInheritable Class VideoPlayer
    ''' <summary>
    ''' Guards the flags and metrics that OnEngineEvent changes against the matching reads and
    ''' writes in TryPlay, Stop and GetAspectRatio.
    ''' </summary>
    Private ReadOnly _syncRoot As Object = New Object
    Private _engine As SharpDX.MediaFoundation.MediaEngine = Nothing
    Private _engineEx As SharpDX.MediaFoundation.MediaEngineEx = Nothing
    ''' <summary>
    ''' _texture, _surface, _sharedTexture and _dxgiSurface are one shared resource seen from both
    ''' devices. EnsureTexture creates them together, and ReleaseSurfaces drops them together.
    ''' </summary>
    Private _texture As Texture = Nothing
    Private _surface As SharpDX.Direct3D9.Surface = Nothing
    Private _sharedTexture As SharpDX.Direct3D11.Texture2D = Nothing
    Private _dxgiSurface As SharpDX.DXGI.Surface = Nothing
    Private _sharedHandle As System.IntPtr = IntPtr.Zero
    Private _context As RenderContext
    Private _source As String = String.Empty

    Private _audioEnabled As Boolean = True

    Private _isLoaded As Boolean
    Private _metadataLoaded As Boolean
    Private _canPlay As Boolean
    Private _isPlaying As Boolean
    ''' <summary>
    ''' When set, TryPlay seeks to zero before playing. Seek, Stop, ResetState and the
    ''' LoadedMetadata and CanPlay events clear it.
    ''' </summary>
    Private _rewindPending As Boolean
    ''' <summary>
    ''' Records a TryPlay that arrived before the engine could play. The CanPlay case in
    ''' OnEngineEvent consumes it and starts playback.
    ''' </summary>
    Private _playPending As Boolean
    Private _firstFrameReady As Boolean
    Private _hasVideo As Boolean

    Private _frameRate As Double
    Private _width As Integer
    Private _height As Integer
    Private _nativeWidth As Integer
    Private _nativeHeight As Integer
    ''' <summary>
    ''' The display aspect is kept as a reduced pair, and the pixel aspect comes from the stream.
    ''' All four default to 1, so no ratio ever divides by zero.
    ''' </summary>
    Private _aspectX As Integer = 1
    Private _aspectY As Integer = 1
    Private _pixelAspectX As Integer = 1
    Private _pixelAspectY As Integer = 1

    Private _duration As Double
    ''' <summary>
    ''' Long.MinValue marks that no frame has been copied since the last open, seek or stop.
    ''' TransferFrame then copies one frame even without a new stream tick.
    ''' </summary>
    Private _lastFrameTime As Long = Long.MinValue
    Private _lastError As String = String.Empty

    Private _disposed As Boolean

    Public Event Ready(sender As Object, e As EventArgs)
    Public Event State(sender As Object, e As EventArgs)
    Public Event [Error](sender As Object, message As String)

    ''' <summary>
    ''' Signals the event handle the engine passes with NotifyStableState. This is required because
    ''' the engine is created with WaitForStableState.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetEvent(hEvent As IntPtr) As Boolean
    End Function

    Public Sub New(context As RenderContext)
        If context Is Nothing Then Throw New System.ArgumentNullException("direct2d.Device")
        If context.Device Is Nothing Then Throw New System.ArgumentNullException("direct3DDevice")

        _context = context

        Try
            ' The assignment fails when the device is not Direct3D9Ex, and that failure is
            ' reported as PlatformNotSupportedException with the original as inner exception.
            _context.Direct3DEx = _context.Device
        Catch ex As Exception
            Throw New System.PlatformNotSupportedException("This playback engine requires a Direct3D9Ex device because the video path uses a shared Direct3D9Ex/Direct3D11 texture.", ex)
        End Try

        ' If engine creation fails, DisposePlayer releases what was built before the exception is
        ' rethrown.
        Try
            CreateEngine()
        Catch
            DisposePlayer()
            Throw
        End Try

    End Sub

    Public Function IsLoaded() As Boolean
        Return _isLoaded
    End Function

    Public Function IsFirstFrameReady() As Boolean
        Return _firstFrameReady
    End Function

    Public Function CanPlay() As Boolean
        Return _canPlay
    End Function

    Public Function IsPlaying() As Boolean
        Return _isPlaying
    End Function

    Public Function GetDuration() As Double
        Return _duration
    End Function

    ''' <summary>
    ''' The field is copied to a local so that ReleaseEngine clearing it between the check and the
    ''' read cannot cause a null dereference.
    ''' </summary>
    Public Function GetPosition() As Double
        Dim engine = _engineEx
        If engine Is Nothing Then Return 0

        Return engine.CurrentTime
    End Function

    Public Function FrameRate() As Double
        Return _frameRate
    End Function

    Public Function GetVideoSize() As Size
        Return New Size(_width, _height)
    End Function

    Public Function GetAspectRatio() As Double
        ' Locked because UpdateMetadata rewrites the aspect fields from the callback while holding
        ' the same lock.
        SyncLock _syncRoot
            Return ComputeAspectRatio()
        End SyncLock
    End Function

    ''' <summary>
    ''' GetFrameRate, VideoSize and AspectRatio are plain aliases of FrameRate, GetVideoSize and
    ''' GetAspectRatio.
    ''' </summary>
    Public Function GetFrameRate() As Double
        Return FrameRate()
    End Function

    Public Function VideoSize() As Size
        Return GetVideoSize()
    End Function

    Public Function AspectRatio() As Double
        Return GetAspectRatio()
    End Function

    Public Sub Open(source As String, Optional audioEnabled As Boolean = True, Optional startSeconds As Double = 0)
        If String.IsNullOrWhiteSpace(source) Then Throw New System.ArgumentException("A file path or HTTP/HTTPS URL is required.", NameOf(source))

        Dim normalized = NormalizeSource(source)

        ThrowIfDisposed()
        _audioEnabled = audioEnabled

        _source = normalized

        ' The order matters here. Flags are cleared, the old engine is replaced, and the old
        ' texture is dropped before the new source is probed, so nothing from the previous source
        ' survives.
        ResetState()
        CreateEngine()
        ReleaseSurfaces()
        ' This probe runs synchronously, so the texture can be sized before the engine reports
        ' metadata. If it fails, the size stays 0 and the texture is created later by TryPlay or
        ' TransferFrame once UpdateMetadata supplies a size.
        ReadMediaInfo(normalized)

        If _width > 0 AndAlso _height > 0 Then EnsureTexture(_width, _height)

        _engineEx.Muted = Not audioEnabled
        _engineEx.Source = normalized
        _engineEx.AutoPlay = False

        _engineEx.Load()
        _engineEx.AutoPlay = False

        ' This runs right after Load and before LoadedMetadata, so _duration is still 0 from
        ' ResetState and Seek skips its clamp to the duration.
        If startSeconds > 0 Then Seek(startSeconds)

        ' Set as soon as Load returns, before CanPlay. The CanPlay event sets it again.
        _isLoaded = True
    End Sub

    ''' <summary>
    ''' Returns True when a frame size is known, even if playback was only deferred through
    ''' _playPending. True therefore does not mean the video is already playing.
    ''' </summary>
    Public Function TryPlay() As Boolean
        ThrowIfDisposed()

        Dim engine = _engineEx
        If engine Is Nothing Then Return False

        If _rewindPending Then
            engine.CurrentTime = 0R
            _rewindPending = False
            _lastFrameTime = Long.MinValue
        End If

        SyncLock _syncRoot
        ' Checking _canPlay and setting _playPending under the same lock as the CanPlay case
        ' ensures one of two outcomes. Either this call plays, or the flag is set before the
        ' callback tests it, so a request is never lost.
        If _canPlay Then
            _playPending = False
            engine.Play()
            _isPlaying = True
        Else
            _playPending = True
        End If
        End SyncLock

        ' Allocates the texture lazily. This covers a source whose size was unknown at Open but
        ' has since been filled in by UpdateMetadata.
        If _dxgiSurface Is Nothing Then
            If _width <= 0 OrElse _height <= 0 Then Return False
            EnsureTexture(_width, _height)
        End If

        If _width <= 0 OrElse _height <= 0 Then Return False
        Return True
    End Function

    Public Sub PausePlayback()
        ThrowIfDisposed()

        ' Clearing the pending request keeps a later CanPlay event from starting playback after
        ' the pause. _isPlaying is also set here directly, without waiting for the Pause event.
        _playPending = False

        Dim engine = _engineEx
        If engine IsNot Nothing Then engine.Pause()

        _isPlaying = False
    End Sub

    Public Sub Seek(positionSeconds As Double)
        If Double.IsNaN(positionSeconds) OrElse Double.IsInfinity(positionSeconds) Then Throw New System.ArgumentOutOfRangeException(NameOf(positionSeconds))

        ' Negative positions are clamped to 0. A known duration also caps the position: with a
        ' duration of 12.5, Seek(20) moves to 12.5.
        If positionSeconds < 0 Then positionSeconds = 0

        ThrowIfDisposed()

        Dim engine = _engineEx
        If engine Is Nothing Then Return

        If _duration > 0 AndAlso positionSeconds > _duration Then positionSeconds = _duration

        engine.CurrentTime = positionSeconds
        _rewindPending = False
        ' Resetting the frame time lets the next TransferFrame copy the frame at the new position,
        ' provided the engine can play.
        _lastFrameTime = Long.MinValue
    End Sub

    Public Sub [Stop]()
        SyncLock _syncRoot
            ThrowIfDisposed()

            _playPending = False

            Dim engine = _engineEx
            If engine IsNot Nothing Then
                engine.Pause()
                engine.CurrentTime = 0
            End If

            _isPlaying = False
            _rewindPending = False
            _lastFrameTime = Long.MinValue
        End SyncLock

        ' Runs outside the lock, so the texture is refreshed with the frame at the rewound
        ' position right after stopping.
        TransferFrame()
    End Sub

    Public Function GetFrameTexture() As Texture
        ThrowIfDisposed()
        ' Environment.TickCount wraps to negative values. When the current tick is below the
        ' stored one (stored 1000, now 500), the stored tick resets to 0, which forces a transfer.
        If Environment.TickCount < _lastFrameTick Then _lastFrameTick = 0
        ' Throttles transfers to one per 8 ms. With a stored tick of 1000, a call at 1005 returns
        ' the previous texture, while a call at 1008 copies a new frame.
        If _lastFrameTick = 0 Or Environment.TickCount - _lastFrameTick >= 8 Then
            TransferFrame()
            _lastFrameTick = Environment.TickCount
        End If
        Return _texture
    End Function

    ''' <summary>
    ''' Copies the current frame into the layer's Direct3D9 surface. When sizes disagree, the layer
    ''' is released and replaced with one sized to the video, and the caller's variable receives the
    ''' new layer through ByRef.
    ''' </summary>
    Public Function CopyFrameTo(ByRef layer As AnimatedLayer) As Boolean

        If Not IsLoaded() Then Return False
        If Not IsPlaying() Then Return False
        If Not CanPlay() Then Return False
        If layer Is Nothing Then Return False
        If _context Is Nothing OrElse _context.Direct3DEx Is Nothing Then Return False
        ' The first two calls that pass the earlier checks return False. The third calls
        ' UpdateMetadata and continues, and later calls skip this block.
        If _metadataChecks < 3 Then
            _metadataChecks += 1
            If _metadataChecks = 3 Then UpdateMetadata() Else Return False
        End If
        If VideoSize().Width < 8 Then Return False

        ' Three checks compare the layer surface with the video size, the shared surface with the
        ' video size, and the shared surface with the layer's content size. Any mismatch rebuilds
        ' both the texture and the layer.
        If Not (layer.GetSurface().Description.Width = VideoSize().Width) Or Not (layer.GetSurface().Description.Height = VideoSize().Height) Then
            ' The surfaces are released first, so EnsureTexture rebuilds even when the existing
            ' texture already reports the requested size.
            ReleaseSurfaces()
            EnsureTexture(VideoSize().Width, VideoSize().Height)
            Dim state As RenderState = New RenderState()
            state.SetContentWidth(VideoSize().Width)
            state.SetContentHeight(VideoSize().Height)
            layer.Release()
            layer = New AnimatedLayer(state, _context, False, True)
        ElseIf Not (_dxgiSurface.Description.Width = VideoSize().Width) Or Not (_dxgiSurface.Description.Height = VideoSize().Height) Then
            ReleaseSurfaces()
            EnsureTexture(VideoSize().Width, VideoSize().Height)
            Dim state As RenderState = New RenderState()
            state.SetContentWidth(VideoSize().Width)
            state.SetContentHeight(VideoSize().Height)
            layer.Release()
            layer = New AnimatedLayer(state, _context, False, True)
        ElseIf Not (_dxgiSurface.Description.Width = layer.State.GetContentWidth()) Or Not (_dxgiSurface.Description.Height = layer.State.GetContentHeight()) Then
            ReleaseSurfaces()
            EnsureTexture(VideoSize().Width, VideoSize().Height)
            Dim state As RenderState = New RenderState()
            state.SetContentWidth(VideoSize().Width)
            state.SetContentHeight(VideoSize().Height)
            layer.Release()
            layer = New AnimatedLayer(state, _context, False, True)
        End If

        ' GetFrameSurface pulls a fresh frame before the copy. The sizes match after the checks
        ' above, so no filtering is applied.
        _context.Direct3DEx.StretchRectangle(GetFrameSurface(), layer.GetSurface(), TextureFilter.None)

        Return True
    End Function
    Public Function GetFrameSurface() As SharpDX.Direct3D9.Surface
        ThrowIfDisposed()
        TransferFrame()
        Return _surface
    End Function
    ''' <summary>
    ''' Holds the TickCount of the last throttled transfer in GetFrameTexture, with 0 meaning none.
    ''' </summary>
    Private _lastFrameTick As Integer = 0
    ''' <summary>
    ''' Counts the calls to CopyFrameTo that reach the metadata check, up to 3.
    ''' </summary>
    Private _metadataChecks As Integer = 0
    Private _reservedCounter As Integer = 0
    ''' <summary>
    ''' Returns False when there is no engine, no video or no texture. Otherwise it copies a frame
    ''' into the shared surface when one is due.
    ''' </summary>
    Private Function TransferFrame() As Boolean

        Dim engine = _engineEx
        If engine Is Nothing Then Return False
        If Not _hasVideo Then Return False

        If _dxgiSurface Is Nothing Then
            If _width <= 0 OrElse _height <= 0 Then Return False
            EnsureTexture(_width, _height)
        End If
        If _dxgiSurface Is Nothing Then Return False

        ' The copy always covers the full current frame size, from the origin to _width by
        ' _height.
        Dim region As SharpDX.Rectangle = New SharpDX.Rectangle(0, 0, _width, _height)
        Dim transferred As Boolean = False
        Dim presentationTime = 0L
        ' OnVideoStreamTick returns True when a new frame is due and reports its presentation
        ' time. That frame is written into the Direct3D11 view of the shared texture.
        If engine.OnVideoStreamTick(presentationTime) Then
            transferred = True
            engine.TransferVideoFrame(_dxgiSurface, Nothing, region, Nothing)
            ' Flush submits the Direct3D11 work before the Direct3D9 device reads the shared
            ' texture, so the reader sees the new frame.
            _context.Device3D11.ImmediateContext.Flush()
            _lastFrameTime = presentationTime
            Return True
        ElseIf (_canPlay AndAlso _lastFrameTime = Long.MinValue) Then
            engine.TransferVideoFrame(_dxgiSurface, Nothing, region, Nothing)
            _context.Device3D11.ImmediateContext.Flush()
            _lastFrameTime = 0
            Return True
        End If

        Return False

    End Function

    Private Sub CreateEngine()
        ' The previous engine is released first, so Open can be called repeatedly on the same
        ' player.
        ReleaseEngine()
        Dim attributes As New SharpDX.MediaFoundation.MediaEngineAttributes()
        ' Binding the engine to the context's DXGI manager makes it decode onto the device that
        ' opens the shared texture.
        attributes.DxgiManager = _context.DeviceManager
        attributes.VideoOutputFormat = 87
        Using factory As SharpDX.MediaFoundation.MediaEngineClassFactory = New SharpDX.MediaFoundation.MediaEngineClassFactory()
            ' WaitForStableState makes the engine report NotifyStableState with an event handle,
            ' which OnEngineEvent signals. The factory is only needed during creation.
            _engine = New SharpDX.MediaFoundation.MediaEngine(factory, attributes, SharpDX.MediaFoundation.MediaEngineCreateFlags.WaitForStableState, New SharpDX.MediaFoundation.MediaEngineNotifyDelegate(AddressOf OnEngineEvent))

        End Using
        ' All later calls go through the MediaEngineEx interface. _engine is kept only so that it
        ' can be disposed.
        _engineEx = _engine.QueryInterface(Of SharpDX.MediaFoundation.MediaEngineEx)()
        _engineEx.AutoPlay = False
        _engineEx.Muted = Not _audioEnabled
    End Sub

    Private Sub ReadMediaInfo(path As String)
        _frameRate = 0
        _width = 0
        _height = 0
        _nativeWidth = 0
        _nativeHeight = 0
        _aspectX = 1
        _aspectY = 1
        _pixelAspectX = 1
        _pixelAspectY = 1
        _hasVideo = False

        Try
            Using reader = New SharpDX.MediaFoundation.SourceReader(path)
                Try
                    ' FrameSize packs width in the high 32 bits and height in the low bits.
                    ' FrameRate and PixelAspectRatio use numerator over denominator, so 30000/1001
                    ' gives about 29.97.
                    Using mediaType = reader.GetCurrentMediaType(SharpDX.MediaFoundation.SourceReaderIndex.FirstVideoStream)
                        Dim high As UInteger = 0
                        Dim low As UInteger = 0
                        If VideoPlayer.TryGetPackedPair(mediaType, SharpDX.MediaFoundation.MediaTypeAttributeKeys.FrameSize, high, low) Then
                            _width = CInt(high)
                            _height = CInt(low)
                            _nativeWidth = _width
                            _nativeHeight = _height
                            _hasVideo = _width > 0 AndAlso _height > 0
                            If VideoPlayer.TryGetPackedPair(mediaType, SharpDX.MediaFoundation.MediaTypeAttributeKeys.FrameRate, high, low) AndAlso high > 0 AndAlso low > 0 Then _frameRate = high / low
                            If VideoPlayer.TryGetPackedPair(mediaType, SharpDX.MediaFoundation.MediaTypeAttributeKeys.PixelAspectRatio, high, low) AndAlso high > 0 AndAlso low > 0 Then
                                _pixelAspectX = CInt(high)
                                _pixelAspectY = CInt(low)
                            End If
                        End If
                    End Using
                Catch
                    ' A failure reading the video media type, such as an audio-only source, leaves
                    ' the stream marked as having no video.
                    _hasVideo = False
                End Try
            End Using
        Catch
        End Try

        If _hasVideo AndAlso _width > 0 AndAlso _height > 0 Then UpdateAspectFromPixels()
    End Sub

    Private Shared Function TryGetPackedPair(mediaType As SharpDX.MediaFoundation.MediaType, key As SharpDX.MediaFoundation.MediaAttributeKey, ByRef high As UInteger, ByRef low As UInteger) As Boolean
        high = 0
        low = 0
        If mediaType Is Nothing Then Return False

        Try
            ' The attribute is boxed as an integer. Converting its bytes to UInt64 reinterprets a
            ' set top bit instead of rejecting it. Width 1920 and height 1080 give high 1920 and
            ' low 1080.
            Dim packed = System.BitConverter.ToUInt64(System.BitConverter.GetBytes(CLng(mediaType.Get(key.Guid))), 0)
            high = CUInt((packed >> 32) And &HFFFFFFFFUL)
            low = CUInt(packed And &HFFFFFFFFUL)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing for a non-positive size or when the existing texture already has the requested
    ''' size. Only level 0 is compared.
    ''' </summary>
    Private Sub EnsureTexture(width As Integer, height As Integer)
        If width <= 0 OrElse height <= 0 Then Return

        If _texture IsNot Nothing Then
            Dim description = _texture.GetLevelDescription(0)
            If description.Width = width AndAlso description.Height = height Then
                Return
            End If
        End If

        ReleaseSurfaces()

        Dim sharedHandle As IntPtr = IntPtr.Zero
        ' The ByRef handle receives the Direct3D9Ex shared handle. The Direct3D11 device then
        ' opens that same texture by handle, and the DXGI surface from it is the target
        ' TransferVideoFrame writes to.
        _texture = New Texture(_context.Direct3DEx, width, height, 1, SharpDX.Direct3D9.Usage.RenderTarget, SharpDX.Direct3D9.Format.A8R8G8B8, SharpDX.Direct3D9.Pool.Default, sharedHandle)
        _surface = _texture.GetSurfaceLevel(0)

        _sharedHandle = sharedHandle
        _sharedTexture = _context.Device3D11.OpenSharedResource(Of SharpDX.Direct3D11.Texture2D)(sharedHandle)
        _dxgiSurface = _sharedTexture.QueryInterface(Of SharpDX.DXGI.Surface)()

    End Sub

    ''' <summary>
    ''' Called from the LoadedMetadata callback and from the third qualifying CopyFrameTo call. Each
    ''' query has its own Try, so one failing query does not skip the others.
    ''' </summary>
    Private Sub UpdateMetadata()
        Dim engine = _engineEx
        If engine IsNot Nothing Then
            Try
                _duration = SanitizeSeconds(engine.Duration)
            Catch
                _duration = 0
            End Try

            Try
                Dim nativeWidth As Integer = 0
                Dim nativeHeight As Integer = 0
                ' The engine's native size overrides the probe from ReadMediaInfo and marks the
                ' stream as having video.
                engine.GetNativeVideoSize(nativeWidth, nativeHeight)
                If nativeWidth > 0 AndAlso nativeHeight > 0 Then
                    _nativeWidth = nativeWidth
                    _nativeHeight = nativeHeight
                    _width = nativeWidth
                    _height = nativeHeight
                    _hasVideo = True
                End If
            Catch
            End Try

            Try
                Dim aspectX As Integer = 0
                Dim aspectY As Integer = 0
                engine.GetVideoAspectRatio(aspectX, aspectY)
                If aspectX > 0 AndAlso aspectY > 0 Then
                    _aspectX = aspectX
                    _aspectY = aspectY
                Else
                    UpdateAspectFromPixels()
                End If
            Catch
                UpdateAspectFromPixels()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reduces width times pixel-aspect X against height times pixel-aspect Y. For 720x480 with 8:9
    ''' pixels, the products are 5760:4320, the divisor is 1440, and the result is 4:3.
    ''' </summary>
    Private Sub UpdateAspectFromPixels()
        If _width <= 0 OrElse _height <= 0 Then
            _aspectX = 1
            _aspectY = 1
            Return
        End If

        ' Long arithmetic keeps the products from overflowing Integer for large frames or large
        ' aspect values.
        Dim scaledWidth As Long = CLng(_width) * CLng(Math.Max(_pixelAspectX, 1))
        Dim scaledHeight As Long = CLng(_height) * CLng(Math.Max(_pixelAspectY, 1))
        If scaledWidth <= 0 OrElse scaledHeight <= 0 Then
            _aspectX = _width
            _aspectY = _height
            Return
        End If

        Dim divisor As Long = GreatestCommonDivisor(Math.Abs(scaledWidth), Math.Abs(scaledHeight))
        If divisor <= 0 Then divisor = 1
        _aspectX = CInt(Math.Max(1L, (scaledWidth \ divisor)))
        _aspectY = CInt(Math.Max(1L, (scaledHeight \ divisor)))
    End Sub

    Private Function ComputeAspectRatio() As Double
        ' Returns 0 while the size is unknown. The pixel-based fallback is used only when _aspectY
        ' is not positive.
        If _width <= 0 OrElse _height <= 0 Then Return 0
        If _aspectY > 0 Then Return _aspectX / _aspectY
        Return (CDbl(_width) * Math.Max(_pixelAspectX, 1)) / (CDbl(_height) * Math.Max(_pixelAspectY, 1))
    End Function

    ''' <summary>
    ''' Maps NaN, infinities and negatives to 0, so a _duration of 0 means unknown and Seek skips
    ''' its clamp.
    ''' </summary>
    Private Shared Function SanitizeSeconds(value As Double) As Double
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return 0
        If value < 0 Then Return 0
        Return value
    End Function

    Private Shared Function NormalizeSource(source As String) As String
        Dim trimmed = source.Trim()
        Dim uri As Uri = Nothing
        If Uri.TryCreate(trimmed, UriKind.Absolute, uri) Then
            If uri.IsFile Then Return uri.AbsoluteUri
            Return uri.AbsoluteUri
        End If

        Return New Uri(System.IO.Path.GetFullPath(trimmed)).AbsoluteUri
    End Function


    ''' <summary>
    ''' Euclid's algorithm. For 5760 and 4320: 5760 mod 4320 is 1440, and 4320 mod 1440 is 0, so the
    ''' result is 1440. Two zeros return 0, which UpdateAspectFromPixels replaces with 1.
    ''' </summary>
    Private Shared Function GreatestCommonDivisor(a As Long, b As Long) As Long
        Do While b <> 0
            Dim remainder = a Mod b
            a = b
            b = remainder
        Loop
        Return Math.Abs(a)
    End Function

    ''' <summary>
    ''' Returns the playback flags and media metrics to their defaults before a new source is
    ''' loaded.
    ''' </summary>
    Private Sub ResetState()
        _isLoaded = False
        _firstFrameReady = False
        _canPlay = False
        _isPlaying = False
        _rewindPending = False
        _playPending = False
        _hasVideo = False
        _frameRate = 0
        _width = 0
        _height = 0
        _nativeWidth = 0
        _nativeHeight = 0
        _aspectX = 1
        _aspectY = 1
        _pixelAspectX = 1
        _pixelAspectY = 1
        _duration = 0
        _lastFrameTime = Long.MinValue
        _lastError = String.Empty
    End Sub

    ''' <summary>
    ''' Called by the engine for each notification. Outcomes are gathered under the lock, and Ready
    ''' and Error are raised after the lock is released, so handlers run without holding _syncRoot.
    ''' </summary>
    Private Sub OnEngineEvent(engineEvent As SharpDX.MediaFoundation.MediaEngineEvent, param1 As Long, param2 As Integer)
        Dim raiseReady As Boolean = False
        Dim raiseState As Boolean = False
        Dim errorMessage As String = Nothing

        SyncLock _syncRoot
            ' Notifications arriving after DisposePlayer are ignored.
            If _disposed Then Return

            Select Case engineEvent
                Case SharpDX.MediaFoundation.MediaEngineEvent.NotifyStableState
                    ' param1 carries the event handle for the stable-state wait. Signaling it lets
                    ' engine creation finish.
                    If param1 <> 0 Then
                        SetEvent(New IntPtr(param1))
                    End If
                Case SharpDX.MediaFoundation.MediaEngineEvent.FirstFrameReady
                    _firstFrameReady = True
                Case SharpDX.MediaFoundation.MediaEngineEvent.LoadedMetadata
                    _rewindPending = False
                    _lastError = String.Empty
                    UpdateMetadata()
                    _metadataLoaded = True
                Case SharpDX.MediaFoundation.MediaEngineEvent.CanPlay
                    _rewindPending = False
                    _isLoaded = True
                    raiseReady = True
                    ' Starts a play request made before the engine could play. _canPlay is set
                    ' afterwards, still under the lock.
                    If _playPending Then
                        _playPending = False
                        _engineEx.Play()
                    End If
                    _canPlay = True
                Case SharpDX.MediaFoundation.MediaEngineEvent.Play
                    _isPlaying = True
                Case SharpDX.MediaFoundation.MediaEngineEvent.Pause
                    _isPlaying = False
                ' Abort and Error clear both play flags and raise Error with a fixed message
                ' stored in _lastError.
                Case SharpDX.MediaFoundation.MediaEngineEvent.Abort, SharpDX.MediaFoundation.MediaEngineEvent.Error
                    _isPlaying = False
                    _canPlay = False
                    _lastError = "Media Foundation reported a playback error while opening or decoding the source."
                    errorMessage = _lastError
                Case SharpDX.MediaFoundation.MediaEngineEvent.Ended

            End Select
        End SyncLock

        If raiseReady Then RaiseEvent Ready(Me, EventArgs.Empty)
        If raiseState Then RaiseEvent State(Me, EventArgs.Empty)
        If Not String.IsNullOrEmpty(errorMessage) Then RaiseEvent [Error](Me, errorMessage)
    End Sub

    ''' <summary>
    ''' Shutdown runs before Dispose. Each step has its own Try, so a failing release still clears
    ''' the references.
    ''' </summary>
    Private Sub ReleaseEngine()
        Dim engine = _engineEx
        If engine IsNot Nothing Then
            Try
                engine.Shutdown()
            Catch
            End Try
        End If

        If _engineEx IsNot Nothing Then
            Try
                _engineEx.Dispose()
            Catch
            End Try
            Try
                _engineEx = Nothing
            Catch
            End Try
        End If

        If _engine IsNot Nothing Then
            Try
                _engine.Dispose()
            Catch
            End Try
            Try
                _engine = Nothing
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The Direct3D11 and DXGI views opened from the shared handle are released before the
    ''' Direct3D9 texture that owns the handle. Each step is guarded so that the references are
    ''' cleared even on failure.
    ''' </summary>
    Private Sub ReleaseSurfaces()
        If _dxgiSurface IsNot Nothing Then
            Try
                _dxgiSurface.Dispose()
            Catch
            End Try

            Try
                _dxgiSurface = Nothing
            Catch
            End Try
        End If


        If _sharedTexture IsNot Nothing Then
            Try
                _sharedTexture.Dispose()
            Catch
            End Try
            Try
                _sharedTexture = Nothing
            Catch
            End Try
        End If

        If _surface IsNot Nothing Then
            Try
                _surface.Dispose()
            Catch
            End Try
            Try
                _surface = Nothing
            Catch
            End Try
        End If

        If _texture IsNot Nothing Then
            Try
                _texture.Dispose()
            Catch
            End Try
            Try
                _texture = Nothing
            Catch
            End Try
        End If

        _sharedHandle = IntPtr.Zero

    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New System.ObjectDisposedException(Me.GetType().FullName)
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing. _disposed is set first, so engine callbacks that arrive during
    ''' teardown are ignored.
    ''' </summary>
    Public Sub DisposePlayer()
        If _disposed Then Return
        _disposed = True
        _isLoaded = False
        _canPlay = False
        _isPlaying = False
        _playPending = False
        ReleaseEngine()
        ReleaseSurfaces()
        Try
            System.GC.SuppressFinalize(Me)
        Catch
        End Try
    End Sub
End Class
