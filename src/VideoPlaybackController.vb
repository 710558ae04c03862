' Plays a media file through one of three backends chosen at open time from shared Globals flags:
' a Media Foundation VideoPlayer, a CaptureVideoPlayer sample grabber, or a DirectShow filter
' graph that renders into a VMR-9 renderless presenter. Open selects and loads the backend, then
' waits until it is loaded or reports a usable frame size. Every later member branches on
' _samplePlayer, Globals.UseMediaFoundation and _usesVmrSurface at the moment it is called, so
' changing the global flags after Open sends later calls into another backend's branch.
' TryCopyFrame pulls paced frames into an AnimatedLayer, and Dispose or ReleaseResources tear the
' backend down before the next Open.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DirectShowLib
Imports NetVideoPlayer

''' <summary>
''' Instances share GlobalLock and the decoder flags; everything else belongs to one instance. An
''' instance can be reopened by calling Open again, which disposes its previous backend first.
''' </summary>
Public Class VideoPlaybackController
    Implements IDisposable

    ''' <summary>
    ''' Media Foundation backend. Open creates it only when Globals.UseMediaFoundation is set, and
    ''' Dispose or ReleaseResources drop it.
    ''' </summary>
    Private _mfPlayer As VideoPlayer = Nothing
    ''' <summary>
    ''' Per-instance lock held by the graph and sample grabber parts of StartPlayback and Stop, and
    ''' by Dispose. Pause, seeking and allocator attachment use the shared GlobalLock instead.
    ''' </summary>
    Private _instanceLock As Object = New Object
    ''' <summary>
    ''' Shared by all instances. Once a LAV video decoder load has been tried and failed, BuildGraph
    ''' stops trying it; after a success, every later graph gets the decoder added again.
    ''' </summary>
    Public Shared _videoDecoderTried As Boolean
    ''' <summary>
    ''' Same rule as _videoDecoderTried, applied to the LAV audio decoder.
    ''' </summary>
    Public Shared _audioDecoderTried As Boolean
    Public Shared _graphLoaded As Boolean
    Public Shared _videoDecoderLoaded As Boolean
    Public Shared _dmoChecked As Boolean
    Public Shared _audioDecoderLoaded As Boolean
    Public _playbackThread As Thread = Nothing
    Public FileName As String
    Private _durationUnknown As Boolean = False
    Public _samplePlayer As CaptureVideoPlayer = Nothing
    Public FrameSourceRef As AnimatedLayer = Nothing
    Public _workerThread As Thread = Nothing
    Public TrackIndex As Integer
    ''' <summary>
    ''' _isPlaying and _isPaused are this class's own record of the state. The sample grabber and
    ''' Media Foundation branches of GetPlaybackState answer from them without asking the backend.
    ''' </summary>
    Public _isPlaying As Boolean = False
    Public _isPaused As Boolean = False
    ''' <summary>
    ''' Duration in seconds. The Duration property caches the first non-zero value it reads, and
    ''' Open resets it to 0.
    ''' </summary>
    Public _cachedDuration As Double
    ''' <summary>
    ''' Last known position in 100 ns units. CurrentPosition returns it between real queries, and a
    ''' successful seek sets it directly.
    ''' </summary>
    Public _lastPosition As Long
    ''' <summary>
    ''' Cycles from 0 to 4 inside CurrentPosition, so only one call in five queries the backend.
    ''' </summary>
    Private _positionPollCounter As Integer
    ''' <summary>
    ''' When True, sizes come from IBasicVideo2 and readiness from the graph's IMediaControl rather
    ''' than from the presenter. Open and BuildGraph clear it.
    ''' </summary>
    Public _usesVmrSurface As Boolean
    Public IsLooping As Boolean
    Public SourceUri As String = ""
    Public SourceFilter As IBaseFilter = Nothing
    ''' <summary>
    ''' The VMR's allocator notify interface. AttachAllocator sets it, and RecreateAllocator reuses
    ''' it to hand the VMR a new presenter.
    ''' </summary>
    Private _allocatorNotify As IVMRSurfaceAllocatorNotify9 = Nothing
    Private _lavVideoDecoder As IBaseFilter = Nothing
    Private _lavAudioDecoder As IBaseFilter = Nothing
    Private _extraFilter As IBaseFilter = Nothing
    ''' <summary>
    ''' Frames per second. StartPlayback computes it once from IBasicVideo2, and FrameRate returns
    ''' it on the graph path.
    ''' </summary>
    Private _frameRate As Double
    Public MediaName As String = ""
    Private _graph As IFilterGraph2 = Nothing
    Private _vmrFilter As IBaseFilter = Nothing
    Private _vmrConfig As IVMRFilterConfig9 = Nothing
    Private _mixerControl As IVMRMixerControl9 = Nothing
    Private _basicAudio As IBasicAudio = Nothing
    Private _basicVideo As IBasicVideo2 = Nothing
    Private _videoWindow As IVideoWindow = Nothing
    ''' <summary>
    ''' Custom VMR-9 allocator-presenter. On the graph path, most size, readiness and end-of-stream
    ''' answers come from its properties.
    ''' </summary>
    Private _presenter As Vmr9SurfacePresenter = Nothing
    Private _mediaControl As IMediaControl = Nothing
    Private _mediaSeeking As IMediaSeeking = Nothing
    Private _mediaPosition As IMediaPosition = Nothing
    Private _device As SharpDX.Direct3D9.Device = Nothing
    Private _renderContext As RenderContext = Nothing
    Private _displayIndex As Integer = 0
    Private _openedFile As String
    Private _frameShown As Boolean
    ''' <summary>
    ''' _pendingFile, _pendingAudio and _pendingFlag keep Open's arguments. _pendingAudio also
    ''' decides whether a stepped http seek unmutes the audio afterward.
    ''' </summary>
    Private _pendingFile As String
    Private _pendingAudio As Boolean
    Private _pendingFlag As Boolean
    ''' <summary>
    ''' Set just before RenderFile in BuildGraph. While it is still False after a failed open, Open
    ''' treats the failure as a missing VMR-9 and switches backend.
    ''' </summary>
    Private _graphBuilt As Boolean = False
    Public HasVideo As Boolean = False
    Public HasAudio As Boolean = False
    Public IsEnded As Boolean = False
    Public ScaleMode As Integer
    ''' <summary>
    ''' Frame size read once from the sample grabber in Open. On that path GetVideoWidth and
    ''' GetVideoHeight return these values.
    ''' </summary>
    Private _sampleWidth As Integer = 0
    Private _sampleHeight As Integer = 0
    Public IsReady As Boolean = False
    ''' <summary>
    ''' Environment.TickCount at the last frame copy or render. TryCopyFrame uses it to space its
    ''' work in milliseconds.
    ''' </summary>
    Private _lastFrameTick As Integer
    ''' <summary>
    ''' Counts the first qualifying TryCopyFrame call on the sample grabber path, which returns
    ''' without copying.
    ''' </summary>
    Private _framesDelivered As Integer = 0
    Public IsFullScreen As Boolean
    ''' <summary>
    ''' Set once ReleaseResources has run. It blocks a second release and makes the graph part of
    ''' Stop return early. Open clears it.
    ''' </summary>
    Private _isReleased As Boolean = False
    ''' <summary>
    ''' Shared by all instances. It serializes AttachAllocator, Pause, PauseAndStopPresenting and
    ''' the graph seek across every controller.
    ''' </summary>
    Public Shared GlobalLock As Object = New Object

    ''' <summary>
    ''' Matches the shape of a RemoteCertificateValidationCallback. It accepts a certificate only
    ''' when SslPolicyErrors is None, so any name mismatch, chain error or missing certificate gives
    ''' False.
    ''' </summary>
    Public Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when the chosen backend is loaded and reports a usable frame. On failure
    ''' it disposes what it built and returns False. When the VMR-9 graph could not even be
    ''' assembled, it changes the global backend flags and calls itself again with the same
    ''' arguments. It can block for up to 20 s with Media Foundation and for 15 s or more with the
    ''' graph.
    ''' </summary>
    Public Function Open(ByVal owner As Form, ByVal context As RenderContext, ByVal displayIndex As Integer, ByVal file As String, ByVal flag As Boolean, ByVal withAudio As Boolean) As Boolean
        ' Backend choice for a valid device. Without a shared device the sample grabber is forced.
        ' With a shared device Media Foundation is chosen, unless ForceSampleGrabber is set.
        If context.IsDeviceValid() Then
            If context.SharedDevice Is Nothing Then
                Globals.UseSampleGrabber = True
            Else
                Globals.UseSampleGrabber = False
                Globals.UseMediaFoundation = True
                If Globals.ForceSampleGrabber Then
                    Globals.UseSampleGrabber = True
                    Globals.UseMediaFoundation = False
                End If
            End If
        End If
        ' These overrides run even when the device is invalid. A shared device always turns the
        ' sample grabber off, and ForceSampleGrabber then turns it back on and wins over Media
        ' Foundation.
        If context.SharedDevice IsNot Nothing Then Globals.UseSampleGrabber = False
        If Globals.ForceSampleGrabber Then
            Globals.UseSampleGrabber = True
            Globals.UseMediaFoundation = False
        End If
        ' Media Foundation is kept only when IsModernWindows reports version 6.2 or later. Older
        ' systems fall back to the sample grabber.
        If Globals.UseMediaFoundation And Not IsModernWindows() Then
            Globals.UseMediaFoundation = False
            Globals.UseSampleGrabber = True
        End If
        ' The chosen mode is logged once per run, guarded by a shared flag in Globals.
        If Not Globals.PlaybackModeLogged Then
            Globals.PlaybackModeLogged = True
            If Globals.UseMediaFoundation Then
                Globals.Frontend.LogMessage("Using Media Foundation video playback")
            ElseIf Not Globals.UseSampleGrabber Then
                Globals.Frontend.LogMessage("Using VMR 9 video playback")
            Else
                Globals.Frontend.LogMessage("Using sample grabber playback")
            End If
        End If
        ' Caches from the previous file are cleared, so Duration, CurrentPosition and FrameRate
        ' query the new file afresh.
        _pendingFile = file
        _pendingAudio = withAudio
        _pendingFlag = flag
        _frameRate = 0
        _isPaused = False
        _frameShown = False
        _lastPosition = 0
        _cachedDuration = 0
        ' Tears down this instance's previous backend before anything new is built. With Media
        ' Foundation selected and _usesVmrSurface False, this sets _mfPlayer to Nothing, so a new
        ' player is created below.
        Dispose()
        If Globals.UseSampleGrabber Then
            ' A sample grabber left from an earlier open is stopped, cleaned up and disposed, then
            ' replaced by a fresh one. Each step has its own Try, so one failure does not skip the
            ' rest.
            If _samplePlayer Is Nothing Then
                _samplePlayer = New CaptureVideoPlayer
            Else
                If _isPlaying Then
                    Try
                        _samplePlayer.StopWait()
                    Catch
                    End Try
                End If
                Try
                    _samplePlayer.InternalCleanup()
                Catch
                End Try
                Try
                    _samplePlayer.Dispose()
                Catch
                End Try
                Try
                    _samplePlayer = Nothing
                Catch
                End Try
                _samplePlayer = New CaptureVideoPlayer
            End If
        End If
        ' State for the new file. _isReleased must be cleared here, or ReleaseResources and Stop
        ' would treat the new backend as already released.
        _isReleased = False
        _isPlaying = False
        _isPaused = False
        SourceUri = file
        _openedFile = file
        _renderContext = context
        _displayIndex = displayIndex
        _usesVmrSurface = False
        _frameShown = False
        Try
            ' Media Foundation path. The player is opened and polled with Sleep(0) until IsLoaded.
            ' After 20,000 ms of TickCount it is disposed and Open fails. A True return here skips
            ' the device fetch and all graph code below.
            If Globals.UseMediaFoundation Then
                If _mfPlayer Is Nothing Then
                    Try
                        _mfPlayer = New VideoPlayer(context)
                    Catch
                        Try
                            _mfPlayer.DisposePlayer()
                        Catch
                        End Try
                        Try
                            _mfPlayer = Nothing
                        Catch
                        End Try
                        Return False
                    End Try
                    Try
                        _mfPlayer.Open(_pendingFile, _pendingAudio, 0)
                        Dim startTick As Integer = Environment.TickCount
                        Do While Not _mfPlayer.IsLoaded()
                            Thread.Sleep(0)
                            If Environment.TickCount - startTick > 20000 Then
                                Try
                                    Dispose()
                                Catch
                                End Try
                                Return False
                            End If
                        Loop
                        Return True
                    Catch
                        Try
                            _mfPlayer.DisposePlayer()
                        Catch
                        End Try
                        Try
                            _mfPlayer = Nothing
                        Catch
                        End Try
                        Return False
                    End Try
                End If
            End If
            ' Reached for the sample grabber and VMR-9 paths. The device is later handed to the
            ' presenter that BuildGraph attaches.
            _device = context.GetDevice()
        Catch
            Return False
        End Try
        Try
            Dim startTick As Integer
            ' Sample grabber path. One sample is grabbed so the frame size becomes known. Open
            ' succeeds only when both width and height are positive, so a size of 640×0 fails.
            If _samplePlayer IsNot Nothing Then
                Try
                    If Not _samplePlayer.Open(file, False, withAudio) Then Return False
                Catch
                    Return False
                End Try
                Try
                    _samplePlayer.GrabSample()
                Catch
                    Return False
                End Try
                _sampleWidth = _samplePlayer.VideoWidth()
                _sampleHeight = _samplePlayer.VideoHeight()
                If _samplePlayer.VideoWidth() > 0 And _samplePlayer.VideoHeight() > 0 Then Return True
                Return False
            End If
            ' VMR-9 path. BuildGraph may fail before the VMR was added to the graph (_graphBuilt
            ' still False) while the file exists. Open then switches the global flags and retries
            ' itself: to Media Foundation when a shared device exists and the sample grabber is
            ' not forced, otherwise to the sample grabber.
            If Not BuildGraph(file, withAudio) Then
                Try
                    Dispose()
                Catch
                End Try
                If Not _graphBuilt Then
                    Try
                        If Not Globals.UseSampleGrabber Then
                            If Globals.Frontend.FileExistsAt(file) Then
                                If context.SharedDevice Is Nothing Then
                                    Globals.UseSampleGrabber = True
                                    Globals.Frontend.LogMessage("Detected no VMR 9. Switching to sample grabber")
                                Else
                                    Globals.UseMediaFoundation = True
                                    If Globals.ForceSampleGrabber Then
                                        Globals.UseSampleGrabber = True
                                        Globals.UseMediaFoundation = False
                                    End If
                                    Globals.Frontend.LogMessage("Detected no VMR 9. Switching to Media Foundation")
                                End If
                                Return Open(owner, context, displayIndex, file, flag, withAudio)
                            End If
                        End If
                    Catch
                    End Try
                End If
                Return False
            End If
            ' The graph starts muted unless audio was requested. SetMute maps this to an
            ' IBasicAudio volume of -10000 or 0.
            SetMute(Not withAudio)
            startTick = Environment.TickCount
            Dim waitCount As Integer = 0
            Do
                ' And binds tighter than OrElse. The loop ends when the frame is wider than 5 and
                ' the presenter is ready, or when IsFirstFrameReady reports the presenter failed. 15000
                ' sleeps of at least 1 ms each make this wait 15 s or longer.
                If GetVideoWidth() > 5 And IsGraphReady() OrElse HasPlaybackFailed() Then
                    Exit Do
                End If
                Thread.Sleep(1)
                waitCount += 1
            Loop While waitCount <= 15000
            ' Final check after the wait: both dimensions above 5, presenter not failed, graph
            ' ready. A 4×4 frame, or a wait that ended only by running out of iterations, disposes
            ' the graph and fails.
            If Not (GetVideoWidth() > 5 And GetVideoHeight() > 5 AndAlso Not HasPlaybackFailed()) OrElse Not IsGraphReady() Then
                Try
                    Dispose()
                Catch
                End Try
                Return False
            End If
            Return True
        Catch
            Try
                Dispose()
            Catch
            End Try
            If Not _graphBuilt Then
                Try
                    If Not Globals.UseSampleGrabber Then
                        If Globals.Frontend.FileExistsAt(file) Then
                            If context.SharedDevice IsNot Nothing Then
                                Globals.UseMediaFoundation = True
                                If Globals.ForceSampleGrabber Then
                                    Globals.UseSampleGrabber = True
                                    Globals.UseMediaFoundation = False
                                End If
                                Globals.Frontend.LogMessage("Detected no VMR 9. Switching to Media Foundation")
                            Else
                                Globals.UseSampleGrabber = True
                                Globals.Frontend.LogMessage("Detected no VMR 9. Switching to sample grabber")
                            End If
                            Return Open(owner, context, displayIndex, file, flag, withAudio)
                        End If
                    End If
                Catch
                End Try
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Version test. 6.1 fails because its minor number is below 2, while 6.2 and 6.3 pass. 10.0
    ''' passes through the Major &gt;= 8 branch even though its minor number is 0. The implicit
    ''' return variable starts False.
    ''' </summary>
    Public Function IsModernWindows() As Boolean
        Dim osVersion As Version = Environment.OSVersion.Version
        If (osVersion.Major >= 6 AndAlso Not osVersion.Minor < 2) Or osVersion.Major >= 8 Then
            IsModernWindows = True
        End If
        Return IsModernWindows
    End Function

    ''' <summary>
    ''' Copies or renders the current frame into frame, spaced by _lastFrameTick. The return value
    ''' differs per backend. The sample grabber path returns True whenever a sample player exists,
    ''' even if nothing was copied. Media Foundation returns False while spaced, not playing or
    ''' under 6 pixels wide, and otherwise the CopyFrameTo result. The VMR path returns
    ''' RenderSurface's result.
    ''' </summary>
    Public Function TryCopyFrame(ByRef frame As AnimatedLayer, ByVal force As Boolean) As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 5 AndAlso GetVideoHeight() > 5 AndAlso IsGraphReady() AndAlso _isPlaying AndAlso frame IsNot Nothing Then
                Dim buffer As FrameBuffer
                ' The first qualifying call after construction only counts and returns, so copying
                ' begins on a later call. The counter is never reset.
                If _framesDelivered < 1 Then
                    _framesDelivered += 1
                    Return True
                End If
                ' Starting the clock here means this same call then finds 0 ms elapsed and returns
                ' without copying.
                If _lastFrameTick = 0 Then
                    _lastFrameTick = Environment.TickCount
                End If
                ' Spacing interval: 15 ms when both sides are below 721 pixels, otherwise 29 ms. A
                ' 720×576 clip can copy about every 15 ms. A 1280×720 clip copies only every 29
                ' ms, because 1280 is not below 721.
                If GetVideoWidth() < 721 And GetVideoHeight() < 721 Then
                    If Environment.TickCount - _lastFrameTick < 15 Then
                        Return True
                    End If
                Else
                    If Environment.TickCount - _lastFrameTick < 29 Then
                        Return True
                    End If
                End If
                _lastFrameTick = Environment.TickCount
                buffer = Nothing
                Try
                    buffer = frame.LockBuffer()
                    ' The layer is flagged as upside down before the first copy, so it shows the
                    ' copied rows flipped. The flag is set once and left on.
                    If Not frame.SurfaceInfo.UpsideDown Then
                        frame.SurfaceInfo.UpsideDown = True
                    End If
                    Try
                        ' The copy is limited to the locked buffer's length. A failed grab is
                        ' ignored, and the buffer is still unlocked after it.
                        _samplePlayer.GrabSampleToMemory((buffer.Pointer), Convert.ToInt32(buffer.Length))
                    Catch
                    End Try
                    frame.UnlockBuffer()
                Catch
                    Try
                        If buffer.Pointer = Nothing = False And buffer.Pointer = IntPtr.Zero = False Then
                            Try
                                frame.UnlockBuffer()
                            Catch
                            End Try
                        End If
                    Catch
                    End Try
                End Try
            End If
            Return True
        Else
            If Globals.UseMediaFoundation Then
                If _mfPlayer IsNot Nothing Then
                    If GetVideoWidth() < 6 Then Return False
                    ' When the player cannot play or is not playing, the spacing clock restarts.
                    ' The first frame after it resumes therefore waits a full 15 ms.
                    If Not _mfPlayer.CanPlay() Or Not _mfPlayer.IsPlaying() Then
                        _lastFrameTick = Environment.TickCount
                        Return False
                    End If
                    If GetVideoWidth() > 5 AndAlso IsGraphReady() AndAlso _isPlaying Then
                        If Environment.TickCount - _lastFrameTick < 15 Then Return False
                        If Not _mfPlayer.CanPlay() Or Not _mfPlayer.IsPlaying() Then Return False
                        _lastFrameTick = Environment.TickCount
                        Return _mfPlayer.CopyFrameTo(frame)
                    End If
                    _lastFrameTick = Environment.TickCount
                End If
                Return True
            Else
                If _presenter Is Nothing Then
                    Return False
                Else
                    ' VMR path. RenderSurface draws the presenter's latest surface into frame,
                    ' with force passed through. Calls within 15 ms of the last render return True
                    ' without drawing.
                    If _lastFrameTick = 0 Then
                        _lastFrameTick = Environment.TickCount
                    End If
                    If Environment.TickCount - _lastFrameTick < 15 Then
                        Return True
                    ElseIf GetVideoWidth() > 5 AndAlso IsGraphReady() AndAlso _isPlaying Then
                        _lastFrameTick = Environment.TickCount
                        Return _presenter.RenderSurface(frame, force)
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Assembles a DirectShow graph in this order: optional LAV decoders, a VMR-9 in renderless
    ''' mode wired to this class's presenter, then RenderFile to connect the file's source and
    ''' decoders to it. Returns False for an empty name, a failed allocator attach or any later
    ''' HRESULT failure. The created COM objects stay in fields so that ReleaseGraph can free them.
    ''' </summary>
    Private Function BuildGraph(ByVal file As String, ByVal withAudio As Boolean) As Boolean
        Dim hr As Integer = 0
        _usesVmrSurface = False
        If file = "" Then
            Return False
        Else
            Try
                _graph = CType(New FilterGraph(), IFilterGraph2)
                ' Files with the extension cdg or kar, in any case, get no LAV decoders. For other
                ' files each decoder is added by its filter name from the legacy DirectShow
                ' category. Filters already in the graph are tried first when RenderFile connects
                ' pins.
                If LCase(Replace(Path.GetExtension(file), ".", "")) <> "cdg" And LCase(Replace(Path.GetExtension(file), ".", "")) <> "kar" Then
                    ' Not tried OrElse loaded. The first graph always tries. Later graphs try
                    ' again only if an earlier try succeeded, so a missing decoder costs one
                    ' lookup per run.
                    If Not _videoDecoderTried OrElse _videoDecoderLoaded Then
                        Try
                            _lavVideoDecoder = GraphTools.AddFilterByName(_graph, FilterCategory.LegacyAmFilterCategory, "LAV Video Decoder")
                            If _lavVideoDecoder IsNot Nothing Then _videoDecoderLoaded = True
                        Catch
                        End Try
                        _videoDecoderTried = True
                    End If
                    If Not _audioDecoderTried OrElse _audioDecoderLoaded Then
                        Try
                            _lavAudioDecoder = GraphTools.AddFilterByName(_graph, FilterCategory.LegacyAmFilterCategory, "LAV Audio Decoder")
                            If _lavAudioDecoder IsNot Nothing Then _audioDecoderLoaded = True
                        Catch
                        End Try
                        _audioDecoderTried = True
                    End If
                End If
                Dim mixerPrefs As VMR9MixerPrefs
                ' Errors while creating or configuring the VMR are swallowed here. If the filter
                ' is missing, AttachAllocator fails and BuildGraph returns False without setting
                ' _graphBuilt, which lets Open switch backend. Renderless mode has to be set
                ' before a custom allocator can be attached.
                Try
                    _vmrFilter = CType(New VideoMixingRenderer9(), IBaseFilter)
                    _vmrConfig = CType(_vmrFilter, IVMRFilterConfig9)
                    hr = _vmrConfig.SetRenderingMode(VMR9Mode.Renderless)
                    DsError.ThrowExceptionForHR(hr)
                    hr = _vmrConfig.SetNumberOfStreams(1)
                    DsError.ThrowExceptionForHR(hr)
                Catch
                End Try
                If Not AttachAllocator() Then Return False
                ' With the sample grabber selected, BuildGraph returns True and leaves the graph
                ' unrendered.
                If Globals.UseSampleGrabber Then Return True
                _mixerControl = CType(_vmrFilter, IVMRMixerControl9)
                hr = _mixerControl.GetMixingPrefs(mixerPrefs)
                DsError.ThrowExceptionForHR(hr)
                ' The render-target bits are cleared before YUV is set, because the mask holds a
                ' single target choice. Non-square mixing and no decimation are added alongside
                ' it.
                mixerPrefs = mixerPrefs And Not VMR9MixerPrefs.RenderTargetMask
                mixerPrefs = mixerPrefs Or VMR9MixerPrefs.RenderTargetYUV Or VMR9MixerPrefs.NonSquareMixing Or VMR9MixerPrefs.NoDecimation
                hr = _mixerControl.SetMixingPrefs(mixerPrefs)
                DsError.ThrowExceptionForHR(hr)
                hr = _graph.AddFilter(_vmrFilter, "Video Mixing Renderer 9")
                DsError.ThrowExceptionForHR(hr)
                ' Marked before RenderFile. From here on, Open no longer treats a failure as a
                ' missing VMR-9.
                _graphBuilt = True
                hr = _graph.RenderFile(file, Nothing)
                DsError.ThrowExceptionForHR(hr)
                ' Control, seeking, position, audio and video interfaces are all queried from the
                ' graph object. TryCast leaves a field Nothing when the graph lacks that
                ' interface.
                _mediaControl = TryCast(_graph, IMediaControl)
                _mediaSeeking = TryCast(_graph, IMediaSeeking)
                _mediaPosition = TryCast(_graph, IMediaPosition)
                _basicAudio = TryCast(_graph, IBasicAudio)
                _basicVideo = TryCast(_graph, IBasicVideo2)
                Return True
            Catch
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Detaches and disposes the presenter, then releases each COM wrapper and clears its field.
    ''' Each wrapper is released with ReleaseComObject until its count reaches 0, which makes it
    ''' unusable wherever it is shared. The graph's own filters are removed and released through
    ''' RemoveAllFilters before the graph itself is released.
    ''' </summary>
    Private Sub ReleaseGraph()
        Try
            If _presenter IsNot Nothing Then
                If _presenter.AllocatorNotify IsNot Nothing Then
                    Try
                        ' Passing a null allocator makes the VMR drop its reference to the
                        ' presenter before the presenter is disposed.
                        _presenter.AllocatorNotify.AdviseSurfaceAllocator(IntPtr.Zero, Nothing)
                    Catch
                    End Try
                End If
                Try
                    _presenter.Dispose()
                Catch
                End Try
                Try
                    _presenter = Nothing
                Catch
                End Try
            End If
        Catch
        End Try
        ' Release order: VMR interfaces, decoders and the extra filter first, then the graph.
        If _mixerControl IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_mixerControl) > 0
            Loop
            _mixerControl = Nothing
        End If
        If _vmrConfig IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_vmrConfig) > 0
            Loop
            _vmrConfig = Nothing
        End If
        If _vmrFilter IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_vmrFilter) > 0
            Loop
            _vmrFilter = Nothing
        End If
        Try
            If _lavAudioDecoder IsNot Nothing Then
                Do While Marshal.ReleaseComObject(_lavAudioDecoder) > 0
                Loop
                _lavAudioDecoder = Nothing
            End If
        Catch
        End Try
        Try
            If _lavVideoDecoder IsNot Nothing Then
                Do While Marshal.ReleaseComObject(_lavVideoDecoder) > 0
                Loop
                _lavVideoDecoder = Nothing
            End If
        Catch
        End Try
        Try
            If _extraFilter IsNot Nothing Then
                Do While Marshal.ReleaseComObject(_extraFilter) > 0
                Loop
                _extraFilter = Nothing
            End If
        Catch
        End Try
        If _graph IsNot Nothing Then
            Try
                RemoveAllFilters()
            Catch
            End Try
            Do While Marshal.ReleaseComObject(_graph) > 0
            Loop
            _graph = Nothing
        Else
            Try
                If _lavAudioDecoder IsNot Nothing Then
                    Do While Marshal.ReleaseComObject(_lavAudioDecoder) > 0
                    Loop
                    _lavAudioDecoder = Nothing
                End If
            Catch
            End Try
            Try
                If _lavVideoDecoder IsNot Nothing Then
                    Do While Marshal.ReleaseComObject(_lavVideoDecoder) > 0
                    Loop
                    _lavVideoDecoder = Nothing
                End If
            Catch
            End Try
            Try
                If _extraFilter IsNot Nothing Then
                    Do While Marshal.ReleaseComObject(_extraFilter) > 0
                    Loop
                    _extraFilter = Nothing
                End If
            Catch
            End Try
            Try
                If _vmrFilter IsNot Nothing Then
                    Do While Marshal.ReleaseComObject(_vmrFilter) > 0
                    Loop
                    _vmrFilter = Nothing
                End If
            Catch
            End Try
        End If
        ' Graph-level interfaces are released after the graph. _mixerControl and _vmrConfig are
        ' checked a second time in case an earlier step left them set.
        If _mediaPosition IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_mediaPosition) > 0
            Loop
            _mediaPosition = Nothing
        End If
        If _basicAudio IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_basicAudio) > 0
            Loop
            _basicAudio = Nothing
        End If
        If _basicVideo IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_basicVideo) > 0
            Loop
            _basicVideo = Nothing
        End If
        If _videoWindow IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_videoWindow) > 0
            Loop
            _videoWindow = Nothing
        End If
        If _mediaSeeking IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_mediaSeeking) > 0
            Loop
            _mediaSeeking = Nothing
        End If
        ' SourceFilter is only dropped, not released.
        If SourceFilter IsNot Nothing Then SourceFilter = Nothing
        If _mediaControl IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_mediaControl) > 0
            Loop
            _mediaControl = Nothing
        End If
        If _mixerControl IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_mixerControl) > 0
            Loop
            _mixerControl = Nothing
        End If
        If _vmrConfig IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_vmrConfig) > 0
            Loop
            _vmrConfig = Nothing
        End If
        If _allocatorNotify IsNot Nothing Then
            Do While Marshal.ReleaseComObject(_allocatorNotify) > 0
            Loop
            _allocatorNotify = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Like AttachAllocator, but it always creates a new presenter and does not take GlobalLock. On
    ''' failure it clears the presenter but keeps _allocatorNotify.
    ''' </summary>
    Public Function AttachNewAllocator() As Boolean
        Dim hr As Integer = 0
        Try
            _allocatorNotify = CType(_vmrFilter, IVMRSurfaceAllocatorNotify9)
            _presenter = New Vmr9SurfacePresenter(_device, _renderContext, _displayIndex)
            ' The VMR receives the presenter first, and the presenter then receives the notify
            ' interface. Both HRESULTs become exceptions, so a failure in either step disposes the
            ' presenter.
            hr = _allocatorNotify.AdviseSurfaceAllocator(IntPtr.Zero, _presenter)
            DsError.ThrowExceptionForHR(hr)
            hr = _presenter.AdviseNotify(_allocatorNotify)
            DsError.ThrowExceptionForHR(hr)
            Return True
        Catch
            Try
                _presenter.Dispose()
            Catch
            End Try
            _presenter = Nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Media Foundation's texture when that backend is active, otherwise the presenter's
    ''' texture. Either way the matching object must already exist.
    ''' </summary>
    Public ReadOnly Property FrameTexture() As SharpDX.Direct3D9.Texture
        Get
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                Return _mfPlayer.GetFrameTexture()
            Else
                Return _presenter.Texture
            End If
        End Get
    End Property

    ''' <summary>
    ''' Connects the VMR filter to the presenter. A presenter is built from _device, _renderContext
    ''' and _displayIndex only when none exists, so a presenter kept from an earlier call is reused.
    ''' GlobalLock keeps instances from attaching at the same time. Any failure disposes and clears
    ''' the presenter and returns False.
    ''' </summary>
    Public Function AttachAllocator() As Boolean
        SyncLock GlobalLock
            Dim hr As Integer = 0
            Try
                _allocatorNotify = CType(_vmrFilter, IVMRSurfaceAllocatorNotify9)
                If _presenter Is Nothing Then
                    _presenter = New Vmr9SurfacePresenter(_device, _renderContext, _displayIndex)
                End If
                hr = _allocatorNotify.AdviseSurfaceAllocator(IntPtr.Zero, _presenter)
                DsError.ThrowExceptionForHR(hr)
                hr = _presenter.AdviseNotify(_allocatorNotify)
                DsError.ThrowExceptionForHR(hr)
                Return True
            Catch
                Try
                    _presenter.Dispose()
                Catch
                End Try
                Try
                    _presenter = Nothing
                Catch
                End Try
            End Try
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Stores the device and sends the VMR's notify interface to the current presenter again. It
    ''' needs both a VMR filter and a presenter. The AdviseNotify result is not checked.
    ''' </summary>
    Public Sub SetDevice(ByVal newDevice As SharpDX.Direct3D9.Device)
        _device = newDevice
        Dim notify As IVMRSurfaceAllocatorNotify9 = CType(_vmrFilter, IVMRSurfaceAllocatorNotify9)
        _presenter.AdviseNotify(notify)
    End Sub

    Public Function Play() As Boolean
        Return StartPlayback()
    End Function

    ''' <summary>
    ''' Starts playback on the active backend and returns True only on a change to playing. On every
    ''' backend, calling it while _isPlaying is already True returns False.
    ''' </summary>
    Public Function StartPlayback() As Boolean
        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
            If _isPlaying Then
                Return False
            Else
                Try
                    Dim startTick As Integer
                    If Not _mfPlayer.TryPlay() Then
                        Try
                            Dispose()
                        Catch
                        End Try
                        Return False
                    End If
                    startTick = Environment.TickCount
                    ' Polls with Sleep(0) until the player is playing, can play, has a positive
                    ' width and has a first frame. After 6000 ms it disposes the player and fails.
                    Do While Not _mfPlayer.IsPlaying() Or Not _mfPlayer.CanPlay() Or _mfPlayer.VideoSize().Width <= 0 Or Not _mfPlayer.IsFirstFrameReady()
                        Thread.Sleep(0)
                        If Environment.TickCount - startTick > 6000 Then
                            Try
                                Dispose()
                            Catch
                            End Try
                            Return False
                        End If
                    Loop
                    _isPlaying = True
                    _isPaused = False
                    Return True
                Catch
                    Try
                        Dispose()
                    Catch
                    End Try
                    Return False
                End Try
            End If
        Else
            SyncLock _instanceLock
                Dim state As FilterState
                Dim hr As Integer
                If _samplePlayer IsNot Nothing Then
                    If _isPlaying Then Return False
                    Try
                        If _samplePlayer.PlayWait() Then
                            _isPlaying = True
                            _isPaused = False
                            Return True
                        End If
                    Catch
                    End Try
                    Return False
                End If
                If _mediaControl Is Nothing Then Return False
                ' The graph is run only once the presenter is ready and knows a frame larger than
                ' 5×5, the same condition Open waited for.
                If Not (IsGraphReady() And GetVideoWidth() > 5 And GetVideoHeight() > 5) Then
                    Return False
                End If
                If _isPlaying Then
                    Return False
                End If
                hr = 0
                Try
                    hr = _mediaControl.Run()
                    DsError.ThrowExceptionForHR(hr)
                    ' Waits up to 20,000 ms for the transition to finish before the flags are set.
                    hr = _mediaControl.GetState(20000, state)
                    DsError.ThrowExceptionForHR(hr)
                    Try
                        ' Done only on the first run after an open. AvgTimePerFrame is in seconds,
                        ' so 0.04 s per frame gives a frame rate of 25.
                        If Not _isPaused And _frameRate = 0 Then
                            Dim avgTimePerFrame As Double
                            _basicVideo.get_AvgTimePerFrame(avgTimePerFrame)
                            If avgTimePerFrame > 0 Then _frameRate = 1 / avgTimePerFrame
                        End If
                    Catch
                    End Try
                    ' The presenter is taken out of suspension so it draws again after a Pause.
                    If _presenter IsNot Nothing Then _presenter.IsSuspended = False
                    _isPlaying = True
                    _isPaused = False
                Catch
                    Try
                        ReleaseResources()
                    Catch
                    End Try
                    Return False
                End Try
                Return True
            End SyncLock
        End If
    End Function

    ''' <summary>
    ''' StopPlayback and HaltPlayback both perform the same non-forced Stop.
    ''' </summary>
    Public Sub StopPlayback()
        Me.Stop(False)
    End Sub

    Public Sub HaltPlayback()
        Me.Stop(False)
    End Sub

    ''' <summary>
    ''' Media Foundation stops the player and returns, and the sample grabber waits for its own
    ''' stop. The graph is stopped only when it is playing or paused, not released, ready and at
    ''' least 2×2. On each path that reaches a backend, the flags are cleared even if the stop call
    ''' throws.
    ''' </summary>
    Public Sub [Stop](ByVal force As Boolean)
        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
            If _mfPlayer IsNot Nothing Then
                Try
                    If _isPlaying Or _isPaused Then _mfPlayer.Stop()
                Catch
                End Try
                _isPlaying = False
                _isPaused = False
                Return
            End If
        End If
        SyncLock _instanceLock
            Dim hr As Integer
            If _samplePlayer IsNot Nothing Then
                Try
                    If _isPlaying Or _isPaused Then _samplePlayer.StopWait()
                Catch
                End Try
                _isPlaying = False
                _isPaused = False
                Return
            End If
            If Not _isPlaying And Not _isPaused OrElse _isReleased Then Return
            If _mediaControl Is Nothing Then Return
            If Not (GetVideoWidth() >= 2 AndAlso GetVideoHeight() >= 2) OrElse Not IsGraphReady() Then Return
            _isPlaying = False
            _isPaused = False
            hr = 0
            Try
                Dim state As FilterState
                ' Waits for any pending transition, stops the graph, then waits up to 20,000 ms
                ' again for the stopped state.
                hr = _mediaControl.GetState(20000, state)
                DsError.ThrowExceptionForHR(hr)
                hr = _mediaControl.Stop()
                _mediaControl.GetState(20000, state)
            Catch
            End Try
            ' Zeroing LastPresentTick keeps the stall timers in IsAtEnd and IsFinished from firing
            ' on a stopped graph. Clearing _lastPosition makes CurrentPosition start again from
            ' the backend's value.
            If _presenter IsNot Nothing Then _presenter.LastPresentTick = 0
            _lastPosition = 0
            _isPlaying = False
            _isPaused = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pauses only a playing backend and swaps the flags to paused. On the graph path it also
    ''' suspends the presenter so it stops drawing.
    ''' </summary>
    Public Sub Pause()
        If _samplePlayer IsNot Nothing Then
            If _isPaused Then Return
            If Not _isPlaying Then Return
            Try
                _samplePlayer.Pause()
            Catch
            End Try
            _isPaused = True
            _isPlaying = False
        Else
            ' After the Media Foundation pause, control continues into the graph block below. That
            ' block returns at once, because _isPlaying is now False.
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If Not _isPlaying Then Return
                _isPlaying = False
                _isPaused = True
                _mfPlayer.PausePlayback()
            End If
            SyncLock GlobalLock
                If _mediaControl Is Nothing Then Return
                If Not _isPlaying Then Return
                ' The graph is paused only when the picture is at least 5×5 and ready, and,
                ' outside VMR surface mode, a presenter exists.
                If Not (GetVideoWidth() >= 5 AndAlso GetVideoHeight() >= 5) OrElse Not IsGraphReady() Then Return
                If Not _usesVmrSurface Then
                    If _presenter Is Nothing Then Return
                End If
                If _isPaused Then Return
                _isPlaying = False
                _isPaused = True
                If _mediaControl IsNot Nothing And (_presenter IsNot Nothing Or _usesVmrSurface) Then
                    _mediaControl.Pause()
                    If _presenter IsNot Nothing Then _presenter.IsSuspended = True
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Same as Pause for the graph, but it waits up to 20,000 ms for the paused state, then tells
    ''' the presenter to stop presenting. A second call while already paused only clears _isPlaying.
    ''' There is no Media Foundation branch, so that backend reaches the graph block.
    ''' </summary>
    Public Sub PauseAndStopPresenting()
        If _samplePlayer IsNot Nothing Then
            If _isPaused Then Return
            If Not _isPlaying Then Return
            Try
                _samplePlayer.Pause()
            Catch
            End Try
            _isPaused = True
            _isPlaying = False
        Else
            SyncLock GlobalLock
                If _mediaControl Is Nothing Then Return
                If Not _isPlaying Then Return
                If Not (GetVideoWidth() >= 5 AndAlso GetVideoHeight() >= 5) OrElse Not IsGraphReady() Then Return
                If Not _usesVmrSurface Then
                    If _presenter Is Nothing Then Return
                End If
                If _isPaused Then
                    _isPlaying = False
                    Return
                End If
                _isPlaying = False
                _isPaused = True
                _mediaControl.Pause()
                Dim state As FilterState
                _mediaControl.GetState(20000, state)
                _presenter.IsSuspended = True
                _presenter.StopPresenting(IntPtr.Zero)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Resumes from a pause. The sample grabber and Media Foundation go through PlayWait or Play
    ''' and then set the flags. The graph is run only when its state, read without waiting, is
    ''' Paused.
    ''' </summary>
    Public Sub ResumePlayback()
        Dim state As FilterState
        If _samplePlayer IsNot Nothing Then
            Try
                _samplePlayer.PlayWait()
                _isPaused = False
                _isPlaying = True
            Catch
            End Try
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                Try
                    Play()
                    _isPaused = False
                    _isPlaying = True
                Catch
                End Try
            Else
                If _mediaControl Is Nothing Then Return
                _mediaControl.GetState(0, state)
                If state = FilterState.Paused Then _mediaControl.Run()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the IBasicAudio HRESULT, or 0 when there is no graph. Volume uses IBasicAudio's
    ''' scale, where 0 is full level and -10000 is silence.
    ''' </summary>
    Private Function SetVolume(ByVal volume As Integer) As Integer
        If _graph Is Nothing OrElse _basicAudio Is Nothing Then
            Return 0
        Else
            Return _basicAudio.put_Volume(volume)
        End If
    End Function

    ''' <summary>
    ''' Returns the volume. It returns 0 when there is no graph or the call returned -1, and passes
    ''' any other negative HRESULT back unchanged.
    ''' </summary>
    Private Function GetVolume() As Integer
        Dim hr As Integer = 0
        Dim volume As Integer = 0
        If _graph Is Nothing OrElse _basicAudio Is Nothing Then
            Return 0
        Else
            hr = _basicAudio.get_Volume(volume)
            If hr = -1 Then
                Return 0
            ElseIf hr < 0 Then
                Return hr
            Else
                Return volume
            End If
        End If
    End Function

    Private Function SetMute(ByVal mute As Boolean) As Integer
        If mute Then
            Return SetVolume(-10000)
        Else
            Return SetVolume(0)
        End If
    End Function

    ''' <summary>
    ''' IMediaPosition reports the duration in seconds as a Double, which is truncated here, so 93.7
    ''' s gives 93. Returns 0 until the frame is at least 2×2 and the graph is ready.
    ''' </summary>
    Public ReadOnly Property DurationSeconds() As Integer
        Get
            If GetVideoWidth() < 2 OrElse GetVideoHeight() < 2 Then
                Return 0
            Else
                If Not IsGraphReady() Then
                    Return 0
                Else
                    Dim seconds As Double = 0
                    If _mediaPosition IsNot Nothing Then _mediaPosition.get_Duration(seconds)
                    Return Convert.ToInt32(Math.Truncate(seconds))
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Duration in 100 ns units. The sample grabber's value passes straight through. Otherwise the
    ''' seconds are cached in _cachedDuration and scaled by 10,000,000, so 93.7 s becomes
    ''' 937,000,000. A zero reading is not kept and is asked for again on the next call.
    ''' </summary>
    Public ReadOnly Property Duration() As Long
        Get
            If GetVideoWidth() < 2 OrElse GetVideoHeight() < 2 Then
                Return 0
            Else
                If _samplePlayer IsNot Nothing Then
                    Try
                        Return _samplePlayer.GetDuration()
                    Catch
                        Return 0
                    End Try
                Else
                    If Not IsGraphReady() Then
                        Return 0
                    Else
                        If Not Globals.UseMediaFoundation Or _usesVmrSurface Then
                            If Not _usesVmrSurface Then
                                If _presenter Is Nothing Then Return 0
                            End If
                        End If
                        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                            If _durationUnknown Then
                                Return 0
                            Else
                                If _cachedDuration > 0 Then
                                    Return Convert.ToInt64(Math.Truncate(_cachedDuration * 10000000.0))
                                Else
                                    _cachedDuration = _mfPlayer.GetDuration()
                                    Return Convert.ToInt64(Math.Truncate(_cachedDuration * 10000000.0))
                                End If
                            End If
                        Else
                            If Not _usesVmrSurface Then
                                If _presenter Is Nothing Then Return 0
                            End If
                            If _durationUnknown Then
                                Return 0
                            Else
                                If _cachedDuration > 0 Then
                                    Return Convert.ToInt64(Math.Truncate(_cachedDuration * 10000000.0))
                                Else
                                    If _mediaPosition IsNot Nothing Then _mediaPosition.get_Duration(_cachedDuration)
                                    Return Convert.ToInt64(Math.Truncate(_cachedDuration * 10000000.0))
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' A live _playbackThread always means not at end. The sample grabber, only while playing and
    ''' visible, and Media Foundation compare the position with the duration minus 3000 units (0.3
    ''' ms). Dividing both sides by 5,000,000 does not change the result, so a 600,000,000 duration
    ''' counts as ended from 599,997,000.
    ''' </summary>
    Public ReadOnly Property IsAtEnd() As Boolean
        Get
            If _playbackThread IsNot Nothing Then
                If _playbackThread.IsAlive Then Return False
            End If
            If _samplePlayer IsNot Nothing Then
                If _isPlaying AndAlso HasVisibleVideo() AndAlso IsGraphReady() Then
                    If CurrentPosition() / 5000000.0 >= (Duration - 3000L) / 5000000.0 Then Return True
                End If
                Return False
            Else
                If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                    If CurrentPosition() / 5000000.0 >= (Duration - 3000L) / 5000000.0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' Graph path. It reports the end when there is no position or control
                    ' interface, when the graph is stopped, or when the position has reached the
                    ' duration. A paused graph is never at end.
                    If _mediaPosition Is Nothing Then
                        Return True
                    End If
                    If _mediaControl IsNot Nothing Then
                        Dim state As FilterState
                        _mediaControl.GetState(0, state)
                        If state = FilterState.Stopped Then Return True
                        If state = FilterState.Paused Then Return False
                    Else
                        Return True
                    End If
                    If Duration > 0L And CurrentPosition() > 0L Then
                        If Duration = CurrentPosition() Or CurrentPosition() > Duration Then Return True
                    End If
                    ' Stall rule: once the presenter has presented at least once, more than 25,000
                    ' ms without a new present counts as the end.
                    If Not _usesVmrSurface Then
                        If _presenter IsNot Nothing Then
                            If _presenter.LastPresentTick <> 0 Then
                                If _mediaPosition IsNot Nothing And _mediaControl IsNot Nothing Then
                                    If Environment.TickCount - _presenter.LastPresentTick > 25000 Then Return True
                                End If
                            End If
                        End If
                    End If
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like IsAtEnd, with these differences. The graph path never compares position with duration,
    ''' treats one fixed position value as finished, and uses a 5,000 ms stall limit. There is no
    ''' Media Foundation branch, so without a graph it reports True. A paused graph gets no special
    ''' case.
    ''' </summary>
    Public ReadOnly Property IsFinished() As Boolean
        Get
            If _playbackThread IsNot Nothing Then
                If _playbackThread.IsAlive Then Return False
            End If
            If _samplePlayer IsNot Nothing Then
                If _isPlaying AndAlso HasVisibleVideo() AndAlso IsGraphReady() Then
                    If CurrentPosition() / 5000000.0 >= (Duration - 3000L) / 5000000.0 Then Return True
                End If
                Return False
            Else
                If _mediaPosition Is Nothing Then
                    Return True
                End If
                If _mediaControl IsNot Nothing Then
                    Dim state As FilterState
                    _mediaControl.GetState(0, state)
                    If state = FilterState.Stopped Then Return True
                Else
                    Return True
                End If
                If CurrentPosition() = 576460752303423487L Then
                    Return True
                Else
                    If Duration <> 0L Or CurrentPosition() <> 0L Then
                    End If
                    If Not _usesVmrSurface Then
                        If _presenter IsNot Nothing Then
                            If _presenter.LastPresentTick <> 0 Then
                                If _mediaPosition IsNot Nothing And _mediaControl IsNot Nothing Then
                                    If Environment.TickCount - _presenter.LastPresentTick > 5000 Then Return True
                                End If
                            End If
                        End If
                    End If
                    Return False
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The sample grabber needs any positive width, and Media Foundation a width above 6. On the
    ''' presenter path the presenter must have started rendering.
    ''' </summary>
    Public Function IsVideoAvailable() As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If GetVideoWidth() > 6 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If _presenter Is Nothing Then
                    Return False
                Else
                    Return _presenter.HasStartedRendering
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Position in 100 ns units, with the sample grabber asked on every call. Elsewhere it is
    ''' throttled: the counter runs 0, 1, 2, 3, 4 and back to 0. Only the call that finds it at 0
    ''' queries the backend, and the four calls after it return _lastPosition when that is positive.
    ''' </summary>
    Public Function CurrentPosition() As Long
        If GetVideoWidth() < 2 OrElse GetVideoHeight() < 2 Then
            Return 0
        Else
            If Not IsGraphReady() Then
                Return 0
            Else
                Dim position As Long
                If _samplePlayer IsNot Nothing Then
                    Try
                        Return _samplePlayer.GetCurrentPosition()
                    Catch
                        Return 0
                    End Try
                Else
                    ' Outside Media Foundation, the graph must have IMediaControl and
                    ' IMediaSeeking, plus a presenter unless VMR surface mode is on.
                    If Not Globals.UseMediaFoundation Or _usesVmrSurface Then
                        If _mediaControl Is Nothing Then
                            Return 0
                        End If
                        If Not _usesVmrSurface Then
                            If _presenter Is Nothing Then
                                Return 0
                            End If
                        End If
                        If _mediaSeeking Is Nothing Then
                            Return 0
                        End If
                    End If
                    If _positionPollCounter = 0 Then
                        _positionPollCounter += 1
                    Else
                        _positionPollCounter += 1
                        If _positionPollCounter > 4 Then _positionPollCounter = 0
                        If _lastPosition > 0 Then
                            Return _lastPosition
                        End If
                    End If
                    position = 0
                    If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                        position = CLng(Math.Truncate(_mfPlayer.GetPosition() * 10000000.0))
                    Else
                        _mediaSeeking.GetCurrentPosition(position)
                    End If
                    ' A reading below the cache is taken as it is for Media Foundation, but on the
                    ' graph path the cache becomes Duration instead. A zero reading never
                    ' overwrites the cache.
                    If _lastPosition > position Then
                        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                            _lastPosition = position
                        Else
                            _lastPosition = Duration
                        End If
                    Else
                        If position > 0 Then _lastPosition = position
                    End If
                    Return _lastPosition
                End If
            End If
        End If
    End Function

    Public Function SeekTo(ByVal position As Long) As Boolean
        Return SeekInternal(position)
    End Function

    ''' <summary>
    ''' Moves to position in 100 ns units. The sample grabber waits for its own seek. Media
    ''' Foundation converts to seconds, rejects negative positions and returns True even if Seek
    ''' throws. The graph path needs a ready picture of at least 2×2 and a known duration.
    ''' </summary>
    Public Function SeekInternal(ByVal position As Long) As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() < 2 OrElse GetVideoHeight() < 2 Then
                Return False
            Else
                Try
                    Return _samplePlayer.SeekWait(position)
                Catch
                    Return False
                End Try
            End If
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If position < 0 Then
                    Return False
                Else
                    Dim seconds As Double = 0
                    Try
                        seconds = position / 10000000.0
                        If seconds >= 0 Then
                            _mfPlayer.Seek(seconds)
                            _lastPosition = position
                        End If
                    Catch
                    End Try
                    Return True
                End If
            Else
                SyncLock GlobalLock
                    If _mediaControl Is Nothing Then
                        Return False
                    End If
                    If GetVideoWidth() < 2 OrElse GetVideoHeight() < 2 Then
                        Return False
                    End If
                    If Not IsGraphReady() Then
                        Return False
                    End If
                    If Not (Duration > 0L) Then
                        Return False
                    End If
                    Try
                        Dim hr As Integer
                        Dim steps As Integer = 0
                        Dim pumpCounter As Integer = 0
                        Dim current As Long = 0
                        ' InStr returning 1 means the lowercased name begins with http:. Any other
                        ' name, local or remote, takes the single seek below.
                        If InStr(LCase(_openedFile), "http:") = 1 Then
                            SetMute(True)
                            current = CurrentPosition()
                            ' Streams opened from an http: address are not sought in one jump.
                            ' They are advanced with audio muted in hops of 17 s (170,000,000
                            ' units of 100 ns). Each hop waits up to 10 s for the state change.
                            ' The loop stops after 1000 hops or when SetPositions fails. From 0 to
                            ' a 60 s target it seeks to 17, 34 and 51 s, then to 60 s, because 51 s
                            ' is no longer below 60 − 17 s.
                            Do While current < position - 170000001L
                                steps += 1
                                hr = _mediaSeeking.SetPositions(New DsLong(current + 170000000L), AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                                If hr < 0 Then
                                    Exit Do
                                End If
                                Thread.Sleep(1)
                                Dim state As FilterState
                                _mediaControl.GetState(10000, state)
                                current += 170000000L
                                If steps > 1000 Then
                                    Exit Do
                                End If
                                pumpCounter += 1
                                ' Every fourth hop, the front end processes its pending events
                                ' while the walk goes on.
                                If pumpCounter = 4 Then
                                    Globals.Frontend.ProcessPendingEvents()
                                    pumpCounter = 0
                                End If
                            Loop
                            hr = _mediaSeeking.SetPositions(New DsLong(position), AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                            ' Audio is restored as Open requested it, even when the final seek
                            ' failed.
                            SetMute(Not _pendingAudio)
                            ' The target is recorded once the last seek reached it.
                            If hr < 0 Then Return False
                            _lastPosition = position
                            Return True
                        End If
                        hr = _mediaSeeking.SetPositions(New DsLong(position), AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                        ' Only this one failure code rejects the seek. Any other result, including
                        ' other negative ones, records the position.
                        If hr = -2147467259 Then
                            Return False
                        End If
                        _lastPosition = position
                        Return True
                    Catch
                    End Try
                    Return False
                End SyncLock
            End If
        End If
    End Function

    ''' <summary>
    ''' Takes effect only in VMR surface mode with IBasicVideo2 present; otherwise it does nothing.
    ''' </summary>
    Public Sub SetDestinationRect(ByVal rect As System.Drawing.Rectangle)
        If Not _usesVmrSurface Then Return
        If _basicVideo Is Nothing Then Return
        _basicVideo.SetDestinationPosition(rect.Left, rect.Top, rect.Width, rect.Height)
    End Sub

    Public Property Volume() As Integer
        Get
            Return GetVolume()
        End Get
        Set(ByVal value As Integer)
            SetVolume(value)
        End Set
    End Property

    ''' <summary>
    ''' Tries the sample grabber's FPS first and falls through when that throws. Next comes Media
    ''' Foundation's rate. Otherwise it returns the value StartPlayback derived, which is 0 before
    ''' the first run.
    ''' </summary>
    Public ReadOnly Property FrameRate() As Double
        Get
            If _samplePlayer IsNot Nothing Then
                Try
                    Return _samplePlayer.FPS()
                Catch
                End Try
            End If
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If Not _usesVmrSurface Then
                    Return _mfPlayer.GetFrameRate()
                End If
            End If
            Return _frameRate
        End Get
    End Property

    ''' <summary>
    ''' The presenter path prefers NativeVideoSize and falls back to SourceSize when that width is
    ''' 0. VMR surface mode without IBasicVideo2 reports 2×2.
    ''' </summary>
    Public ReadOnly Property VideoSize() As Size
        Get
            If _samplePlayer IsNot Nothing Then
                Return New Size(GetVideoWidth(), GetVideoHeight())
            Else
                Dim width, height As Integer
                If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                    Return New Size(_mfPlayer.VideoSize().Width, _mfPlayer.VideoSize().Height)
                Else
                    If Not _usesVmrSurface Then
                        If _presenter Is Nothing Then
                            Return New Size(0, 0)
                        Else
                            If _presenter.NativeVideoSize.Width = 0 Then
                                Return _presenter.SourceSize
                            Else
                                Return _presenter.NativeVideoSize
                            End If
                        End If
                    Else
                        If _basicVideo Is Nothing Then
                            Return New Size(2, 2)
                        Else
                            _basicVideo.get_VideoWidth(width)
                            _basicVideo.get_VideoHeight(height)
                            Return New Size(width, height)
                        End If
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The sample grabber size assumes a 4:3 picture. Landscape 640×360 gives 640×480, and portrait
    ''' 480×640 gives 480×640. A square frame gives 0×0 because neither branch applies. Media
    ''' Foundation divides the width by the aspect ratio, so 1920 / 1.7778 gives 1080. The presenter
    ''' path returns ARRatio unless its width is 0.
    ''' </summary>
    Public ReadOnly Property NativeSize() As Size
        Get
            Dim width, height As Integer
            If _samplePlayer IsNot Nothing Then
                Try
                    If _sampleWidth > _sampleHeight Then
                        Return New Size(_sampleWidth, Convert.ToInt32(_sampleWidth / 1.33333333333333))
                    End If
                    If _sampleWidth < _sampleHeight Then
                        Return New Size(_sampleWidth, Convert.ToInt32(_sampleWidth * 1.33333333333333))
                    End If
                Catch
                End Try
                Return New Size(0, 0)
            Else
                If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                    If _mfPlayer Is Nothing Then
                        Return New Size(0, 0)
                    Else
                        If _mfPlayer.AspectRatio() = 0 Then
                            Return New Size(GetVideoWidth(), GetVideoHeight())
                        Else
                            Return New Size(GetVideoWidth(), CInt(GetVideoWidth() / _mfPlayer.AspectRatio()))
                        End If
                    End If
                Else
                    If Not _usesVmrSurface Then
                        If _presenter Is Nothing Then
                            Return New Size(0, 0)
                        Else
                            If _presenter.ARRatio.Width = 0 Then
                                Return _presenter.SourceSize
                            Else
                                Return _presenter.ARRatio
                            End If
                        End If
                    Else
                        If _basicVideo Is Nothing Then
                            Return New Size(2, 2)
                        Else
                            _basicVideo.GetVideoSize(width, height)
                            Return New Size(width, height)
                        End If
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same 4:3 rule as NativeSize for the sample grabber, except that a square frame counts as
    ''' landscape, so 500×500 gives 500×375.
    ''' </summary>
    Public ReadOnly Property DisplaySize() As Size
        Get
            Dim width, height As Integer
            If _samplePlayer IsNot Nothing Then
                Try
                    If Not (_sampleWidth < _sampleHeight) Then
                        Return New Size(_sampleWidth, Convert.ToInt32(_sampleWidth / 1.33333333333333))
                    End If
                    If _sampleWidth < _sampleHeight Then
                        Return New Size(_sampleWidth, Convert.ToInt32(_sampleWidth * 1.33333333333333))
                    End If
                    Return New Size(_sampleWidth, Convert.ToInt32(_sampleWidth / 1.33333333333333))
                Catch
                    Return New Size(0, 0)
                End Try
            Else
                If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                    If _mfPlayer Is Nothing Then
                        Return New Size(0, 0)
                    Else
                        If _mfPlayer.GetAspectRatio() = 0 Then
                            Return New Size(GetVideoWidth(), GetVideoHeight())
                        Else
                            Return New Size(GetVideoWidth(), CInt(GetVideoWidth() / _mfPlayer.AspectRatio()))
                        End If
                    End If
                Else
                    If Not _usesVmrSurface Then
                        If _presenter Is Nothing Then
                            Return New Size(0, 0)
                        Else
                            If _presenter.ARRatio.Width = 0 Then
                                Return _presenter.SourceSize
                            Else
                                ' An ARRatio with both parts under 20 is read as a ratio, not a
                                ' size. The source width is scaled by the ratio divided by the
                                ' source aspect, so 720×576 at 16:9 gives 720 × (1.7778 / 1.25) =
                                ' 1024, that is 1024×576. Larger values are returned as a size.
                                If _presenter.ARRatio.Width < 20 And _presenter.ARRatio.Height < 20 Then
                                    Return New Size(Convert.ToInt32(_presenter.SourceSize.Width * (_presenter.ARRatio.Width / _presenter.ARRatio.Height / (_presenter.SourceSize.Width / _presenter.SourceSize.Height))), _presenter.SourceSize.Height)
                                Else
                                    Return _presenter.ARRatio
                                End If
                            End If
                        End If
                    Else
                        _basicVideo.GetVideoSize(width, height)
                        Return New Size(width, height)
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Width as each backend reports it: the sample grabber width stored by Open, the Media
    ''' Foundation video width (0 without a player), the presenter's SourceSize width (0 while
    ''' unknown), or IBasicVideo2 in VMR surface mode. Most readiness checks in this class compare
    ''' this value against small limits such as 2, 5 or 6.
    ''' </summary>
    Public Function GetVideoWidth() As Integer
        Dim width As Integer
        If _samplePlayer IsNot Nothing Then
            Return _sampleWidth
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If _mfPlayer Is Nothing Then
                    Return 0
                Else
                    Return _mfPlayer.VideoSize().Width
                End If
            Else
                If Not _usesVmrSurface Then
                    If _presenter Is Nothing Then
                        Return 0
                    Else
                        If _presenter.SourceSize = New Size(0, 0) Then
                            Return 0
                        Else
                            If _presenter.SourceSize.Width = 0 Then
                                Return 0
                            Else
                                Return _presenter.SourceSize.Width
                            End If
                        End If
                    End If
                Else
                    _basicVideo.get_VideoWidth(width)
                    Return width
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Height counterpart of GetVideoWidth, with the same source for each backend.
    ''' </summary>
    Public Function GetVideoHeight() As Integer
        Dim height As Integer
        If _samplePlayer IsNot Nothing Then
            Return _sampleHeight
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If _mfPlayer Is Nothing Then
                    Return 0
                Else
                    Return _mfPlayer.VideoSize().Height
                End If
            Else
                If Not _usesVmrSurface Then
                    If _presenter Is Nothing Then
                        Return 0
                    Else
                        If _presenter.SourceSize = New Size(0, 0) Then
                            Return 0
                        Else
                            If _presenter.SourceSize.Height = 0 Then
                                Return 0
                            Else
                                Return _presenter.SourceSize.Height
                            End If
                        End If
                    End If
                Else
                    _basicVideo.get_VideoHeight(height)
                    Return height
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' On the presenter path it reports FrameRequested, which ResetFramePresented clears.
    ''' </summary>
    Public Function HasVideoFrame() As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If GetVideoWidth() > 6 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If _presenter Is Nothing Then
                    Return False
                Else
                    Return _presenter.FrameRequested
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' VMR surface mode is always ready, and Media Foundation needs a width above 6. The presenter
    ''' path reports IsRenderTargetSet. The sample grabber has no branch of its own and reaches the
    ''' presenter test.
    ''' </summary>
    Public Function IsVideoReady() As Boolean
        If _usesVmrSurface Then
            Return True
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If GetVideoWidth() > 6 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If _presenter Is Nothing Then
                    Return False
                Else
                    Return _presenter.IsRenderTargetSet
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' On the presenter path it reports IsPresentPending. IsAtEnd and IsFinished use this check on
    ''' the sample grabber path.
    ''' </summary>
    Public Function HasVisibleVideo() As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If GetVideoWidth() > 6 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If _usesVmrSurface Then
                    Return True
                Else
                    If _presenter Is Nothing Then
                        Return False
                    Else
                        Return _presenter.IsPresentPending
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Clears FrameRequested, so HasVideoFrame returns False until the presenter sets it again.
    ''' </summary>
    Public Sub ResetFramePresented()
        If _usesVmrSurface Then Return
        If _presenter Is Nothing Then Return
        _presenter.FrameRequested = False
    End Sub

    Public Sub Reserved()
    End Sub

    ''' <summary>
    ''' Requires a presenter.
    ''' </summary>
    Public Sub FlushAllocator()
        _presenter.ReleaseSurfaces()
    End Sub

    ''' <summary>
    ''' The sample grabber and Media Foundation answer from the flags once a width is known. The
    ''' graph path reports Stopped unless it is ready, at least 2×2 and _isPlaying is set. It then
    ''' returns the flags or, with queryGraph, the graph's state read without waiting. Pause clears
    ''' _isPlaying, so a paused graph reports Stopped here.
    ''' </summary>
    Public Function GetPlaybackState(ByVal queryGraph As Boolean) As FilterState
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                If _isPaused Then Return FilterState.Paused
                If _isPlaying Then Return FilterState.Running
            End If
        End If
        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
            If GetVideoWidth() > 0 Then
                If _isPaused Then Return FilterState.Paused
                If _isPlaying Then Return FilterState.Running
            End If
        End If
        If _mediaControl Is Nothing Then
            Return FilterState.Stopped
        Else
            If _presenter Is Nothing And Not _usesVmrSurface Then
                Return FilterState.Stopped
            Else
                If GetVideoWidth() < 2 Or GetVideoHeight() < 2 Then
                    Return FilterState.Stopped
                Else
                    If Not IsGraphReady() Then
                        Return FilterState.Stopped
                    Else
                        If Not _isPlaying Then
                            Return FilterState.Stopped
                        Else
                            If Not queryGraph Then
                                If _isPaused Then Return FilterState.Paused
                                If _isPlaying Then Return FilterState.Running
                            End If
                            Dim state As FilterState = FilterState.Stopped
                            _mediaControl.GetState(0, state)
                            Return state
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the VMR's result of taking the new presenter, or 0 with no VMR. The old presenter is
    ''' disposed once the VMR holds the new one.
    ''' </summary>
    Public Function RecreateAllocator(ByVal newDevice As SharpDX.Direct3D9.Device, ByVal displayIndex As Integer) As Integer
        ' The device and display index are stored first, so later AttachAllocator calls build
        ' presenters for them too. Without an allocator notify, the new presenter is not handed to
        ' the VMR, hr stays 0 and the old presenter is still disposed.
        _device = newDevice
        _displayIndex = displayIndex
        Dim oldPresenter As Vmr9SurfacePresenter = _presenter
        _presenter = New Vmr9SurfacePresenter(_device, _renderContext, _displayIndex)
        Dim hr As Integer
        If _allocatorNotify IsNot Nothing Then
            hr = _allocatorNotify.AdviseSurfaceAllocator(IntPtr.Zero, _presenter)
            _presenter.AdviseNotify(_allocatorNotify)
        End If
        If oldPresenter IsNot Nothing AndAlso hr >= 0 Then oldPresenter.Dispose()
        Return hr
    End Function

    ''' <summary>
    ''' Collects every filter from the graph's enumerator, one per Next call, and removes them only
    ''' afterward, so the graph does not change while it is being enumerated. Enumeration stops when
    ''' Next returns anything other than 0 (S_OK), or after more than 10 exceptions from Next. Each
    ''' filter is then removed from the graph and its wrapper released to a count of 0. All errors
    ''' are swallowed.
    ''' </summary>
    Public Sub RemoveAllFilters()
        Try
            Dim hr As Integer = 0
            Dim enumFilters As IEnumFilters
            Dim filters As New ArrayList
            If _graph Is Nothing Then
                Exit Sub
            End If
            hr = _graph.EnumFilters(enumFilters)
            DsError.ThrowExceptionForHR(hr)
            Dim fetchedFilters(0) As IBaseFilter
            Dim fetched As IntPtr = IntPtr.Zero
            Dim result As Integer = 0
            result = enumFilters.Next(fetchedFilters.Length, fetchedFilters, fetched)
            Dim failures As Integer = 0
            Do While result = 0 And failures <= 10
                For i As Integer = 0 To UBound(fetchedFilters)
                    Try
                        filters.Add(fetchedFilters(i))
                    Catch
                    End Try
                Next
                Try
                    result = enumFilters.Next(fetchedFilters.Length, fetchedFilters, fetched)
                Catch
                    failures += 1
                End Try
            Loop
            Try
                For i As Integer = 0 To filters.Count - 1
                    Try
                        Dim filter As IBaseFilter
                        Try
                            filter = CType(filters(i), IBaseFilter)
                        Catch
                            Try
                                Do While Marshal.ReleaseComObject(filters(i)) > 0
                                Loop
                            Catch
                            End Try
                            filters(i) = Nothing
                            Continue For
                        End Try
                        Try
                            hr = _graph.RemoveFilter(filter)
                            If filter IsNot Nothing Then
                                Try
                                    Do While Marshal.ReleaseComObject(filter) > 0
                                    Loop
                                Catch
                                End Try
                                filter = Nothing
                                filters(i) = Nothing
                            End If
                        Catch
                        End Try
                    Catch
                    End Try
                Next
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Which backend is torn down depends on the global flags at call time. With Media Foundation
    ''' only the player is dropped. Otherwise the sample grabber or graph is released under
    ''' _instanceLock. Open calls this before it loads a new file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
            If _mfPlayer IsNot Nothing Then
                Try
                    _mfPlayer.DisposePlayer()
                Catch
                End Try
                Try
                    _mfPlayer = Nothing
                Catch
                End Try
            End If
        Else
            SyncLock _instanceLock
                ReleaseResources()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' A sample grabber is stopped, cleaned up, fully released and disposed, and the method returns
    ''' without touching the graph. Otherwise the graph is stopped and released through
    ''' ReleaseGraph, then the allocator notify and presenter are released. _isReleased makes a
    ''' second call do nothing until Open clears it.
    ''' </summary>
    Public Sub ReleaseResources()
        If Globals.UseMediaFoundation And Not _usesVmrSurface Then
            If _mfPlayer IsNot Nothing Then
                Try
                    _mfPlayer.DisposePlayer()
                Catch
                End Try
                Try
                    _mfPlayer = Nothing
                Catch
                End Try
            End If
        Else
            Try
                If _samplePlayer IsNot Nothing Then
                    If _isPlaying Then
                        Try
                            _samplePlayer.StopWait()
                        Catch
                        End Try
                    End If
                    Try
                        _samplePlayer.InternalCleanup()
                    Catch
                    End Try
                    Try
                        _samplePlayer.ReleaseAllInterfacesFinal()
                    Catch
                    End Try
                    Try
                        _samplePlayer.Dispose()
                    Catch
                    End Try
                    Try
                        _samplePlayer = Nothing
                    Catch
                    End Try
                    _isReleased = True
                    Return
                End If
            Catch
                _isReleased = True
                Return
            End Try
            If _isReleased Then Return
            Try
                ' Stopped before ReleaseGraph, so filters are released from a stopped graph.
                Me.Stop(True)
            Catch
            End Try
            Try
                ReleaseGraph()
            Catch
            End Try
            ' Repeated here because an exception earlier in ReleaseGraph would skip that method's
            ' own release of this field.
            Try
                If _allocatorNotify IsNot Nothing Then
                    Do While Marshal.ReleaseComObject(_allocatorNotify) > 0
                    Loop
                    _allocatorNotify = Nothing
                End If
            Catch
            End Try
            Try
                If _presenter IsNot Nothing Then
                    _presenter.Dispose()
                    _presenter = Nothing
                End If
                _frameShown = False
            Catch
            End Try
            _isReleased = True
        End If
    End Sub

    ''' <summary>
    ''' The sample grabber needs a positive width, and Media Foundation a width above 6. VMR surface
    ''' mode needs an IMediaControl. The presenter path reports the presenter's IsReady, and is
    ''' False with no presenter.
    ''' </summary>
    Public Function IsGraphReady() As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If Globals.UseMediaFoundation And Not _usesVmrSurface Then
                If GetVideoWidth() > 6 Then
                    Return True
                Else
                    Return False
                End If
            Else
                If _usesVmrSurface Then
                    If _mediaControl IsNot Nothing Then Return True
                End If
                If _presenter Is Nothing Then
                    Return False
                Else
                    Return _presenter.IsReady
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The sample grabber has failed when its width is 0, and the presenter path reports HasFailed.
    ''' With no presenter it reports no failure, so Open's wait loop keeps waiting instead of ending
    ''' early.
    ''' </summary>
    Public Function HasPlaybackFailed() As Boolean
        If _samplePlayer IsNot Nothing Then
            If GetVideoWidth() > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            If _usesVmrSurface Then
                If _mediaControl IsNot Nothing Then Return False
            End If
            If _presenter Is Nothing Then
                Return False
            Else
                Return _presenter.HasFailed
            End If
        End If
    End Function

    ''' <summary>
    ''' Only defers to the base finalizer. COM objects are released only through Dispose or
    ''' ReleaseResources.
    ''' </summary>
    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub

End Class
