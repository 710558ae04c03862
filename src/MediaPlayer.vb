' Plays a video file through one of three back ends and hands its frames to an AnimatedLayer or a
' Direct3D texture: a Media Foundation VideoPlayer, a CaptureVideoPlayer sample grabber, or a
' DirectShow filter graph whose renderless VMR-9 draws through a Vmr9SurfacePresenter. Open picks
' the back end by writing the process-wide AppConstants flags, so a fallback taken by one instance
' also steers later ones. Most members then branch in the same order: CapturePlayer first when it
' exists, then Media Foundation when MediaFoundationPlayback is set and IsVmrMode is clear, then
' the VMR-9 graph. The expected order of calls is Open, BeginPlayback, repeated UpdateFrame calls,
' with Pause, Resume, SeekTo and Stop in between, and Dispose at the end. IsRunning and IsPaused
' hold the play state for every back end, and SyncPlayer and the shared _vmrLock serialize work on
' the graph.
Imports System.Threading
Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports NetVideoPlayer

Public Class MediaPlayer
  Implements IDisposable

  ''' <summary>
  ''' Media Foundation back end. Open builds it only while MediaFoundationPlayback is set, and
  ''' Dispose and ReleaseResources set it back to Nothing.
  ''' </summary>
  Private MFPlayer As VideoPlayer = Nothing
  ''' <summary>
  ''' Per-instance lock taken by PlayInternal, StopPlayback and Dispose on the sample grabber and
  ''' DirectShow paths.
  ''' </summary>
  Private SyncPlayer As Object = New Object
  ''' <summary>
  ''' The probe flags are shared by every instance and set by InitializeVideo. Once a LAV decoder
  ''' has been looked for and not found, no later graph in the process looks for it again.
  ''' </summary>
  Public Shared VideoDecoderProbed As Boolean
  Public Shared AudioDecoderProbed As Boolean
  Public Shared SampleGrabberAvailable As Boolean
  Public Shared VideoDecoderFound As Boolean
  Public Shared VmrAvailable As Boolean
  Public Shared AudioDecoderFound As Boolean
  ''' <summary>
  ''' Shared by all instances, so a long stepped seek in one player holds up Pause, PauseVmr and
  ''' AttachSurfaceAllocator in every other player.
  ''' </summary>
  Public Shared _vmrLock As Object = New Object
  ''' <summary>
  ''' While this thread is alive, Ended and EndedWMP report False without looking at the media.
  ''' </summary>
  Public PlaybackThread As Thread = Nothing
  Private VideoThreadInitialized As Boolean = False
  Public Location As String
  ''' <summary>
  ''' When set, Length reports 0 in both the Media Foundation and VMR-9 branches.
  ''' </summary>
  Private _lengthUnknown As Boolean = False
  Private ColorConvertFilter As IBaseFilter = Nothing
  Private DmoWrapper As IDMOWrapperFilter = Nothing
  ''' <summary>
  ''' When not Nothing, this player takes precedence in almost every member, ahead of the
  ''' MediaFoundationPlayback and IsVmrMode checks.
  ''' </summary>
  Public CapturePlayer As CaptureVideoPlayer = Nothing
  Public FrameTarget As AnimatedLayer = Nothing
  Public SeekThread As Thread = Nothing
  Public Quality As Int32
  Public IsRunning As Boolean = False
  Public IsPaused As Boolean = False
  ''' <summary>
  ''' Duration in seconds, filled on demand by Length and cleared to 0 by Open.
  ''' </summary>
  Public CachedDuration As Double
  ''' <summary>
  ''' Last known position in ten-million units per second, matching the conversions in Length and
  ''' SeekInternal. Position uses it as a cache.
  ''' </summary>
  Public LastPosition As Long
  ''' <summary>
  ''' Counts Position calls so that only one call in five queries the back end.
  ''' </summary>
  Private PositionPollCounter As Int32
  ''' <summary>
  ''' Selects the IBasicVideo2 and IMediaControl path in place of the presenter and Media
  ''' Foundation. Open and InitializeVideo clear it.
  ''' </summary>
  Public IsVmrMode As Boolean
  Public IsLoaded As Boolean
  Public CurrentFile As String = ""
  Public SourceFilter As IBaseFilter = Nothing
  Private vmr9Notify As IVMRSurfaceAllocatorNotify9 = Nothing
  Private LavVideoDecoder As IBaseFilter = Nothing
  Private LavAudioDecoder As IBaseFilter = Nothing
  Private LAVFilter3 As IBaseFilter = Nothing
  ''' <summary>
  ''' Frames per second, computed once per open in PlayInternal. FrameRate returns it for the graph
  ''' path.
  ''' </summary>
  Private _videoFPS As Double
  Private frameCounter As Int32 = 0
  Private forceDeinterlacing As Boolean = False
  Public ErrorMessage As String = ""
  Private grFilterGraph As IFilterGraph2 = Nothing
  Private m_vmr9Filter As IBaseFilter = Nothing
  Private videoMixingRendererONLY_VMR9 As IVMRFilterConfig9 = Nothing
  Private vmrMixerControl9 As IVMRMixerControl9 = Nothing
  Private basicAudio As IBasicAudio = Nothing
  Private BasicVideo As IBasicVideo2 = Nothing
  Private videoWindow As IVideoWindow = Nothing
  ''' <summary>
  ''' Renderless VMR-9 presenter. In the graph path, the size, readiness and frame-state members
  ''' read from it.
  ''' </summary>
  Private vmr9 As Vmr9SurfacePresenter = Nothing
  Private MediaCtrl As IMediaControl = Nothing
  Private MediaSeek As IMediaSeeking = Nothing
  Private MediaPos As IMediaPosition = Nothing
  Private d3dDevice As SharpDX.Direct3D9.Device = Nothing
  Private presenterContext As RenderContext = Nothing
  Private presenterScreenIndex As Int32 = 0
  ''' <summary>
  ''' Kept so that SeekInternal can tell when the source starts with "http:".
  ''' </summary>
  Private desiredVMR9FileName As String
  Private videoTextureReady As Boolean
  Private FileName As String
  Private playWithSound As Boolean
  Private sLocalVideo As Boolean
  ''' <summary>
  ''' Set once the VMR-9 has been added to the graph. Open is not allowed to reset it, so after that
  ''' point a failed open on this instance skips the fallback to another back end.
  ''' </summary>
  Private hasVideoMixingRenderer9 As Boolean = False
  Public IsBuffering As Boolean = False
  Public IsEnded As Boolean = False
  Public IsFullscreen As Boolean = False
  Public Priority As Int32
  Private currentVideoWidth As Int32 = 0
  Private currentVideoHeight As Int32 = 0
  Private currentVideoStride As Int32 = 0
  Private frameSkipped As Boolean = False
  Public IsPrepared As Boolean = False
  Private seekPending As Boolean = False
  ''' <summary>
  ''' Tick of the last frame handed out by UpdateFrame. The pacing intervals are measured from it.
  ''' </summary>
  Private lastVideoTickCount As Int32
  ''' <summary>
  ''' In capture mode, makes the first eligible UpdateFrame call return without copying anything.
  ''' </summary>
  Private grabWarmupCount As Int32 = 0
  Public IsPresenting As Boolean
  Private presenterStarted As Boolean = False
  Private fpsSamples As Double() = New Double(7) {}
  ''' <summary>
  ''' Guards the DirectShow teardown in ReleaseResources against running twice. StopPlayback also
  ''' returns early while it is set.
  ''' </summary>
  Private _hasBeenDisposed As Boolean = False

  ''' <summary>
  ''' Has the shape of a RemoteCertificateValidationCallback. It accepts a certificate only when
  ''' errors is SslPolicyErrors.None, so a name mismatch, a chain problem or a missing certificate
  ''' each cause a rejection.
  ''' </summary>
  Public Function ValidateServerCertificate(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal errors As SslPolicyErrors) As Boolean
    Return errors = SslPolicyErrors.None
  End Function

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Returns True once the media is loaded. In capture and graph modes it also requires a
  ''' measurable frame size. Failing graph opens can switch the shared flags and call Open again, so
  ''' one call may end up on a different back end than it started on.
  ''' </summary>
  Public Function Open(ByVal ownerForm As Form, ByVal screenContext As RenderContext, ByVal screenIndex As Int32, ByVal desiredFileName As String,
                       ByVal localVid As Boolean, ByVal withSound As Boolean) As Boolean
    ' The checks below run in order, so later ones win. A set SampleGrabberForced always forces SampleGrabberPlayback on and
    ' MediaFoundationPlayback off.
    ' MediaFoundationPlayback is also dropped in favour of SampleGrabberPlayback when IsModernWindows is False.
    If screenContext.IsDeviceValid() Then
      ' A valid device without a shared device sets only SampleGrabberPlayback.
      ' MediaFoundationPlayback keeps whatever value earlier calls gave it.
      If screenContext.SharedDevice Is Nothing Then
        AppConstants.SampleGrabberPlayback = True
      Else
        AppConstants.SampleGrabberPlayback = False
        AppConstants.MediaFoundationPlayback = True
        If AppConstants.SampleGrabberForced Then
          AppConstants.SampleGrabberPlayback = True
          AppConstants.MediaFoundationPlayback = False
        End If
      End If
    End If
    ' A shared device clears the sample grabber even when the device check above failed.
    If screenContext.SharedDevice IsNot Nothing Then
      AppConstants.SampleGrabberPlayback = False
    End If
    If AppConstants.SampleGrabberForced Then
      AppConstants.SampleGrabberPlayback = True
      AppConstants.MediaFoundationPlayback = False
    End If
    If AppConstants.MediaFoundationPlayback And Not IsModernWindows() Then
      AppConstants.MediaFoundationPlayback = False
      AppConstants.SampleGrabberPlayback = True
    End If
    ' The chosen mode is logged only on the first Open of the process, because PlaybackModeWasLogged is never cleared
    ' here.
    If Not AppConstants.PlaybackModeWasLogged Then
      AppConstants.PlaybackModeWasLogged = True
      If AppConstants.MediaFoundationPlayback Then
        AppConstants.MainForm.LogMessage("Using Media Foundation video playback")
      ElseIf Not AppConstants.SampleGrabberPlayback Then
        AppConstants.MainForm.LogMessage("Using VMR 9 video playback")
      Else
        AppConstants.MainForm.LogMessage("Using sample grabber playback")
      End If
    End If

    ' These fields are read later by PlayInternal, SeekInternal and Length, so they are reset
    ' before the old player is torn down.
    FileName = desiredFileName
    playWithSound = withSound
    sLocalVideo = localVid
    _videoFPS = 0.0#
    IsPaused = False
    videoTextureReady = False
    LastPosition = 0L
    CachedDuration = 0.0#

    ' Dispose picks its path from the flags as they were just updated. It releases either the
    ' Media Foundation player or, through ReleaseResources, the capture player and the graph left
    ' by the previous Open.
    Dispose()

    ' Sample grabber mode gets a fresh CaptureVideoPlayer. A player that survived the Dispose
    ' above is stopped if it was running, cleaned up and disposed first, and each step tolerates
    ' exceptions.
    If AppConstants.SampleGrabberPlayback Then
      If CapturePlayer Is Nothing Then
        CapturePlayer = New CaptureVideoPlayer()
      Else
        If IsRunning Then
          Try
            CapturePlayer.StopWait()
          Catch
          End Try
        End If
        Try
          CapturePlayer.InternalCleanup()
        Catch
        End Try
        Try
          CapturePlayer.Dispose()
        Catch
        End Try
        Try
          CapturePlayer = Nothing
        Catch
        End Try
        CapturePlayer = New CaptureVideoPlayer()
      End If
    End If

    ' Clearing the flag lets a later ReleaseResources run the DirectShow teardown again for the
    ' new graph.
    _hasBeenDisposed = False
    IsRunning = False
    IsPaused = False

    CurrentFile = desiredFileName
    desiredVMR9FileName = desiredFileName
    presenterContext = screenContext
    presenterScreenIndex = screenIndex
    IsVmrMode = False
    videoTextureReady = False

    ' The Media Foundation path returns from inside this block, so the Direct3D device below is
    ' fetched only for the capture and graph paths.
    Try
      If AppConstants.MediaFoundationPlayback AndAlso MFPlayer Is Nothing Then
        Try
          MFPlayer = New VideoPlayer(screenContext)
        Catch ex As Exception
          Try
            MFPlayer.DisposePlayer()
          Catch
          End Try
          Try
            MFPlayer = Nothing
          Catch

          End Try
          Return False
        End Try
        Try
          MFPlayer.Open(FileName, playWithSound, 0.0#)

          ' Waits up to 20,000 ms for the player to report loaded. It yields with Sleep(0),
          ' disposes on timeout and returns False.
          Dim numTick As Int32 = Environment.TickCount
          While Not MFPlayer.IsLoaded()
            Thread.Sleep(0)
            If Environment.TickCount - numTick > 20000 Then
              Try
                Dispose()
              Catch
              End Try
              Return False
            End If
          End While
        Catch
          Try
            MFPlayer.DisposePlayer()
          Catch
          End Try
          Try
            MFPlayer = Nothing
          Catch

          End Try
          Return False
        End Try
        ' Success here does not check the video size. PlayInternal waits for a positive width
        ' before playback counts as running.
        Return True
      End If
      d3dDevice = screenContext.GetDevice()
    Catch
      Return False
    End Try

    Try
      ' A capture open succeeds only if Open returns True, GrabSample does not throw, and both
      ' dimensions are positive. The dimensions are cached because VideoWidth and VideoFrameHeight
      ' return these fields in capture mode.
      If CapturePlayer IsNot Nothing Then
        Try
          If Not CapturePlayer.Open(desiredFileName, False, withSound) Then
            Return False
          End If
        Catch
          Return False
        End Try
        Try
          CapturePlayer.GrabSample()
        Catch
          Return False
        End Try
        currentVideoWidth = CapturePlayer.VideoWidth()
        currentVideoHeight = CapturePlayer.VideoHeight()
        If CapturePlayer.VideoWidth() > 0 And CapturePlayer.VideoHeight() > 0 Then
          Return True
        Else
          Return False
        End If
      End If

      ' On a failed graph build, the fallback runs only if the VMR-9 was never added, the sample
      ' grabber is not already chosen, and FileExistsAt finds the file.
      If InitializeVideo(desiredFileName, withSound) = False Then
        Try
          Dispose()
        Catch

        End Try
        If hasVideoMixingRenderer9 = False Then
          Try
            If Not AppConstants.SampleGrabberPlayback AndAlso AppConstants.MainForm.FileExistsAt(desiredFileName) Then
              If screenContext.SharedDevice Is Nothing Then
                AppConstants.SampleGrabberPlayback = True
                AppConstants.MainForm.LogMessage("Detected no VMR 9. Switching to sample grabber")
              Else
                AppConstants.MediaFoundationPlayback = True
                If AppConstants.SampleGrabberForced Then
                  AppConstants.SampleGrabberPlayback = True
                  AppConstants.MediaFoundationPlayback = False
                End If
                AppConstants.MainForm.LogMessage("Detected no VMR 9. Switching to Media Foundation")
              End If

              ' The retry happens only while SampleGrabberPlayback is clear. Each fallback sets it, or sets MediaFoundationPlayback when
              ' SampleGrabberForced is clear, so the repeated call takes the capture or Media Foundation branch
              ' instead of coming back here.
              Return Open(ownerForm, screenContext, screenIndex, desiredFileName, localVid, withSound)
            End If
          Catch

          End Try
        End If
        Return False
      End If
      ' Mutes through IBasicAudio when sound is not wanted. The level is set to 0 otherwise.
      SetMuted(Not withSound)

      ' Polls up to 15,001 times with a 1 ms sleep between polls. It stops early once the
      ' presenter reports a width above 5 and is ready, or once it reports failure.
      Dim i As Int32 = 0
      While i <= 15000
        If (VideoWidth() > 5 And IsRendererReady()) OrElse IsRendererStalled() Then Exit While
        Thread.Sleep(1)
        i += 1
      End While
      HasVideoFrames()
      ' Final acceptance needs both dimensions above 5, a ready renderer and no failure. Otherwise
      ' the graph is released and False is returned.
      If (VideoWidth() > 5 And VideoFrameHeight() > 5) AndAlso Not IsRendererStalled() AndAlso IsRendererReady() Then
        Return True
      Else
        Try
          Dispose()
        Catch

        End Try
        Return False
      End If
    Catch ex As Exception
      Try
        Dispose()
      Catch

      End Try
      If hasVideoMixingRenderer9 = False Then
        Try
          If Not AppConstants.SampleGrabberPlayback AndAlso AppConstants.MainForm.FileExistsAt(desiredFileName) Then
            If screenContext.SharedDevice IsNot Nothing Then
              AppConstants.MediaFoundationPlayback = True
              If AppConstants.SampleGrabberForced Then
                AppConstants.SampleGrabberPlayback = True
                AppConstants.MediaFoundationPlayback = False
              End If
              AppConstants.MainForm.LogMessage("Detected no VMR 9. Switching to Media Foundation")
            Else
              AppConstants.SampleGrabberPlayback = True
              AppConstants.MainForm.LogMessage("Detected no VMR 9. Switching to sample grabber")
            End If
            Return Open(ownerForm, screenContext, screenIndex, desiredFileName, localVid, withSound)
          End If
        Catch

        End Try
      End If

      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns True for version 6.2 and later. For example, 6.1 gives False, 6.3 passes the first
  ''' clause, and 10.0 fails the first clause because its minor is 0 but passes the second because
  ''' the major is at least 8.
  ''' </summary>
  Public Function IsModernWindows() As Boolean
    Dim valueIsSupported As Boolean = False
    Dim currentOSVersion As Version = Environment.OSVersion.Version
    If (currentOSVersion.Major >= 6 AndAlso Not currentOSVersion.Minor < 2) Or currentOSVersion.Major >= 8 Then
      valueIsSupported = True
    End If
    Return valueIsSupported
  End Function

  ''' <summary>
  ''' Copies the current frame into dest when the pacing interval has passed. In capture mode and
  ''' the VMR-9 path a True return can mean nothing was copied yet. In Media Foundation mode False
  ''' means no new frame was copied.
  ''' </summary>
  Public Function UpdateFrame(ByRef dest As AnimatedLayer, ByVal freeOldData As Boolean) As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 5 AndAlso VideoFrameHeight() > 5 AndAlso IsRendererReady() _
        AndAlso IsRunning AndAlso dest IsNot Nothing Then
        ' The first eligible call only increments the counter, so the first copy happens on the
        ' next call.
        If grabWarmupCount < 1 Then
          grabWarmupCount += 1
          Return True
        End If
        If lastVideoTickCount = 0 Then lastVideoTickCount = Environment.TickCount
        ' Pacing depends on size. When both dimensions are at most 720, a copy needs 15 ms since
        ' the last one; otherwise it needs 29 ms. A 1280x720 frame fails the width test, so it
        ' waits 29 ms.
        If VideoWidth() < 721 And VideoFrameHeight() < 721 Then
          If Environment.TickCount - lastVideoTickCount < 15 Then Return True
        Else
          If Environment.TickCount - lastVideoTickCount < 29 Then Return True
        End If
        lastVideoTickCount = Environment.TickCount
        Dim res As FrameBuffer = Nothing
        Try
          res = dest.LockBuffer()
          ' Marks the destination surface as upside down before the copy. The flag stays set for
          ' later frames.
          If Not dest.SurfaceInfo.UpsideDown Then dest.SurfaceInfo.UpsideDown = True
          Try
            ' A failed grab is swallowed, so the buffer is unlocked with whatever it held before.
            CapturePlayer.GrabSampleToMemory(res.Pointer, Convert.ToInt32(res.Length))
          Catch
          End Try

          dest.UnlockBuffer()
        Catch
          ' If LockBuffer itself threw, res is Nothing. Reading its Pointer then throws into the
          ' empty Catch, and no unlock is attempted.
          Try
            If res.Pointer <> Nothing And res.Pointer <> IntPtr.Zero Then Try : dest.UnlockBuffer() : Catch : End Try
          Catch

          End Try
        End Try
      End If
      ' Capture mode returns True whether or not a frame was copied.
      Return True
    ElseIf AppConstants.MediaFoundationPlayback Then
      ' Returns False for a width under 6, for a player that is not playing, or inside the 15 ms
      ' interval. Otherwise it returns the result of CopyFrameTo.
      If MFPlayer IsNot Nothing Then
        If VideoWidth() < 6 Then Return False
        ' While the player is not playing, the tick keeps being refreshed, so the first copy after
        ' playback starts comes at least 15 ms later.
        If Not MFPlayer.CanPlay() Or Not MFPlayer.IsPlaying() Then
          lastVideoTickCount = Environment.TickCount
          Return False
        End If
        If VideoWidth() > 5 AndAlso IsRendererReady() AndAlso IsRunning Then
          If Environment.TickCount - lastVideoTickCount < 15 Then Return False
          If Not MFPlayer.CanPlay() Or Not MFPlayer.IsPlaying() Then Return False
          lastVideoTickCount = Environment.TickCount
          Return MFPlayer.CopyFrameTo(dest)
        End If
        lastVideoTickCount = Environment.TickCount
      End If
      Return True
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      ' VMR-9 pacing is a flat 15 ms. A ready, running presenter returns RenderSurface's result,
      ' and any other state falls through to False.
      If lastVideoTickCount = 0 Then lastVideoTickCount = Environment.TickCount
      If Environment.TickCount - lastVideoTickCount < 15 Then
        Return True
      ElseIf VideoWidth() > 5 AndAlso IsRendererReady() AndAlso IsRunning Then
        lastVideoTickCount = Environment.TickCount
        Return vmr9.RenderSurface(dest, freeOldData)
      End If
    End If
    Return False
  End Function

#Region "DirectShow"

  ''' <summary>
  ''' Builds a new filter graph, adds LAV decoders where allowed, and adds a renderless VMR-9 with
  ''' the presenter as its allocator before rendering the file. On success, the control, seeking,
  ''' position, audio and video interfaces are cast from the graph.
  ''' </summary>
  Private Function InitializeVideo(ByVal sourceFile As String, ByVal withSound As Boolean) As Boolean
    IsVmrMode = False
    If sourceFile = String.Empty Then
      Return False
    End If
    Try
      grFilterGraph = DirectCast(New FilterGraph(), IFilterGraph2)
      ' The extension is compared in lower case without its dot, so "Song.KAR" gives "kar". No LAV
      ' decoders are added for cdg or kar files.
      If StringHelper.InLowerCase(StringHelper.ReplaceAll(Path.GetExtension(sourceFile), ".", "")) <> "cdg" And StringHelper.InLowerCase(StringHelper.ReplaceAll(Path.GetExtension(sourceFile), ".", "")) <> "kar" Then
        ' A decoder is tried on the first graph of the process and afterwards only if it was found
        ' before.
        If Not VideoDecoderProbed OrElse VideoDecoderFound Then
          Try
            LavVideoDecoder = GraphTools.AddFilterByName(grFilterGraph, FilterCategory.LegacyAmFilterCategory, "LAV Video Decoder")
            If LavVideoDecoder IsNot Nothing Then
              VideoDecoderFound = True
            End If
          Catch
          End Try
          VideoDecoderProbed = True
        End If
        If Not AudioDecoderProbed OrElse AudioDecoderFound Then
          Try
            LavAudioDecoder = GraphTools.AddFilterByName(grFilterGraph, FilterCategory.LegacyAmFilterCategory, "LAV Audio Decoder")
            If LavAudioDecoder IsNot Nothing Then
              AudioDecoderFound = True
            End If
          Catch
          End Try
          AudioDecoderProbed = True
        End If
      End If

      ' Errors while creating or configuring the VMR-9 are swallowed. The failure then shows up in
      ' AttachSurfaceAllocator or in the mixer casts below.
      Dim mixPrefs As VMR9MixerPrefs
      Try
        m_vmr9Filter = DirectCast(New VideoMixingRenderer9(), IBaseFilter)
        videoMixingRendererONLY_VMR9 = CType(m_vmr9Filter, IVMRFilterConfig9)
        DsError.ThrowExceptionForHR(videoMixingRendererONLY_VMR9.SetRenderingMode(VMR9Mode.Renderless))
        DsError.ThrowExceptionForHR(videoMixingRendererONLY_VMR9.SetNumberOfStreams(1))
      Catch

      End Try

      ' The presenter must be registered as allocator before the renderer joins the graph.
      If AttachSurfaceAllocator() = False Then Return False

      ' In sample grabber mode it returns here, without adding the renderer or rendering the file.
      If AppConstants.SampleGrabberPlayback Then
        Return True
      End If

      vmrMixerControl9 = DirectCast(m_vmr9Filter, IVMRMixerControl9)
      mixPrefs = CType(0, VMR9MixerPrefs)
      DsError.ThrowExceptionForHR(vmrMixerControl9.GetMixingPrefs(mixPrefs))
      ' Clears the render-target bits before requesting a YUV target, non-square mixing and no
      ' decimation, so only one target format bit ends up set.
      mixPrefs = mixPrefs And Not VMR9MixerPrefs.RenderTargetMask
      mixPrefs = mixPrefs Or VMR9MixerPrefs.RenderTargetYUV Or VMR9MixerPrefs.NonSquareMixing Or VMR9MixerPrefs.NoDecimation
      DsError.ThrowExceptionForHR(vmrMixerControl9.SetMixingPrefs(mixPrefs))

      ' The renderer is added before RenderFile, because DirectShow's intelligent connect tries
      ' filters already in the graph, which routes the video stream into this VMR-9.
      DsError.ThrowExceptionForHR(grFilterGraph.AddFilter(m_vmr9Filter, "Video Mixing Renderer 9"))
      hasVideoMixingRenderer9 = True
      DsError.ThrowExceptionForHR(grFilterGraph.RenderFile(sourceFile, Nothing))
      ' TryCast leaves an interface as Nothing if the graph lacks it. Later members check
      ' MediaCtrl, MediaSeek and MediaPos before using them.
      MediaCtrl = TryCast(grFilterGraph, IMediaControl)
      MediaSeek = TryCast(grFilterGraph, IMediaSeeking)
      MediaPos = TryCast(grFilterGraph, IMediaPosition)
      basicAudio = TryCast(grFilterGraph, IBasicAudio)
      BasicVideo = TryCast(grFilterGraph, IBasicVideo2)
      Return True
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Releases the graph side in order. It first detaches the presenter from the allocator notify
  ''' and disposes it. Then it drops each COM interface by calling ReleaseComObject until the count
  ''' reaches zero, and finally empties and releases the graph itself.
  ''' </summary>
  Private Sub DeallocateInterfaces()
    Try
      ' The allocator is unadvised before the presenter is disposed, so the renderer no longer
      ' refers to it.
      If vmr9 IsNot Nothing Then
        If vmr9.AllocatorNotify IsNot Nothing Then
          Try
            vmr9.AllocatorNotify.AdviseSurfaceAllocator(IntPtr.Zero, Nothing)
          Catch
          End Try
        End If
        Try
          vmr9.Dispose()
        Catch
        End Try
        Try
          vmr9 = Nothing
        Catch
        End Try
      End If
    Catch
    End Try

    ' The loop repeats ReleaseComObject until the runtime reference count reaches zero, then
    ' clears the field.
    If vmrMixerControl9 IsNot Nothing Then
      Do While Marshal.ReleaseComObject(vmrMixerControl9) > 0
      Loop
      vmrMixerControl9 = Nothing
    End If
    If videoMixingRendererONLY_VMR9 IsNot Nothing Then
      Do While Marshal.ReleaseComObject(videoMixingRendererONLY_VMR9) > 0
      Loop
      videoMixingRendererONLY_VMR9 = Nothing
    End If
    If m_vmr9Filter IsNot Nothing Then
      Do While Marshal.ReleaseComObject(m_vmr9Filter) > 0
      Loop
      m_vmr9Filter = Nothing
    End If
    Try
      If LavAudioDecoder IsNot Nothing Then
        Do While Marshal.ReleaseComObject(LavAudioDecoder) > 0
        Loop
        LavAudioDecoder = Nothing
      End If
    Catch
    End Try
    Try
      If LavVideoDecoder IsNot Nothing Then
        Do While Marshal.ReleaseComObject(LavVideoDecoder) > 0
        Loop
        LavVideoDecoder = Nothing
      End If
    Catch
    End Try
    Try
      If LAVFilter3 IsNot Nothing Then
        Do While Marshal.ReleaseComObject(LAVFilter3) > 0
        Loop
        LAVFilter3 = Nothing
      End If
    Catch
    End Try

    ' RemoveAllFilters runs before the graph is released, so the filters are disconnected and
    ' released on their own.
    If grFilterGraph IsNot Nothing Then
      Try
        RemoveAllFilters()
      Catch
      End Try
      Do While Marshal.ReleaseComObject(grFilterGraph) > 0
      Loop
      grFilterGraph = Nothing
    Else
      Try
        If LavAudioDecoder IsNot Nothing Then
          Do While Marshal.ReleaseComObject(LavAudioDecoder) > 0
          Loop
          LavAudioDecoder = Nothing
        End If
      Catch
      End Try
      Try
        If LavVideoDecoder IsNot Nothing Then
          Do While Marshal.ReleaseComObject(LavVideoDecoder) > 0
          Loop
          LavVideoDecoder = Nothing
        End If
      Catch
      End Try
      Try
        If LAVFilter3 IsNot Nothing Then
          Do While Marshal.ReleaseComObject(LAVFilter3) > 0
          Loop
          LAVFilter3 = Nothing
        End If
      Catch
      End Try
      Try
        If m_vmr9Filter IsNot Nothing Then
          Do While Marshal.ReleaseComObject(m_vmr9Filter) > 0
          Loop
          m_vmr9Filter = Nothing
        End If
      Catch
      End Try
    End If

    If MediaPos IsNot Nothing Then
      Do While Marshal.ReleaseComObject(MediaPos) > 0
      Loop
      MediaPos = Nothing
    End If
    If basicAudio IsNot Nothing Then
      Do While Marshal.ReleaseComObject(basicAudio) > 0
      Loop
      basicAudio = Nothing
    End If
    If BasicVideo IsNot Nothing Then
      Do While Marshal.ReleaseComObject(BasicVideo) > 0
      Loop
      BasicVideo = Nothing
    End If
    If videoWindow IsNot Nothing Then
      Do While Marshal.ReleaseComObject(videoWindow) > 0
      Loop
      videoWindow = Nothing
    End If
    If MediaSeek IsNot Nothing Then
      Do While Marshal.ReleaseComObject(MediaSeek) > 0
      Loop
      MediaSeek = Nothing
    End If
    ' The source filter is only cleared here, not released.
    If SourceFilter IsNot Nothing Then
      SourceFilter = Nothing
    End If
    If MediaCtrl IsNot Nothing Then
      Do While Marshal.ReleaseComObject(MediaCtrl) > 0
      Loop
      MediaCtrl = Nothing
    End If
    If vmrMixerControl9 IsNot Nothing Then
      Do While Marshal.ReleaseComObject(vmrMixerControl9) > 0
      Loop
      vmrMixerControl9 = Nothing
    End If
    If videoMixingRendererONLY_VMR9 IsNot Nothing Then
      Do While Marshal.ReleaseComObject(videoMixingRendererONLY_VMR9) > 0
      Loop
      videoMixingRendererONLY_VMR9 = Nothing
    End If
    If vmr9Notify IsNot Nothing Then
      Do While Marshal.ReleaseComObject(vmr9Notify) > 0
      Loop
      vmr9Notify = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Registers a newly built presenter as the VMR-9 allocator under identifier zero, then gives it
  ''' the notify interface. It does the same work as AttachSurfaceAllocator, but always builds a new
  ''' presenter and takes no lock. On failure the presenter is disposed and cleared.
  ''' </summary>
  Public Function StartPresenter() As Boolean
    Try
      vmr9Notify = DirectCast(m_vmr9Filter, IVMRSurfaceAllocatorNotify9)
      vmr9 = New Vmr9SurfacePresenter(d3dDevice, presenterContext, presenterScreenIndex)
      DsError.ThrowExceptionForHR(vmr9Notify.AdviseSurfaceAllocator(IntPtr.Zero, vmr9))
      DsError.ThrowExceptionForHR(vmr9.AdviseNotify(vmr9Notify))
      Return True
    Catch
      Try
        vmr9.Dispose()
      Catch

      End Try
      vmr9 = Nothing
    End Try
    Return False
  End Function

  ''' <summary>
  ''' No null checks: the current back end's player or presenter must exist.
  ''' </summary>
  Public ReadOnly Property TextureSurface As SharpDX.Direct3D9.Texture
    Get
      If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        Return MFPlayer.GetFrameTexture()
      Else
        Return vmr9.Texture
      End If
    End Get
  End Property

  ''' <summary>
  ''' Takes the shared _vmrLock and reuses an existing presenter, so a presenter from ResetDevice is
  ''' kept. Returns False, with the presenter disposed and cleared, if any registration step throws.
  ''' </summary>
  Public Function AttachSurfaceAllocator() As Boolean
    SyncLock _vmrLock
      Try
        vmr9Notify = DirectCast(m_vmr9Filter, IVMRSurfaceAllocatorNotify9)
        If vmr9 Is Nothing Then vmr9 = New Vmr9SurfacePresenter(d3dDevice, presenterContext, presenterScreenIndex)
        DsError.ThrowExceptionForHR(vmr9Notify.AdviseSurfaceAllocator(IntPtr.Zero, vmr9))
        DsError.ThrowExceptionForHR(vmr9.AdviseNotify(vmr9Notify))
        Return True
      Catch
        Try
          vmr9.Dispose()
        Catch

        End Try
        Try
          vmr9 = Nothing
        Catch

        End Try
      End Try
      Return False
    End SyncLock
  End Function

  ''' <summary>
  ''' Stores the new device and advises the notify interface again, but keeps the existing
  ''' presenter. ResetDevice is the member that builds a new one.
  ''' </summary>
  Public Sub SetDevice(ByVal deviceIN As SharpDX.Direct3D9.Device)
    d3dDevice = deviceIN
    Dim vmrNotify As IVMRSurfaceAllocatorNotify9 = DirectCast(m_vmr9Filter, IVMRSurfaceAllocatorNotify9)
    vmr9.AdviseNotify(vmrNotify)
  End Sub

  ''' <summary>
  ''' BeginPlayback is the public entry point and passes through to PlayInternal.
  ''' </summary>
  Public Function BeginPlayback() As Boolean
    Return PlayInternal()
  End Function

  ''' <summary>
  ''' Starts playback on the current back end and sets IsRunning. It returns False if playback is
  ''' already running or the player is not ready.
  ''' </summary>
  Public Function PlayInternal() As Boolean
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      ' In Media Foundation mode any failure disposes the player, so playing again requires a new
      ' Open.
      If IsRunning Then Return False
      Try
        If Not MFPlayer.TryPlay() Then
          Try : Dispose() : Catch : End Try
          Return False
        End If
        Dim numTick As Int32 = Environment.TickCount

        ' Waits up to 6000 ms until the player is playing, can play, has a positive width and has
        ' its first frame ready.
        While Not MFPlayer.IsPlaying() Or Not MFPlayer.CanPlay() Or MFPlayer.VideoSize().Width <= 0 Or Not MFPlayer.IsFirstFrameReady()
          Thread.Sleep(0)
          If Environment.TickCount - numTick > 6000 Then
            Try : Dispose() : Catch : End Try
            Return False
          End If
        End While
        IsRunning = True
        IsPaused = False
        Return True
      Catch
        Try : Dispose() : Catch : End Try
        Return False
      End Try
    Else
      ' The capture branch counts as running only when PlayWait returns True.
      SyncLock SyncPlayer
        If CapturePlayer IsNot Nothing Then
          If IsRunning Then
            Return False
          End If
          Try
            If CapturePlayer.PlayWait() Then
              IsRunning = True
              IsPaused = False
              Return True
            End If
          Catch

          End Try
          Return False
        End If

        ' The graph is started only with a ready renderer and both dimensions above 5, and only
        ' when it is not already running.
        If MediaCtrl Is Nothing Then Return False
        If Not (IsRendererReady() And VideoWidth() > 5 And VideoFrameHeight() > 5) Then Return False
        If IsRunning Then Return False

        Dim state As FilterState
        Try
          DsError.ThrowExceptionForHR(MediaCtrl.Run())
          ' GetState with a 20,000 ms timeout waits for the transition to Running to finish. A
          ' failure HRESULT here releases the graph.
          DsError.ThrowExceptionForHR(MediaCtrl.GetState(20000, state))

          Try
            ' Frame rate is read once per open, while not paused. IBasicVideo reports
            ' AvgTimePerFrame in seconds, so 0.04 gives 25 fps.
            If Not IsPaused And _videoFPS = 0.0# Then
              Dim _AvgTimePerFrame As Double
              BasicVideo.get_AvgTimePerFrame(_AvgTimePerFrame)
              If _AvgTimePerFrame > 0.0# Then
                _videoFPS = 1.0# / _AvgTimePerFrame
              End If
            End If
          Catch

          End Try
          ' Clears the suspension that Pause set on the presenter.
          If vmr9 IsNot Nothing Then vmr9.IsSuspended = False
          IsRunning = True
          IsPaused = False
        Catch ex As Exception
          ' A failed start releases the whole graph and presenter, so playing again requires a new
          ' Open.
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
  ''' Stop and Halt both do the same thing as StopPlayback(False).
  ''' </summary>
  Public Sub [Stop]()
    StopPlayback(False)
  End Sub

  Public Sub Halt()
    StopPlayback(False)
  End Sub

  ''' <summary>
  ''' Stops the current back end and clears IsRunning and IsPaused. On the graph path it also resets
  ''' LastPosition and the presenter's last present tick. The cleanupDR argument is not read.
  ''' </summary>
  Public Sub StopPlayback(ByVal cleanupDR As Boolean)
    ' The Media Foundation player is stopped only when it was running or paused, and both flags
    ' are cleared either way.
    If (AppConstants.MediaFoundationPlayback And Not IsVmrMode) AndAlso MFPlayer IsNot Nothing Then
      Try
        If IsRunning Or IsPaused Then
          MFPlayer.Stop()
        End If
      Catch
      End Try
      IsRunning = False
      IsPaused = False
      Exit Sub
    End If
    SyncLock SyncPlayer
      If CapturePlayer IsNot Nothing Then
        Try
          If IsRunning Or IsPaused Then
            CapturePlayer.StopWait()
          End If
        Catch
        End Try
        IsRunning = False
        IsPaused = False
        Exit Sub
      End If
      ' On the graph path, a stopped or disposed player, or a renderer that is not ready, makes
      ' this return without touching the flags.
      If (Not IsRunning And Not IsPaused) OrElse _hasBeenDisposed Then Exit Sub
      If MediaCtrl Is Nothing Then Exit Sub
      If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 OrElse Not IsRendererReady() Then Exit Sub

      IsRunning = False
      IsPaused = False

      Try
        Dim state As FilterState
        ' The first GetState waits up to 20,000 ms for any pending transition before Stop, and the
        ' second waits for Stop to complete.
        DsError.ThrowExceptionForHR(MediaCtrl.GetState(20000, state))

        MediaCtrl.Stop()

        MediaCtrl.GetState(20000, state)
      Catch
      End Try
      ' Clearing vmr9.LastPresentTick turns off the 25 s and 5 s checks in Ended and EndedWMP.
      If vmr9 IsNot Nothing Then vmr9.LastPresentTick = 0
      LastPosition = 0L

      IsRunning = False
      IsPaused = False
    End SyncLock
  End Sub

  ''' <summary>
  ''' Pauses the current back end and moves the flags from running to paused. Capture mode pauses
  ''' only when running and not already paused.
  ''' </summary>
  Public Sub Pause()
    If CapturePlayer IsNot Nothing Then
      If Not IsPaused AndAlso IsRunning Then
        Try
          CapturePlayer.Pause()
        Catch
        End Try
        IsPaused = True
        IsRunning = False
        Exit Sub
      End If
    Else
      ' After pausing Media Foundation, control falls into the graph block below, where the
      ' IsRunning just cleared, or a missing MediaCtrl, makes it return.
      If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        If Not IsRunning Then Exit Sub
        IsRunning = False
        IsPaused = True
        MFPlayer.PausePlayback()
      End If
      ' The graph is paused only when the renderer is ready, its dimensions are at least 5 and a
      ' presenter exists unless IsVmrMode is set. Then the presenter is suspended as well.
      SyncLock _vmrLock
        If MediaCtrl Is Nothing Then Exit Sub
        If Not IsRunning Then Exit Sub
        If VideoWidth() < 5 OrElse VideoFrameHeight() < 5 OrElse Not IsRendererReady() Then Exit Sub
        If Not IsVmrMode AndAlso vmr9 Is Nothing Then Exit Sub
        If IsPaused Then Exit Sub
        IsRunning = False
        IsPaused = True
        ' Checks presenter existence again before pausing. In IsVmrMode the graph is paused even
        ' without a presenter.
        If MediaCtrl IsNot Nothing And (vmr9 IsNot Nothing Or IsVmrMode) Then
          MediaCtrl.Pause()
          If vmr9 IsNot Nothing Then vmr9.IsSuspended = True
        End If
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Differs from Pause in three ways: it has no Media Foundation branch, it waits up to 20,000 ms
  ''' for the pause to complete, and it also stops the presenter presenting. When already paused it
  ''' only clears IsRunning.
  ''' </summary>
  Public Sub PauseVmr()
    If CapturePlayer IsNot Nothing Then
      If Not IsPaused AndAlso IsRunning Then
        Try
          CapturePlayer.Pause()
        Catch
        End Try
        IsPaused = True
        IsRunning = False
        Exit Sub
      End If
    Else
      SyncLock _vmrLock
        If MediaCtrl Is Nothing Then Exit Sub
        If Not IsRunning Then Exit Sub
        If VideoWidth() < 5 OrElse VideoFrameHeight() < 5 OrElse Not IsRendererReady() Then Exit Sub
        If Not IsVmrMode AndAlso vmr9 Is Nothing Then Exit Sub
        ' A player that is already paused keeps IsPaused, and only IsRunning is cleared.
        If IsPaused Then
          IsRunning = False
          Exit Sub
        End If
        IsRunning = False
        IsPaused = True
        MediaCtrl.Pause()
        Dim state As FilterState
        ' Waits for the graph to reach Paused before the presenter is suspended and stopped.
        MediaCtrl.GetState(20000, state)
        vmr9.IsSuspended = True
        vmr9.StopPresenting(IntPtr.Zero)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Restarts a paused back end and sets the flags. The capture branch ignores the result of
  ''' PlayWait.
  ''' </summary>
  Public Sub [Resume]()
    Dim state As FilterState
    ' Capture mode sets the flags unless PlayWait throws.
    If CapturePlayer IsNot Nothing Then
      Try
        CapturePlayer.PlayWait()
        IsPaused = False
        IsRunning = True
      Catch
      End Try
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      ' BeginPlayback returns False while IsRunning is set, and then the flags are left unchanged.
      Try
        If Not BeginPlayback() Then Exit Sub
        IsPaused = False
        IsRunning = True
      Catch
      End Try
    ElseIf MediaCtrl IsNot Nothing Then
      ' A zero timeout reads the current state without waiting, so a graph still moving into
      ' Paused is not resumed by this call.
      MediaCtrl.GetState(0, state)
      If state = FilterState.Paused Then
        MediaCtrl.Run()
        IsPaused = False
        IsRunning = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' IBasicAudio volume runs from -10000 (silent) to 0 (full) in hundredths of a decibel. Returns
  ''' the HRESULT, or 0 when there is no graph or audio interface.
  ''' </summary>
  Private Function SetVolume(level As Integer) As Integer
    If grFilterGraph Is Nothing OrElse basicAudio Is Nothing Then
      Return 0
    Else
      Return basicAudio.put_Volume(level)
    End If
  End Function

  ''' <summary>
  ''' Returns the current level on success. A result of -1, or no graph, gives 0, and other negative
  ''' results are passed through as the return value.
  ''' </summary>
  Private Function GetVolume() As Integer
    Dim hr As Integer = 0
    Dim currentLevel As Integer = 0

    If grFilterGraph Is Nothing OrElse basicAudio Is Nothing Then Return 0
    ' Read current volume
    hr = basicAudio.get_Volume(currentLevel)

    If hr = -1 Then
      Return 0
    ElseIf (hr < 0) Then
      Return hr
    End If
    Return currentLevel

  End Function

  ''' <summary>
  ''' Muting sets the minimum level and unmuting sets full volume, so any level set in between
  ''' through Volume is not restored.
  ''' </summary>
  Private Function SetMuted(ByVal mute As Boolean) As Int32
    If mute Then
      Return SetVolume(-10000)
    Else
      Return SetVolume(0)
    End If
  End Function

  ''' <summary>
  ''' Reads the duration only through IMediaPosition, so in capture and Media Foundation modes,
  ''' where MediaPos is Nothing, it returns 0. Fractions are truncated, so 123.9 s gives 123.
  ''' </summary>
  Public ReadOnly Property LengthInSeconds As Int32
    Get
      If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 Then
        Return 0
      ElseIf Not IsRendererReady() Then
        Return 0
      Else
        Dim durationInSeconds As Double = 0
        If MediaPos IsNot Nothing Then MediaPos.get_Duration(durationInSeconds)
        Return Convert.ToInt32(Math.Truncate(durationInSeconds))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Duration in ten-million units per second, or 0 when the size or renderer is not ready. The
  ''' Media Foundation and VMR-9 paths cache the seconds in CachedDuration.
  ''' </summary>
  Public ReadOnly Property Length As Long
    Get
      If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 Then
        Return 0
      ElseIf CapturePlayer IsNot Nothing Then
        Try
          Return CapturePlayer.GetDuration()
        Catch ex As Exception
          Return 0
        End Try
      ElseIf Not IsRendererReady() Then
        Return 0
      ElseIf (Not AppConstants.MediaFoundationPlayback Or IsVmrMode) AndAlso Not IsVmrMode AndAlso vmr9 Is Nothing Then
        Return 0
      ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        If _lengthUnknown Then
          Return 0
        ElseIf CachedDuration > 0.0# Then
          ' 12.5 cached seconds give 125,000,000.
          Return Convert.ToInt64(Math.Truncate(CachedDuration * 10000000.0#))
        Else
          ' A zero duration is not cached, because the cache test requires a value above 0, so the
          ' player is asked again on the next call.
          CachedDuration = MFPlayer.GetDuration()
          Return Convert.ToInt64(Math.Truncate(CachedDuration * 10000000.0#))
        End If
      ElseIf Not IsVmrMode AndAlso vmr9 Is Nothing Then
        Return 0
      ElseIf _lengthUnknown Then
        Return 0
      ElseIf CachedDuration > 0.0# Then
        Return Convert.ToInt64(Math.Truncate(CachedDuration * 10000000.0#))
      Else
        If MediaPos IsNot Nothing Then MediaPos.get_Duration(CachedDuration)
        Return Convert.ToInt64(Math.Truncate(CachedDuration * 10000000.0#))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Reports whether playback has reached the end. Capture and Media Foundation compare position
  ''' with length. The graph path uses the filter state, position against length, and a presenter
  ''' stall timeout.
  ''' </summary>
  Public ReadOnly Property Ended As Boolean
    Get
      If PlaybackThread IsNot Nothing Then
        If PlaybackThread.IsAlive Then Return False
      End If
      If CapturePlayer IsNot Nothing Then
        ' Dividing both sides by the same positive constant leaves the comparison unchanged. The
        ' test is Position() >= Length - 3000, meaning within 3000 units of the end.
        If IsRunning AndAlso HasFrameData() AndAlso IsRendererReady() AndAlso Position() / 5000000.0# >= (Length - 3000L) / 5000000.0# Then
          Return True
        End If
        Return False
      End If
      If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        If Position() / 5000000.0# >= (Length - 3000L) / 5000000.0# Then
          Return True
        End If
        Return False
      End If
      ' On the graph path, a missing position interface or media control counts as ended.
      If MediaPos Is Nothing Then Return True

      ' A Stopped graph counts as ended and a Paused one does not, whatever the position.
      If MediaCtrl IsNot Nothing Then
        Dim states As FilterState
        MediaCtrl.GetState(0, states)
        If states = FilterState.Stopped Then Return True
        If states = FilterState.Paused Then Return False
      Else
        Return True
      End If
      ' Needs both values positive. A position equal to or past the length means ended.
      If Length > 0L And Position() > 0L Then
        If Length = Position() Or Position() > Length Then
          Return True
        End If
      End If
      If Not IsVmrMode Then
        If vmr9 IsNot Nothing Then
          If vmr9.LastPresentTick <> 0 Then
            If MediaPos IsNot Nothing And MediaCtrl IsNot Nothing Then
              ' If the presenter has not presented for more than 25,000 ms while a present tick is
              ' recorded, playback counts as ended.
              If Environment.TickCount - vmr9.LastPresentTick > 25000 Then Return True
            End If
          End If
        End If
      End If
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Like Ended, but with no Media Foundation branch and no exclusion for a Paused graph. It also
  ''' treats one fixed position value as the end and uses a 5,000 ms stall timeout.
  ''' </summary>
  Public ReadOnly Property EndedWMP As Boolean
    Get
      If PlaybackThread IsNot Nothing Then
        If PlaybackThread.IsAlive Then Return False
      End If

      If CapturePlayer IsNot Nothing Then
        If IsRunning AndAlso HasFrameData() AndAlso IsRendererReady() AndAlso Position() / 5000000.0# >= (Length - 3000L) / 5000000.0# Then
          Return True
        End If
        Return False
      End If

      If MediaPos Is Nothing Then Return True

      If MediaCtrl IsNot Nothing Then
        Dim states As FilterState
        MediaCtrl.GetState(0, states)
        If states = FilterState.Stopped Then Return True
      Else
        Return True
      End If

      ' A Position of exactly this constant is treated as the end.
      If Position() = 576460752303423487L Then
        Return True
      End If

      Dim flag As Boolean = Length <> 0L Or Position() <> 0L

      If Not IsVmrMode Then
        If vmr9 IsNot Nothing Then
          If vmr9.LastPresentTick <> 0 Then
            If MediaPos IsNot Nothing And MediaCtrl IsNot Nothing Then
              ' The stall timeout here is 5,000 ms, against 25,000 ms in Ended.
              If Environment.TickCount - vmr9.LastPresentTick > 5000 Then Return True
            End If
          End If
        End If
      End If
      Return False
    End Get
  End Property

  ''' <summary>
  ''' The thresholds differ by back end: a width above 0 for capture, above 6 for Media Foundation,
  ''' and the presenter's HasStartedRendering for VMR-9.
  ''' </summary>
  Public Function HasVideo() As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 0 Then
        Return True
      Else
        Return False
      End If
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If VideoWidth() > 6 Then
        Return True
      Else
        Return False
      End If
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      Return vmr9.HasStartedRendering
    End If
  End Function

  ''' <summary>
  ''' Returns the position in ten-million units per second, or 0 when the size or renderer is not
  ''' ready. Capture mode asks its player on every call. The other paths go through the poll cache
  ''' in LastPosition.
  ''' </summary>
  Public Function Position() As Long
    If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 Then Return 0L
    If Not IsRendererReady() Then Return 0L
    If CapturePlayer IsNot Nothing Then
      Try
        Return CapturePlayer.GetCurrentPosition()
      Catch
        Return 0L
      End Try
    End If
    If Not AppConstants.MediaFoundationPlayback Or IsVmrMode Then
      If MediaCtrl Is Nothing Then Return 0L
      If Not IsVmrMode AndAlso vmr9 Is Nothing Then Return 0L
      If MediaSeek Is Nothing Then Return 0L
    End If

    ' Counter trace: 0 queries and becomes 1. Then 1, 2 and 3 each add one and return the cache.
    ' At 4 it wraps to 0 and also returns the cache. So with a positive cached value, one call in
    ' five queries the back end.
    If PositionPollCounter = 0 Then
      PositionPollCounter += 1
    Else
      PositionPollCounter += 1
      If PositionPollCounter > 4 Then PositionPollCounter = 0
      If LastPosition > 0L Then
        Return LastPosition
      End If
    End If

    Dim queriedPosition As Long = 0

    ' Media Foundation reports seconds, which are scaled by 10,000,000 and truncated.
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      queriedPosition = CLng(Math.Truncate(MFPlayer.GetPosition() * 10000000.0#))
    Else
      MediaSeek.GetCurrentPosition(queriedPosition)
    End If

    ' If the query is lower than the cache, Media Foundation accepts the lower value, but the
    ' graph path reports Length. A cached 50 s against a reported 10 s therefore gives the full
    ' length. SeekInternal sets the cache to the target so that backward seeks are not caught by
    ' this.
    If LastPosition > queriedPosition Then
      If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        LastPosition = queriedPosition
      Else
        LastPosition = Length
      End If
    Else
      ' A zero result never overwrites a cached position.
      If queriedPosition > 0 Then LastPosition = queriedPosition
    End If
    Return LastPosition
  End Function

  Public Function SeekTo(ByVal targetTime As Long) As Boolean
    Return SeekInternal(targetTime)
  End Function

  ''' <summary>
  ''' Seeks to targetTime in ten-million units per second and updates LastPosition on success. The
  ''' graph path works under the shared _vmrLock and needs a known positive length.
  ''' </summary>
  Public Function SeekInternal(ByVal targetTime As Long) As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 Then Return False
      Try
        Return CapturePlayer.SeekWait(targetTime)
      Catch
        Return False
      End Try
    End If
    ' Negative targets are rejected. 25,000,000 becomes 2.5 s. Errors thrown by Seek are
    ' swallowed, and True is still returned.
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If targetTime < 0L Then Return False
      Dim res As Double = 0
      Try
        res = targetTime / 10000000.0#
        If res >= 0.0# Then
          MFPlayer.Seek(res)
          LastPosition = targetTime
        End If
      Catch

      End Try
      Return True
    End If

    SyncLock _vmrLock
      If MediaCtrl Is Nothing Then Return False
      If VideoWidth() < 2 OrElse VideoFrameHeight() < 2 Then Return False
      If Not IsRendererReady() Then Return False
      ' Length here may fill CachedDuration as a side effect.
      If Length <= 0L Then Return False
      Try
        Dim i As Int32 = 0
        Dim n As Int32 = 0
        Dim stepPosition As Int64 = 0L
        ' InStr returns 1 only when the lower-cased name starts with "http:", so those sources are
        ' approached in muted steps before the final seek.
        If InStr(StringHelper.InLowerCase(desiredVMR9FileName), "http:") = 1 Then
          SetMuted(True)
          stepPosition = Position()
          ' This loop steps forward from the current position in fixed 17 s jumps (170,000,000
          ' units), muted, for at most 1000 steps. From 0 to a 60 s target it seeks to 17, 34 and
          ' 51 s, then stops because the next jump would pass targetTime - 17 s. The seek below
          ' then goes to targetTime itself, also when it lies behind the current position.
          While stepPosition < targetTime - 170000001L
            i += 1
            ' A negative HRESULT from a step ends the stepping, and the final seek is still
            ' attempted.
            If MediaSeek.SetPositions(stepPosition + 170000000L, AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning) < 0 Then
              Exit While
            End If
            Thread.Sleep(1)
            Dim state As FilterState
            ' Waits up to 10,000 ms for the graph to settle after each step.
            MediaCtrl.GetState(10000, state)
            stepPosition += 170000000L
            If i > 1000 Then
              Exit While
            End If
            n += 1
            ' Every fourth step, pending UI events are processed so the form stays responsive
            ' during a long stepped seek.
            If n = 4 Then
              AppConstants.MainForm.ProcessPendingEvents()
              n = 0
            End If
          End While
          ' Restores the level chosen at Open, since SetMuted cannot restore an in-between level.
          SetMuted(Not playWithSound)
          i = 0
        End If

        ' Only this one return value counts as failure. Any other return value leaves LastPosition
        ' set to the target and returns True.
        If MediaSeek.SetPositions(targetTime, AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning) = -2147467259 Then Return False
        LastPosition = targetTime
        Return True
      Catch

      End Try

      Return False
    End SyncLock
  End Function

  ''' <summary>
  ''' Used only in IsVmrMode, where IBasicVideo2 positions the video inside the window.
  ''' </summary>
  Public Sub SetDestination(ByVal rect As Rectangle)
    If IsVmrMode AndAlso BasicVideo IsNot Nothing Then
      BasicVideo.SetDestinationPosition(rect.Left, rect.Top, rect.Width, rect.Height)
    End If
  End Sub

  ''' <summary>
  ''' Raw IBasicAudio level: 0 is full, -10000 silent. Without a graph, reading gives 0 and writing
  ''' is ignored.
  ''' </summary>
  Public Property Volume As Int32
    Get
      Return GetVolume()
    End Get
    Set(ByVal newVolume As Int32)
      SetVolume(newVolume)
    End Set
  End Property
