' Stand-in for DirectShowLib, the managed DirectShow graph library (COM interfaces of the filter
' graph and of the Video Mixing Renderer 9). Plain: it holds only the types and members the
' program uses, in the forms it calls them. There is no DirectShow here, so creating a graph or a
' filter (New FilterGraph, New VideoMixingRenderer9) throws NotSupportedException and the
' program takes its own fallback path (the sample grabber over CaptureVideoPlayer).

Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace DirectShowLib

    ' ---- COM classes: creating them fails -------------------------------------------------------

    Public Class FilterGraph
        Public Sub New()
            Throw New NotSupportedException("DirectShow is not available: the filter graph cannot be created.")
        End Sub
    End Class

    Public Class VideoMixingRenderer9
        Public Sub New()
            Throw New NotSupportedException("DirectShow is not available: the Video Mixing Renderer 9 cannot be created.")
        End Sub
    End Class

    ' ---- Helpers ------------------------------------------------------------------------------

    Public NotInheritable Class DsError
        Private Sub New()
        End Sub

        ''' <summary>Throws when hr is a failure code (below 0); does nothing otherwise.</summary>
        Public Shared Sub ThrowExceptionForHR(hr As Integer)
            If hr < 0 Then Throw New COMException("DirectShow call failed, HRESULT 0x" & hr.ToString("X8"), hr)
        End Sub
    End Class

    ''' <summary>A 64-bit reference time (100 ns units), passed to IMediaSeeking.SetPositions.</summary>
    Public Class DsLong
        Private ReadOnly m_Value As Long

        Public Sub New(value As Long)
            m_Value = value
        End Sub

        Public Shared Widening Operator CType(value As Long) As DsLong
            Return New DsLong(value)
        End Operator
    End Class

    ''' <summary>A rectangle; the program only names it in parameter lists.</summary>
    Public Class DsRect
    End Class

    Public NotInheritable Class FilterCategory
        Private Sub New()
        End Sub

        ''' <summary>CLSID_LegacyAmFilterCategory, the category of ordinary DirectShow filters.</summary>
        Public Shared ReadOnly LegacyAmFilterCategory As Guid = New Guid("083863F1-70DE-11D0-BD40-00A0C911CE86")
    End Class

    ' ---- Enums --------------------------------------------------------------------------------

    Public Enum FilterState
        Stopped = 0
        Paused = 1
        Running = 2
    End Enum

    <Flags>
    Public Enum AMSeekingSeekingFlags
        NoPositioning = &H0
        AbsolutePositioning = &H1
    End Enum

    Public Enum VMR9Mode
        Renderless = &H4
    End Enum

    <Flags>
    Public Enum VMR9MixerPrefs
        NoDecimation = &H1
        NonSquareMixing = &H8
        RenderTargetYUV = &H2000
        RenderTargetMask = &HFF000
    End Enum

    <Flags>
    Public Enum VMR9SurfaceAllocationFlags
        ThreeDRenderTarget = &H1
    End Enum

    Public Enum VMR9AspectRatioMode
        None = 0
    End Enum

    ' ---- Structures ---------------------------------------------------------------------------

    Public Structure VMR9AllocationInfo
        Public dwFlags As VMR9SurfaceAllocationFlags
        Public dwWidth As Integer
        Public dwHeight As Integer
        ''' <summary>A D3DFORMAT value.</summary>
        Public Format As Integer
        Public szAspectRatio As Size
        Public szNativeSize As Size
    End Structure

    Public Structure VMR9PresentationInfo
        ''' <summary>No field is read by the program; a structure needs at least one.</summary>
        Public dwFlags As Integer
    End Structure

    ' ---- Filter graph interfaces ----------------------------------------------------------------

    Public Interface IBaseFilter
    End Interface

    Public Interface IDMOWrapperFilter
    End Interface

    Public Interface IVideoWindow
    End Interface

    Public Interface IEnumFilters
        Function [Next](cFilters As Integer, filters As IBaseFilter(), pcFetched As IntPtr) As Integer
    End Interface

    Public Interface IGraphBuilder
        Function AddFilter(filter As IBaseFilter, name As String) As Integer
        Function RemoveFilter(filter As IBaseFilter) As Integer
        Function EnumFilters(ByRef filterEnum As IEnumFilters) As Integer
        Function RenderFile(file As String, playList As String) As Integer
    End Interface

    Public Interface IFilterGraph2
        Inherits IGraphBuilder
    End Interface

    Public Interface IMediaControl
        Function Run() As Integer
        Function Pause() As Integer
        Function [Stop]() As Integer
        Function GetState(msTimeout As Integer, ByRef state As FilterState) As Integer
    End Interface

    Public Interface IMediaSeeking
        Function GetCurrentPosition(ByRef current As Long) As Integer
        Function SetPositions(current As DsLong, currentFlags As AMSeekingSeekingFlags, [stop] As DsLong, stopFlags As AMSeekingSeekingFlags) As Integer
    End Interface

    Public Interface IMediaPosition
        Function get_Duration(ByRef length As Double) As Integer
    End Interface

    Public Interface IBasicAudio
        Function put_Volume(volume As Integer) As Integer
        Function get_Volume(ByRef volume As Integer) As Integer
    End Interface

    Public Interface IBasicVideo2
        Function get_AvgTimePerFrame(ByRef avgTimePerFrame As Double) As Integer
        Function get_VideoWidth(ByRef videoWidth As Integer) As Integer
        Function get_VideoHeight(ByRef videoHeight As Integer) As Integer
        Function GetVideoSize(ByRef width As Integer, ByRef height As Integer) As Integer
        Function SetDestinationPosition(left As Integer, top As Integer, width As Integer, height As Integer) As Integer
    End Interface

    ' ---- VMR9 interfaces ------------------------------------------------------------------------

    Public Interface IVMRFilterConfig9
        Function SetRenderingMode(mode As VMR9Mode) As Integer
        Function SetNumberOfStreams(maxStreams As Integer) As Integer
    End Interface

    Public Interface IVMRMixerControl9
        Function GetMixingPrefs(ByRef mixerPrefs As VMR9MixerPrefs) As Integer
        Function SetMixingPrefs(mixerPrefs As VMR9MixerPrefs) As Integer
    End Interface

    Public Interface IVMRSurfaceAllocatorNotify9
        Function AdviseSurfaceAllocator(dwUserID As IntPtr, allocator As IVMRSurfaceAllocator9) As Integer
        Function SetD3DDevice(d3dDevice As IntPtr, hMonitor As IntPtr) As Integer
        Function ChangeD3DDevice(d3dDevice As IntPtr, hMonitor As IntPtr) As Integer
    End Interface

    ''' <summary>Implemented by the program's presenter; the members are those it implements.</summary>
    Public Interface IVMRSurfaceAllocator9
        Function InitializeDevice(dwUserID As IntPtr, ByRef allocInfo As VMR9AllocationInfo, ByRef numBuffers As Integer) As Integer
        Function TerminateDevice(dwID As IntPtr) As Integer
        Function AdviseNotify(lpIVMRSurfAllocNotify As IVMRSurfaceAllocatorNotify9) As Integer
        Function GetSurface(dwUserID As IntPtr, SurfaceIndex As Integer, SurfaceFlags As Integer, ByRef lplpSurface As IntPtr) As Integer
    End Interface

    ''' <summary>Implemented by the program's presenter; the members are those it implements.</summary>
    Public Interface IVMRImagePresenter9
        Function StartPresenting(dwUserID As IntPtr) As Integer
        Function StopPresenting(dwUserID As IntPtr) As Integer
        Function PresentImage(dwUserID As IntPtr, ByRef lpPresInfo As VMR9PresentationInfo) As Integer
    End Interface

End Namespace
