' Serves as the custom allocator and presenter for a DirectShow VMR9 filter. The VMR calls
' AdviseNotify to receive the Direct3D device and monitor, InitializeDevice to get three
' AnimatedLayer render targets, and PresentImage for each frame. PresentImage marks the current
' slot as filled and advances a ring index through slots 0, 1 and 2. The application then calls
' RenderSurface, which picks the most recently filled slot and either copies it into a target
' layer or hands that layer the slot's surface. AdviseNotify, ReleaseSurfaces and Dispose all lock
' one object shared by every instance.
Imports System.Runtime.InteropServices
Imports SharpDX.Mathematics.Interop
Imports DirectShowLib

''' <summary>
''' Implements the Allocator and Presenter for the Video Mixing Renderer 9 (VMR9) filter
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Partial Public Class Vmr9SurfacePresenter
  Implements DirectShowLib.IVMRSurfaceAllocator9, DirectShowLib.IVMRImagePresenter9, IDisposable
  'This class:
  ' - implements IVMRSurfaceAllocator9 so it is called back to provide the D3D surfaces on which video will be rendered
  ' - implements IVMRImagePresenter9 so it is called by a VMR9 video mixing filter to render the video image
  '   It copies the VMR9 surfaces into the surface of the layer that draws the video
  ' - releases the allocated surfaces on Dispose

  Private Const E_FAIL As Integer = &H80004005

  ''' <summary>
  ''' Slot index used by the last RenderSurface handoff; -1 means none yet, since real slots are 0
  ''' to 2.
  ''' </summary>
  Private m_LastRenderedBuffer As Integer
  Public DisplayScale As Double
  Public IsReady As Boolean = False
  Public HasFailed As Boolean = False
  Private m_SourceRectangle As RawRectangle = Nothing
  Public IsActive As Boolean
  Private m_Presented As Boolean 'True if video sample has been received
  ''' <summary>
  ''' Index of the slot the next PresentImage will mark, always 0 to 2.
  ''' </summary>
  Private m_PresentedBuffer As Integer
  Public IsSuspended As Boolean = False
  Public FrameRequested As Boolean
  Public IsRenderTargetSet As Boolean
  Public IsPresentPending As Boolean
  Public HasStartedRendering As Boolean
  Public IsPreviousReleased As Boolean
  ''' <summary>
  ''' Environment.TickCount in milliseconds at the last PresentImage; 0 before the first one.
  ''' </summary>
  Public LastPresentTick As Integer = 0
  Public FrameCounter As Integer = 0
  Private m_AdapterNumber As Integer = 0
  Private m_AdapterOrdinal As Integer = 0
  Private m_D3DDev As SharpDX.Direct3D9.Device = Nothing
  Private m_Adapter As SharpDX.Direct3D9.AdapterInformation = Nothing

  'Implements the VMR9 Surface Allocator
  Private m_Surfaces(2) As AnimatedLayer
  ''' <summary>
  ''' Arrays declared with upper bound 2 hold three slots, so UBound returns 2 throughout this
  ''' class.
  ''' </summary>
  Private m_SurfaceAllocated(2) As Boolean
  Private m_SurfaceCopied(2) As Boolean
  Private m_SurfaceIntPtrs(2) As IntPtr
  Public IsConfigured As Boolean = False
  Private m_VideoFPS As Single = 1.0F
  Private m_VideoFrameTime As Single = 1.0F
  ' Implements IVMRSurfaceAllocatorNotify9
  Public AllocatorNotify As IVMRSurfaceAllocatorNotify9 = Nothing
  Private m_Disposed As Boolean = False
  Private m_RenderContext As RenderContext = Nothing
  Public AllocationInfo As VMR9AllocationInfo = Nothing
  Public RequestedBufferCount As Integer
  Public AllocatorUserId As IntPtr
  ' For safety in multi-threaded scenarios
  Private Shared m_SyncRoot As New Object

  ''' <summary>
  ''' Clears per-stream flags and counters so a new stream starts from no presented frame, while the
  ''' surfaces and device stay allocated; the notify reference is only dropped here, not released as
  ''' in Dispose.
  ''' </summary>
  Public Sub Reset()
    AllocatorNotify = Nothing
    FrameRequested = False
    IsRenderTargetSet = False
    IsPresentPending = False
    HasStartedRendering = False
    IsPreviousReleased = False
    LastPresentTick = 0
    m_PresentedBuffer = 0
    m_Presented = False
    m_SourceVideoSize = New System.Drawing.Size(0, 0)
    m_LastRenderedBuffer = -1
  End Sub

  ''' <summary>
  ''' Constructor
  ''' </summary>
  Public Sub New(ByVal device As SharpDX.Direct3D9.Device, ByVal layerContext As RenderContext, ByVal _AdapterNumber As Integer)
    Me.m_RenderContext = layerContext
    AllocatorNotify = Nothing
    IsReady = False
    HasFailed = False
    IsSuspended = False
    ' -1 cannot equal any slot index, so the first RenderSurface never treats a buffer as already
    ' rendered.
    m_LastRenderedBuffer = -1

    Dim adapterCounter As Integer
    Dim factory As SharpDX.Direct3D9.Direct3D
    Dim i As Integer
    Dim j As Integer
    j = UBound(m_SurfaceIntPtrs)
    For i = 0 To j
      m_SurfaceIntPtrs(i) = IntPtr.Zero
    Next
    j = UBound(m_Surfaces)
    For i = 0 To j
      m_Surfaces(i) = Nothing
    Next
    adapterCounter = -1
    factory = device.Direct3D
    Try
      ' Counts adapters from 0 until reaching _AdapterNumber; if none matches or enumeration
      ' throws, m_Adapter stays Nothing and m_AdapterOrdinal stays 0, so monitor lookups use
      ' adapter 0.
      For Each adapt As SharpDX.Direct3D9.AdapterInformation In factory.Adapters
        adapterCounter = adapterCounter + 1
        If adapterCounter = _AdapterNumber Then
          m_Adapter = adapt
          m_AdapterOrdinal = adapterCounter
          Exit For
        End If
      Next
    Catch
    End Try
    m_D3DDev = device
  End Sub

  ''' <summary>
  ''' Destructor
  ''' </summary>
  Protected Overrides Sub Finalize()
    Try
      ' The finalizer runs the same cleanup with disposing False.
      Dispose(False)
    Finally
      MyBase.Finalize()
    End Try
  End Sub

  ''' <summary>
  ''' Deterministically dispose all allocated resources
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Private Sub Dispose(ByVal disposing As Boolean)
    If Not m_Disposed Then
      SyncLock m_SyncRoot
        m_SourceVideoSize.Height = 0
        m_SourceVideoSize.Width = 0
        IsReady = False
        HasFailed = False
        If AllocatorNotify IsNot Nothing Then
          Try
            ' Passing null device and monitor tells the VMR to drop the device before the notify
            ' object is released.
            AllocatorNotify.ChangeD3DDevice(IntPtr.Zero, IntPtr.Zero)
          Catch
          End Try
          Try
            ' Loops until the runtime wrapper's reference count reaches zero, however many
            ' references it holds; errors are swallowed so cleanup goes on.
            Do While Marshal.ReleaseComObject(AllocatorNotify) > 0
            Loop
          Catch
          End Try
          Try
            AllocatorNotify = Nothing
          Catch
          End Try
        End If
        m_Disposed = True
        ' ReleaseSurfaces takes the same lock again, which works because SyncLock is re-entrant on
        ' one thread.
        ReleaseSurfaces()
        m_Adapter = Nothing
        m_D3DDev = Nothing
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' The last presented surface
  ''' </summary>
  Public ReadOnly Property Texture() As SharpDX.Direct3D9.Texture
    Get
      ' Picks the slot before the next one to present; for example, after slot 2 is presented the
      ' index wraps to 0, gives -1 and becomes 2. Before any frame, slot 0 is used, so surfaces
      ' must already exist.
      Dim index As Integer = m_PresentedBuffer - 1
      If index < 0 Then
        index = UBound(m_Surfaces)
      End If
      If Not (m_Presented) Then
        index = 0
      End If
      Return m_Surfaces(index).m_Surface
    End Get
  End Property

  Public ReadOnly Property VideoSize() As System.Drawing.Size
    Get
      Return Me.m_VideoSize
    End Get
  End Property

  Public ReadOnly Property SourceSize() As System.Drawing.Size
    Get
      Return m_SourceVideoSize
    End Get
  End Property

  Public ReadOnly Property Format() As SharpDX.Direct3D9.Format
    Get
      ' Casts the VMR's format value to the SharpDX enum; it needs AllocationInfo from
      ' InitializeDevice.
      Return CType(AllocationInfo.Format, SharpDX.Direct3D9.Format)
    End Get
  End Property

  Public ReadOnly Property NativeVideoSize() As System.Drawing.Size
    Get
      Return m_VideoSizeNative
    End Get
  End Property

  Public ReadOnly Property ARRatio() As System.Drawing.Size
    Get
      Return m_VideoArRatio
    End Get
  End Property

  Public ReadOnly Property FPS() As Single
    Get
      Return m_VideoFPS
    End Get
  End Property

  Public ReadOnly Property FrameTime() As Single
    Get
      Return m_VideoFrameTime
    End Get
  End Property

  ''' <summary>
  ''' Release all allocated surfaces
  ''' </summary>
  Public Sub ReleaseSurfaces()
    SyncLock m_SyncRoot
      Dim i As Integer
      Dim j As Integer
      If m_SurfaceIntPtrs IsNot Nothing Then
        j = UBound(m_SurfaceIntPtrs)
        For i = 0 To j
          ' Pointers are cleared before the layers are released.
          m_SurfaceIntPtrs(i) = IntPtr.Zero
        Next
      End If
      If m_Surfaces IsNot Nothing Then
        j = UBound(m_Surfaces)
        For i = 0 To j
          ' Each slot has its own Try, so one failed release does not leave the other slots in
          ' place.
          Try
            If m_Surfaces(i) IsNot Nothing Then
              m_Surfaces(i).Release()
              m_Surfaces(i) = Nothing
            End If
          Catch
          End Try
        Next
      End If
    End SyncLock
  End Sub

  ' Implement IVMRSurfaceAllocator9 interface
  '==========================================
  ''' <summary>
  ''' Initializes the device
  ''' </summary>
  Public Function InitializeDevice(ByVal dwUserID As IntPtr, ByRef allocInfo As VMR9AllocationInfo, ByRef numBuffers As Integer) As Integer Implements IVMRSurfaceAllocator9.InitializeDevice
    ' Resets every presentation flag first, so frames from an earlier allocation cannot be
    ' rendered against the new surfaces.
    Try
      m_LastRenderedBuffer = 0
      ' Initialise state, and free resources if necessary
      IsReady = False
      HasFailed = False
      IsSuspended = False
      m_PresentedBuffer = 0
      m_Presented = False
      IsConfigured = False
      FrameRequested = False
      IsRenderTargetSet = False
      IsPresentPending = False
      HasStartedRendering = False
      IsPreviousReleased = False
      LastPresentTick = 0
      m_SourceVideoSize = New System.Drawing.Size(0, 0)
      AllocationInfo = allocInfo
      ' RequestedBufferCount keeps the buffer count the VMR asked for, since numBuffers is overwritten below.
      RequestedBufferCount = numBuffers
      AllocatorUserId = dwUserID
      ReleaseSurfaces()
      Dim pd3dDevice As IntPtr
      pd3dDevice = m_D3DDev.NativePointer
      Dim d3D9 As SharpDX.Direct3D9.Direct3D = m_D3DDev.Direct3D
      Dim monitor As IntPtr = d3D9.GetAdapterMonitor(m_AdapterOrdinal)
      'initializes variables
      m_SourceVideoSize = New System.Drawing.Size(allocInfo.dwWidth, allocInfo.dwHeight)
      m_VideoSizeNative = allocInfo.szNativeSize
      m_VideoArRatio = allocInfo.szAspectRatio
      ' The full-frame rectangle serves as both source and destination when RenderSurface copies a
      ' slot.
      Me.m_SourceRectangle = New RawRectangle(0, 0, Me.m_SourceVideoSize.Width, Me.m_SourceVideoSize.Height)
      m_VideoSize = New System.Drawing.Size(allocInfo.dwWidth, allocInfo.dwHeight)

      ' Creates the render target surfaces handed to the VMR9
      If (allocInfo.Format > 808464432 And Not (allocInfo.Format = 842094158)) Or True Then
        ' allocInfo is ByRef, so the render-target flag is written back to the VMR's structure.
        allocInfo.dwFlags = allocInfo.dwFlags Or VMR9SurfaceAllocationFlags.ThreeDRenderTarget
        Dim layerState As New RenderState
        layerState.SetContentWidth(allocInfo.dwWidth)
        layerState.SetContentHeight(allocInfo.dwHeight)
        layerState._visibleEnabled = True
        layerState._kerningEnabled = True
        Dim count As Integer = UBound(m_Surfaces)
        Dim i As Integer

        For i = 0 To count
          ' All three layers share one state sized to the video; their native surface pointers are
          ' kept next to them.
          m_Surfaces(i) = New AnimatedLayer(layerState, m_RenderContext, False, True)
          m_SurfaceIntPtrs(i) = m_Surfaces(i).GetSurface().NativePointer
        Next
      End If

      ' Reports one buffer through the ByRef parameter, although three layers were created.
      numBuffers = 1
      HasFailed = False
      IsReady = True
      Return 0
    Catch
      ' Call ReleaseSurfaces to ensure the state is initialised
      Try
        ReleaseSurfaces()
      Catch
      End Try
      ' Report failure
      HasFailed = True
      ' IsReady marks initialization as finished in both outcomes; HasFailed tells them apart.
      IsReady = True
      Return E_FAIL
    End Try
  End Function

  ''' <summary>
  ''' Terminate the device
  ''' </summary>
  Public Function TerminateDevice(ByVal dwID As IntPtr) As Integer Implements IVMRSurfaceAllocator9.TerminateDevice
    ReleaseSurfaces()
    Return 0
  End Function

  ''' <summary>
  ''' Passes the D3D device to the VMR9
  ''' </summary>
  Public Function AdviseNotify(ByVal lpIVMRSurfAllocNotify As IVMRSurfaceAllocatorNotify9) As Integer Implements IVMRSurfaceAllocator9.AdviseNotify
    SyncLock m_SyncRoot
      ' The reference is kept so Dispose can detach the device and release it later.
      AllocatorNotify = lpIVMRSurfAllocNotify

      Dim pd3dDevice As IntPtr
      pd3dDevice = m_D3DDev.NativePointer
      Dim d3D9 As SharpDX.Direct3D9.Direct3D = m_D3DDev.Direct3D
      Dim monitor As IntPtr = d3D9.GetAdapterMonitor(m_AdapterOrdinal)
      ' Returns the VMR's result from SetD3DDevice directly; m_D3DDev must still be set, which is
      ' no longer true after Dispose.
      Return AllocatorNotify.SetD3DDevice(pd3dDevice, monitor)
    End SyncLock
  End Function

  ''' <summary>
  ''' Start the presenter
  ''' </summary>
  Public Function StartPresenting(ByVal dwUserID As IntPtr) As Integer Implements IVMRImagePresenter9.StartPresenting
    ' Fails once the device is gone, which Dispose causes.
    If m_D3DDev Is Nothing Then
      Return E_FAIL
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Stop the presenter
  ''' </summary>
  Public Function StopPresenting(ByVal dwUserID As IntPtr) As Integer Implements IVMRImagePresenter9.StopPresenting
    Return 0
  End Function

  Public Function RenderSurface(ByVal targetLayer As AnimatedLayer, ByVal forceRedraw As Boolean) As Boolean
    ' Picks the newest filled slot: m_PresentedBuffer is 0 to 2, so the result is -1, 0 or 1, and
    ' -1 wraps to 2.
    Dim lastbuffer As Integer = m_PresentedBuffer - 1
    If lastbuffer < -1 Then
      lastbuffer = UBound(m_Surfaces) - 1
    End If
    If lastbuffer < 0 Then
      lastbuffer = UBound(m_Surfaces)
    End If

    'Check we are expected to draw a frame yet and we have be initiated by the VMR
    If IsSuspended Then
      Return False
    ElseIf Not m_Presented OrElse Not IsReady Then
      Return False
    ElseIf targetLayer Is Nothing Then
      Return False
    ElseIf (FrameRequested And IsRenderTargetSet) Then
      HasStartedRendering = True

      'Check if the back buffer has been changed
      If (m_LastRenderedBuffer = lastbuffer And forceRedraw) Then Return False
      Me.m_LastRenderedBuffer = lastbuffer

      Try
        ' If we have not been asked to force a redraw, copy the image and exit early
        If (Not (forceRedraw)) Then
          ' Copies only a slot whose allocated and copied flags are both set, then clears them so
          ' the same frame is not copied again; it returns True even when nothing was copied.
          If (m_SurfaceAllocated(lastbuffer) And m_SurfaceCopied(lastbuffer)) Then
            ' Copy the surface from the VMR to the D3D surface
            m_D3DDev.StretchRectangle(m_Surfaces(lastbuffer).GetSurface(), m_SourceRectangle, targetLayer.GetSurface(), m_SourceRectangle, SharpDX.Direct3D9.TextureFilter.None)
            m_SurfaceAllocated(lastbuffer) = False
            m_SurfaceCopied(lastbuffer) = False
          End If
          Return True
        End If

        ' Dispose of the layer's current texture once
        If (Not (IsPreviousReleased)) Then
          IsPreviousReleased = True
          If targetLayer.m_Surface IsNot Nothing Then
            targetLayer.m_Surface.Dispose()
            targetLayer.m_Surface = Nothing
          End If
        End If
        ' Hand the presented texture to the layer
        If m_SurfaceAllocated(lastbuffer) And m_SurfaceCopied(lastbuffer) Then
          ' The target layer and the presenter's slot layer then point to the same surface object.
          targetLayer.m_Surface = Me.m_Surfaces(lastbuffer).m_Surface
          m_SurfaceAllocated(lastbuffer) = False
          m_SurfaceCopied(lastbuffer) = False
        End If
      Catch
        ' After any error, RenderSurface returns False until InitializeDevice sets IsReady again,
        ' because PresentImage ignores frames while IsReady is False.
        FrameRequested = False
        IsRenderTargetSet = False
        m_Presented = False
        IsReady = False
        Return False
      End Try

      Return True
    Else
      Return False
    End If
  End Function

  Public Overloads Function PresentImage(
                   ByVal dwUserID As IntPtr, ByRef lpPresInfo As VMR9PresentationInfo
                  ) As Integer Implements IVMRImagePresenter9.PresentImage
    If IsReady = False Then
      ' Frames that arrive before initialization are ignored, and S_OK is still returned.
      Return 0
    Else
      FrameRequested = True
      IsPresentPending = True

      LastPresentTick = Environment.TickCount
      ' Example: on the first call slot 0 is marked, the index becomes 1 and m_Presented turns
      ' True; on the third call slot 2 is marked and the index wraps to 0.
      m_SurfaceCopied(m_PresentedBuffer) = True
      m_PresentedBuffer += 1
      If m_PresentedBuffer > UBound(m_Surfaces) Then
        m_PresentedBuffer = 0
      Else
        m_Presented = True
      End If

      Return 0
    End If
  End Function

  Public Function IsFrameRequested() As Boolean
    ' PresentImage sets this flag; only Reset, InitializeDevice or a failed RenderSurface clear
    ' it.
    Return Me.FrameRequested
  End Function

  ''' <summary>
  ''' This and the methods below report S_OK and give back zeros or None; they have no Implements
  ''' clause, so only direct calls on this class reach them.
  ''' </summary>
  Public Function GetBorderColor(ByRef color As Integer) As Integer
    color = 0
    Return 0
  End Function

  Public Function SetBorderColor(ByVal color As Integer) As Integer
    ' color is ByVal, so this assignment does not reach the caller.
    color = 0
    Return 0
  End Function

  Public Function GetMonitorHandle(ByRef monitor As IntPtr) As Integer
    monitor = IntPtr.Zero
    Return 0
  End Function

  Public Function GetCurrentImage() As Integer
    Return 0
  End Function

  Public Function SetDevice(ByVal device As IntPtr, ByVal monitor As IntPtr) As Integer
    Return 0
  End Function

  Public Function SetMonitor(ByVal monitor As IntPtr) As Integer
    Return 0
  End Function

  Public Function SetAspectRatioMode(ByVal lAspectRatioMode As VMR9AspectRatioMode) As Integer
    ' The value is ByVal, so None is not seen by the caller.
    lAspectRatioMode = VMR9AspectRatioMode.None
    Return 0
  End Function

  Public Function GetAspectRatioMode(ByRef lAspectRatioMode As VMR9AspectRatioMode) As Integer
    lAspectRatioMode = VMR9AspectRatioMode.None
    Return 0
  End Function

  Public Function SetVideoPosition(ByVal pSrc As DirectShowLib.DsRect, ByVal pDst As DirectShowLib.DsRect) As Integer
    Return 0
  End Function

  Public Function GetVideoPosition(ByVal pSrc As DirectShowLib.DsRect, ByVal pDst As DirectShowLib.DsRect) As Integer
    Return 0
  End Function

  Public Function GetMinIdealSize(ByRef width As Integer, ByRef height As Integer) As Integer
    width = 0
    height = 0
    Return 0
  End Function

  Public Function GetMaxIdealSize(ByRef width As Integer, ByRef height As Integer) As Integer
    ' Zero width and height are returned whatever the video size.
    width = 0
    height = 0
    Return 0
  End Function

  Public Function GetVideoRectangle(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer) As Integer
    ' All four edges come back as 0.
    left = 0
    top = 0
    right = 0
    bottom = 0
    Return 0
  End Function

End Class