#End Region

#Region "Properties"
  ' Try to find the framerate of the currently loaded video.
  Public ReadOnly Property FrameRate() As Double
    Get
      ' If FPS throws, control falls through to the Media Foundation check and then to _videoFPS.
      If CapturePlayer IsNot Nothing Then
        Try
          Return CapturePlayer.FPS()
        Catch
        End Try
      End If
      ' The repeated test reduces to Media Foundation mode with IsVmrMode clear.
      If (AppConstants.MediaFoundationPlayback And Not IsVmrMode) AndAlso Not IsVmrMode Then
        Return MFPlayer.GetFrameRate()
      End If
      ' Stays 0 until PlayInternal has read AvgTimePerFrame.
      Return _videoFPS
    End Get
  End Property

  ' Try to find the original video size of the currently loaded video.
  Public ReadOnly Property VideoSize() As Size
    Get
      ' Capture mode uses the size cached at Open.
      If CapturePlayer IsNot Nothing Then
        Return New Size(VideoWidth(), VideoFrameHeight())
      End If
      If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        Return New Size(MFPlayer.VideoSize().Width, MFPlayer.VideoSize().Height)
      ElseIf Not IsVmrMode Then
        ' The presenter's native size is preferred. While its width is 0, the source size stands
        ' in.
        If vmr9 Is Nothing Then
          Return New Size(0, 0)
        ElseIf vmr9.NativeVideoSize.Width = 0 Then
          Return vmr9.SourceSize
        Else
          Return vmr9.NativeVideoSize
        End If
      ElseIf BasicVideo Is Nothing Then
        ' IsVmrMode without IBasicVideo2 reports 2x2 instead of querying the graph.
        Return New Size(2, 2)
      Else
        Dim videoW As Integer
        Dim videoH As Integer
        BasicVideo.get_VideoWidth(videoW)
        BasicVideo.get_VideoHeight(videoH)
        Return New Size(videoW, videoH)
      End If
    End Get
  End Property

  ''' <summary>
  ''' Display size after aspect correction. Capture mode assumes 4:3: a 640-wide landscape frame
  ''' gives 640x480, a 480-wide portrait frame gives 480x640, and a square frame gives 0x0.
  ''' </summary>
  Public ReadOnly Property AspectSize() As Size
    Get
      Dim videoW As Integer
      Dim videoH As Integer
      If CapturePlayer IsNot Nothing Then
        Try
          ' Convert.ToInt32 rounds to the nearest integer, with halves going to even.
          If currentVideoWidth > currentVideoHeight Then
            Return New Size(currentVideoWidth, Convert.ToInt32(currentVideoWidth / 1.33333333333333))
          End If
          If currentVideoWidth < currentVideoHeight Then
            Return New Size(currentVideoWidth, Convert.ToInt32(currentVideoWidth * 1.33333333333333))
          End If
        Catch
        End Try
        Return New Size(0, 0)
      ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        ' Without a player this gives 0x0, and a ratio of 0 falls back to the raw video size.
        If MFPlayer Is Nothing Then
          Return New Size(0, 0)
        ElseIf MFPlayer.AspectRatio() = 0.0# Then
          Return New Size(VideoWidth(), VideoFrameHeight())
        Else
          ' The height is the width divided by MFPlayer.AspectRatio(), so a width of 1280 with a ratio of 2.0
          ' gives 640.
          Return New Size(VideoWidth(), CInt(VideoWidth() / MFPlayer.AspectRatio()))
        End If
      ElseIf Not IsVmrMode Then
        ' The presenter's aspect size is used when its width is set; otherwise the source size is
        ' returned.
        If vmr9 Is Nothing Then
          Return New Size(0, 0)
        ElseIf vmr9.ARRatio.Width = 0 Then
          Return vmr9.SourceSize
        Else
          Return vmr9.ARRatio
        End If
      ElseIf BasicVideo Is Nothing Then
        Return New Size(2, 2)
      Else
        BasicVideo.GetVideoSize(videoW, videoH)
      End If
      Return New Size()
    End Get
  End Property

  ''' <summary>
  ''' Like AspectSize, except that in capture mode a square frame is treated as landscape (480x480
  ''' gives 480x360), and small presenter ratios are scaled against the source size.
  ''' </summary>
  Public ReadOnly Property AspectSizeReversed() As Size
    Get
      Dim videoW As Integer
      Dim videoH As Integer
      If CapturePlayer IsNot Nothing Then
        Try
          ' The >= test makes the final Return below unreachable for ordinary values. Only a throw
          ' leads to 0x0.
          If currentVideoWidth >= currentVideoHeight Then
            Return New Size(currentVideoWidth, Convert.ToInt32(currentVideoWidth / 1.33333333333333))
          End If
          If currentVideoWidth < currentVideoHeight Then
            Return New Size(currentVideoWidth, Convert.ToInt32(currentVideoWidth * 1.33333333333333))
          End If
          Return New Size(currentVideoWidth, Convert.ToInt32(currentVideoWidth / 1.33333333333333))
        Catch
          Return New Size(0, 0)
        End Try
      ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
        If MFPlayer Is Nothing Then
          Return New Size(0, 0)
        ElseIf MFPlayer.GetAspectRatio() = 0.0# Then
          Return New Size(VideoWidth(), VideoFrameHeight())
        Else
          Return New Size(VideoWidth(), CInt(VideoWidth() / MFPlayer.AspectRatio()))
        End If
      ElseIf Not IsVmrMode Then
        If vmr9 Is Nothing Then
          Return New Size(0, 0)
        ElseIf vmr9.ARRatio.Width = 0 Then
          Return vmr9.SourceSize
        ElseIf vmr9.ARRatio.Width < 20 And vmr9.ARRatio.Height < 20 Then
          ' Small values of vmr9.ARRatio are used as a ratio against vmr9.SourceSize. With a source
          ' size of 720x480 and a ratio of 16x9 the width becomes 720 * (1.778 / 1.5), about 853, and the height stays 480.
          Return New Size(Convert.ToInt32(vmr9.SourceSize.Width * (vmr9.ARRatio.Width / vmr9.ARRatio.Height / (vmr9.SourceSize.Width / vmr9.SourceSize.Height))), vmr9.SourceSize.Height)
        Else
          ' A presenter ratio with either side at 20 or more is taken as a finished size and
          ' returned unchanged.
          Return vmr9.ARRatio
        End If
      Else
        BasicVideo.GetVideoSize(videoW, videoH)
      End If
      Return New Size()
    End Get
  End Property

  ' Retrieve the current video's render size of the currently loaded video.
  Public Function VideoWidth() As Int32
    ' Many members gate on this value. Thresholds of 0, 2, 5 and 6 recur, so a 0 here makes the
    ' player look not ready, not playing and zero-length.
    If CapturePlayer IsNot Nothing Then
      Return currentVideoWidth
    End If
    ' Without a Media Foundation player the width is 0.
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If MFPlayer Is Nothing Then Return 0
      Return MFPlayer.VideoSize().Width
    ElseIf Not IsVmrMode Then
      ' The presenter's source size is 0 until the renderer has negotiated a format with it.
      If vmr9 Is Nothing Then
        Return 0
      ElseIf vmr9.SourceSize = New Size() Then
        Return 0
      ElseIf vmr9.SourceSize.Width = 0 Then
        Return 0
      Else
        Return vmr9.SourceSize.Width
      End If
    Else
      ' IsVmrMode asks IBasicVideo2 directly.
      Dim videoW As Integer
      BasicVideo.get_VideoWidth(videoW)
      Return videoW
    End If
  End Function

  ''' <summary>
  ''' Mirrors VideoWidth for the height, with the same back-end order and zero cases.
  ''' </summary>
  Public Function VideoFrameHeight() As Int32
    If CapturePlayer IsNot Nothing Then
      Return currentVideoHeight
    End If
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If MFPlayer Is Nothing Then Return 0
      Return MFPlayer.VideoSize().Height
    ElseIf Not IsVmrMode Then
      If vmr9 Is Nothing Then
        Return 0
      ElseIf vmr9.SourceSize = New Size() Then
        Return 0
      ElseIf vmr9.SourceSize.Height = 0 Then
        Return 0
      Else
        Return vmr9.SourceSize.Height
      End If
    Else
      Dim videoH As Integer
      BasicVideo.get_VideoHeight(videoH)
      Return videoH
    End If
  End Function

  ''' <summary>
  ''' In VMR-9 mode this reports the presenter's FrameRequested flag, which ResetFrameReady clears.
  ''' </summary>
  Public Function HasVideoFrames() As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 0 Then
        Return True
      Else
        Return False
      End If
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If VideoWidth() > 6 Then
        Return True
      Else
        Return False
      End If
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      Return vmr9.FrameRequested
    End If
  End Function

  ''' <summary>
  ''' IsVmrMode counts as rendered without checking the graph. The presenter path reports
  ''' IsRenderTargetSet.
  ''' </summary>
  Public Function HasRenderedFrame() As Boolean
    If IsVmrMode Then
      Return True
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If VideoWidth() > 6 Then
        Return True
      Else
        Return False
      End If
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      Return vmr9.IsRenderTargetSet
    End If
  End Function

  ''' <summary>
  ''' Same width thresholds as HasVideo. The presenter path reports whether a present is pending.
  ''' </summary>
  Public Function HasFrameData() As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 0 Then
        Return True
      Else
        Return False
      End If
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If VideoWidth() > 6 Then
        Return True
      Else
        Return False
      End If
    ElseIf IsVmrMode Then
      Return True
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      Return vmr9.IsPresentPending
    End If
  End Function

  ''' <summary>
  ''' Clears the flag that HasVideoFrames reports, so a caller can tell when the presenter asks for
  ''' the next frame.
  ''' </summary>
  Public Sub ResetFrameReady()
    If Not IsVmrMode AndAlso vmr9 IsNot Nothing Then
      vmr9.FrameRequested = False
    End If
  End Sub

  Public Sub OnIdle()
  End Sub

  ''' <summary>
  ''' Requires a presenter. Its surfaces are released.
  ''' </summary>
  Public Sub RefreshPresenter()
    vmr9.ReleaseSurfaces()
  End Sub

  ''' <summary>
  ''' Capture and Media Foundation modes answer from the flags once a width exists. The graph path
  ''' reports Stopped unless the media is ready and IsRunning is set, and queryGraph chooses between
  ''' the flags and a zero-wait GetState.
  ''' </summary>
  Public Function GetPlaybackState(ByVal queryGraph As Boolean) As FilterState
    If CapturePlayer IsNot Nothing AndAlso VideoWidth() > 0 Then
      If IsPaused Then Return FilterState.Paused
      If IsRunning Then Return FilterState.Running
    End If
    ' With neither flag set, control drops into the graph checks below, where a missing MediaCtrl
    ' gives Stopped.
    If (AppConstants.MediaFoundationPlayback And Not IsVmrMode) AndAlso VideoWidth() > 0 Then
      If IsPaused Then Return FilterState.Paused
      If IsRunning Then Return FilterState.Running
    End If
    If MediaCtrl Is Nothing Then
      Return FilterState.Stopped
    ElseIf vmr9 Is Nothing And Not IsVmrMode Then
      Return FilterState.Stopped
    ElseIf VideoWidth() < 2 Or VideoFrameHeight() < 2 Then
      Return FilterState.Stopped
    ElseIf Not IsRendererReady() Then
      Return FilterState.Stopped
    ElseIf Not IsRunning Then
      ' Pause clears IsRunning, so a paused graph reports Stopped here.
      Return FilterState.Stopped
    Else
      ' Without queryGraph, the flags answer and IsRunning is known to be set at this point.
      If Not queryGraph Then
        If IsPaused Then Return FilterState.Paused
        If IsRunning Then Return FilterState.Running
      End If
      Dim state As FilterState = Nothing
      MediaCtrl.GetState(0, state)
      Return state
    End If
  End Function

  ''' <summary>
  ''' Replaces the presenter with a new one for the given device and screen, but does not advise it
  ''' to the renderer; AttachSurfaceAllocator or StartPresenter do that. Returns 0 in every case.
  ''' </summary>
  Public Function ResetDevice(ByVal deviceIN As SharpDX.Direct3D9.Device, ByVal screen As Int32) As Int32
    d3dDevice = deviceIN
    presenterScreenIndex = screen
    vmr9 = New Vmr9SurfacePresenter(d3dDevice, presenterContext, presenterScreenIndex)
    Return 0
  End Function

#End Region

#Region "IDisposable"

  ''' <summary>
  ''' Collects the graph's filters first and then removes them, so the enumerator is not read while
  ''' the graph is being changed. Each removed filter is fully released.
  ''' </summary>
  Public Sub RemoveAllFilters()
    Try
      Dim enumFilters As IEnumFilters
      Dim filterList As ArrayList = New ArrayList
      If grFilterGraph Is Nothing Then Exit Sub
      DsError.ThrowExceptionForHR(grFilterGraph.EnumFilters(enumFilters))
      ' A one-element array makes Next fetch one filter per call.
      Dim filters As IBaseFilter() = New IBaseFilter(0) {}
      Dim fetched As IntPtr = IntPtr.Zero
      Dim hr As Integer = 0
      hr = enumFilters.Next(filters.Length, filters, fetched)
      Dim retries As Integer = 0
      ' Next returns 0 only while it fetched a filter. The loop also ends after more than 10
      ' thrown calls.
      While hr = 0 And retries <= 10
        For idx As Integer = 0 To StringHelper.HighestIndex(filters)
          Try
            filterList.Add(filters(idx))
          Catch
          End Try
        Next
        Try
          hr = enumFilters.Next(filters.Length, filters, fetched)
        Catch
          retries += 1
        End Try
      End While
      Try
        ' Entries are removed by index from the list collected above. A failure on one filter
        ' moves on to the next.
        For idx2 As Integer = 0 To filterList.Count - 1
          Try
            Dim baseFilter As IBaseFilter
            ' An entry that is not an IBaseFilter is still released and cleared, then skipped.
            Try
              baseFilter = DirectCast(filterList(idx2), IBaseFilter)
            Catch
              Try
                Do While Marshal.ReleaseComObject(filterList(idx2)) > 0
                Loop
              Catch
              End Try
              filterList(idx2) = Nothing
              Continue For
            End Try
            Try
              ' The filter is removed from the graph before its runtime references are dropped.
              grFilterGraph.RemoveFilter(baseFilter)
              If baseFilter IsNot Nothing Then
                Try
                  Do While Marshal.ReleaseComObject(baseFilter) > 0
                  Loop
                Catch
                End Try
                baseFilter = Nothing
                filterList(idx2) = Nothing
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
  ''' Open calls this before every load, so it must tolerate a player that never opened. Media
  ''' Foundation mode disposes only the player. The other modes run ReleaseResources under
  ''' SyncPlayer.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If MFPlayer IsNot Nothing Then
        Try
          MFPlayer.DisposePlayer()
        Catch
        End Try
        Try
          MFPlayer = Nothing
        Catch

        End Try
      End If
    Else
      SyncLock SyncPlayer
        ReleaseResources()
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Tears down the active back end. Capture mode stops, cleans up, releases and disposes the
  ''' capture player. The graph path runs once per Open, guarded by _hasBeenDisposed.
  ''' </summary>
  Public Sub ReleaseResources()
    If AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If MFPlayer IsNot Nothing Then
        Try
          MFPlayer.DisposePlayer()
        Catch
        End Try
        Try
          MFPlayer = Nothing
        Catch

        End Try
      End If
    Else
      Try
        ' Capture teardown ends here and marks the player disposed, so the graph steps below are
        ' skipped.
        If CapturePlayer IsNot Nothing Then
          If IsRunning Then
            Try
              CapturePlayer.StopWait()
            Catch
            End Try
          End If
          Try
            CapturePlayer.InternalCleanup()
          Catch
          End Try
          Try
            CapturePlayer.ReleaseAllInterfacesFinal()
          Catch
          End Try
          Try
            CapturePlayer.Dispose()
          Catch
          End Try
          Try
            CapturePlayer = Nothing
          Catch
          End Try
          _hasBeenDisposed = True
          Exit Sub
        End If
      Catch
        _hasBeenDisposed = True
        Exit Sub
      End Try
      ' StopPlayback runs before the flag is set, because it returns early once _hasBeenDisposed
      ' is True.
      If Not _hasBeenDisposed Then
        Try
          ' Each step is wrapped separately so that a failure does not stop the remaining
          ' releases.
          StopPlayback(True)
        Catch : End Try
        Try
          DeallocateInterfaces()
        Catch : End Try
        Try
          If vmr9Notify IsNot Nothing Then
            Do While Marshal.ReleaseComObject(vmr9Notify) > 0
            Loop
            vmr9Notify = Nothing
          End If
        Catch : End Try
        Try
          If vmr9 IsNot Nothing Then
            vmr9.Dispose()
            vmr9 = Nothing
          End If
          videoTextureReady = False
        Catch : End Try
        _hasBeenDisposed = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Readiness thresholds: capture needs a width above 0, Media Foundation above 6, and IsVmrMode
  ''' only a media control. Otherwise the presenter's IsReady decides.
  ''' </summary>
  Public Function IsRendererReady() As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 0 Then
        Return True
      Else
        Return False
      End If
    ElseIf AppConstants.MediaFoundationPlayback And Not IsVmrMode Then
      If VideoWidth() > 6 Then
        Return True
      Else
        Return False
      End If
    ElseIf IsVmrMode AndAlso MediaCtrl IsNot Nothing Then
      Return True
    ElseIf vmr9 Is Nothing Then
      Return False
    Else
      Return vmr9.IsReady
    End If
  End Function

  ''' <summary>
  ''' Capture mode counts a zero width as a failure. The presenter path reports HasFailed.
  ''' </summary>
  Public Function IsRendererStalled() As Boolean
    If CapturePlayer IsNot Nothing Then
      If VideoWidth() > 0 Then
        Return False
      Else
        Return True
      End If
    ElseIf IsVmrMode AndAlso MediaCtrl IsNot Nothing Then
      Return False
    ElseIf vmr9 Is Nothing Then
      ' With no presenter this reports False, so the wait loop in Open then depends on the ready
      ' check alone.
      Return False
    Else
      Return vmr9.HasFailed
    End If
  End Function

  ''' <summary>
  ''' The finalizer releases nothing, so Dispose has to be called for the COM, Direct3D and Media
  ''' Foundation resources to be freed.
  ''' </summary>
  Protected Overrides Sub Finalize()
    MyBase.Finalize()
  End Sub

#End Region

End Class
