' Stand-in for SharpDX.MediaFoundation (the Media Foundation media engine and source reader).
' Plain: it holds only the types and members the program uses, in the forms it calls them. There
' is no Media Foundation here, so creating a MediaEngine or a SourceReader throws
' PlatformNotSupportedException and the program falls back to its sample-grabber player. Nothing
' here calls native code; MediaEngine has its own QueryInterface(Of T) instead of SharpDX.ComObject.

Imports SharpDX.Mathematics.Interop

Namespace SharpDX.MediaFoundation

    ' ---- Media engine -------------------------------------------------------------------------

    Public Enum MediaEngineEvent
        Abort = 4
        [Error] = 5
        Play = 8
        Pause = 9
        LoadedMetadata = 10
        CanPlay = 14
        Ended = 19
        NotifyStableState = 1008
        FirstFrameReady = 1009
    End Enum

    <Flags>
    Public Enum MediaEngineCreateFlags
        WaitForStableState = &H2
    End Enum

    Public Delegate Sub MediaEngineNotifyDelegate(mediaEvent As MediaEngineEvent, param1 As Long, param2 As Integer)

    ''' <summary>Binds a Direct3D 11 device to the engine. Only its type is used.</summary>
    Public Class DXGIDeviceManager
    End Class

    Public Class MediaEngineAttributes
        Public Property DxgiManager As DXGIDeviceManager
        ''' <summary>A DXGI_FORMAT value (87 is B8G8R8A8_UNORM).</summary>
        Public Property VideoOutputFormat As Integer
    End Class

    Public Class MediaEngineClassFactory
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MediaEngine
        Implements IDisposable

        Friend Sub New()
        End Sub

        ''' <summary>Always fails: there is no Media Foundation.</summary>
        Public Sub New(factory As MediaEngineClassFactory, attributes As MediaEngineAttributes, createFlags As MediaEngineCreateFlags, notify As MediaEngineNotifyDelegate)
            Throw New PlatformNotSupportedException("Media Foundation is not available: the media engine cannot be created.")
        End Sub

        Public Function QueryInterface(Of T As Class)() As T
            Dim result As T = TryCast(Me, T)
            If result Is Nothing Then Throw New InvalidCastException("The media engine does not support " & GetType(T).Name & ".")
            Return result
        End Function

        Public Property AutoPlay As Boolean
        Public Property Muted As Boolean
        Public Property Source As String
        Public Property CurrentTime As Double

        Public ReadOnly Property Duration As Double
            Get
                Return 0
            End Get
        End Property

        Public Sub Load()
        End Sub

        Public Sub Play()
        End Sub

        Public Sub Pause()
        End Sub

        Public Sub Shutdown()
        End Sub

        ''' <summary>True when a new frame is due; its presentation time goes to pts.</summary>
        Public Function OnVideoStreamTick(ByRef pts As Long) As Boolean
            pts = 0
            Return False
        End Function

        ''' <summary>dstSurface is a SharpDX.DXGI.Surface in the program (a ComObject).</summary>
        Public Sub TransferVideoFrame(dstSurface As Global.SharpDX.ComObject, srcRect As RawRectangleF?, dstRect As RawRectangle, borderColor As RawColorBGRA?)
        End Sub

        Public Sub GetNativeVideoSize(ByRef cx As Integer, ByRef cy As Integer)
            cx = 0
            cy = 0
        End Sub

        Public Sub GetVideoAspectRatio(ByRef cx As Integer, ByRef cy As Integer)
            cx = 0
            cy = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MediaEngineEx
        Inherits MediaEngine

        Friend Sub New()
        End Sub
    End Class

    ' ---- Source reader and media types ----------------------------------------------------------

    Public Enum SourceReaderIndex
        FirstVideoStream = -4
    End Enum

    Public Class MediaAttributeKey
        Public Sub New(value As Guid)
            Me.Guid = value
        End Sub

        Public ReadOnly Property Guid As Guid
    End Class

    Public NotInheritable Class MediaTypeAttributeKeys
        Private Sub New()
        End Sub

        ''' <summary>MF_MT_FRAME_SIZE: width (high 32 bits) and height (low 32 bits).</summary>
        Public Shared ReadOnly FrameSize As New MediaAttributeKey(New Guid("1652C33D-D6B2-4012-B834-72030849A37D"))
        ''' <summary>MF_MT_FRAME_RATE: numerator (high) and denominator (low).</summary>
        Public Shared ReadOnly FrameRate As New MediaAttributeKey(New Guid("C459A2E8-3D2C-4E44-B132-FEE5156C7BB0"))
        ''' <summary>MF_MT_PIXEL_ASPECT_RATIO: numerator (high) and denominator (low).</summary>
        Public Shared ReadOnly PixelAspectRatio As New MediaAttributeKey(New Guid("C6376A1E-8D0A-4027-BE45-6D9A0AD39BB6"))
    End Class

    Public Class MediaType
        Implements IDisposable

        Friend Sub New()
        End Sub

        ''' <summary>The value of an attribute, or Nothing when it is not set.</summary>
        Public Function [Get](guidKey As Guid) As Object
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SourceReader
        Implements IDisposable

        ''' <summary>Always fails: there is no Media Foundation.</summary>
        Public Sub New(url As String)
            Throw New PlatformNotSupportedException("Media Foundation is not available: the source reader cannot be created.")
        End Sub

        Public Function GetCurrentMediaType(streamIndex As Integer) As MediaType
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
