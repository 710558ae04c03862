' Stand-in for the audio output library behind OutputDevice (a sound device): nothing is heard.
' Initialize succeeds; streams and samples are handles for files that exist; channel states,
' positions, volumes and settings are kept as plain data. Nothing plays on by itself: a playing
' stream or channel reaches its end only when a test calls EndChannel.

Public NotInheritable Class OutputDevice

    Public Enum InitFlags
        [Default] = 0
    End Enum

    Public Enum OutputChannel
        StreamVolume
        SampleVolume
        Music
    End Enum

    Public Enum DeviceKind
        Stopped = 0
        Playing = 1
        Paused = 2
    End Enum

    Public Enum StreamSource
        File
    End Enum

    <Flags()>
    Public Enum StreamFlags
        [Default] = 0
        AutoFree = 1
    End Enum

    ' One stream, sample or sample channel. A channel's file is its sample's file.
    Private NotInheritable Class Entry
        Public IsStream As Boolean
        Public IsSample As Boolean
        Public Sample As Integer
        Public Path As String
        Public AutoFree As Boolean
        Public State As DeviceKind = DeviceKind.Stopped
        Public Starts As Integer
    End Class

    Private Shared ReadOnly Gate As New Object()
    Private Shared ReadOnly Entries As New Dictionary(Of Integer, Entry)()
    Private Shared ReadOnly Configs As New Dictionary(Of OutputChannel, Integer)()
    Private Shared ReadOnly Volumes As New Dictionary(Of OutputChannel, Integer)()
    Private Shared NextHandle As Integer
    Private Shared IsOpen As Boolean

    Private Sub New()
    End Sub

    ' Returns 1 when the device is open (device -1 is the default one), 0 otherwise.
    Public Shared Function Initialize(ByVal device As Integer, ByVal frequency As Integer, ByVal flags As InitFlags, ByVal window As Integer, ByVal classId As Integer) As Integer
        SyncLock Gate
            If device < -1 OrElse frequency <= 0 Then Return 0
            IsOpen = True
            Return 1
        End SyncLock
    End Function

    ' Closes the device and frees every stream, sample and channel. Settings and volumes stay.
    Public Shared Function Free() As Boolean
        SyncLock Gate
            Dim was As Boolean = IsOpen
            Entries.Clear()
            IsOpen = False
            Return was
        End SyncLock
    End Function

    ' No plugins are ever loaded, so there is nothing to free.
    Public Shared Function PluginFree() As Boolean
        Return True
    End Function

    ' Volume settings run from 0 to 10000; other values are refused and change nothing.
    Public Shared Function SetConfig(ByVal channel As OutputChannel, ByVal value As Integer) As Boolean
        SyncLock Gate
            If value < 0 OrElse value > 10000 Then Return False
            Configs(channel) = value
            Return True
        End SyncLock
    End Function

    ' The value last set, or 10000 (full volume) when none was set.
    Public Shared Function GetConfig(ByVal channel As OutputChannel) As Integer
        SyncLock Gate
            Dim value As Integer
            If Configs.TryGetValue(channel, value) Then Return value
            Return 10000
        End SyncLock
    End Function

    Public Shared Function SetVolume(ByVal channel As OutputChannel, ByVal volume As Integer) As Boolean
        SyncLock Gate
            If volume < 0 Then Return False
            Volumes(channel) = volume
            Return True
        End SyncLock
    End Function

    ' The volume last set, or -1 when none was set.
    Public Shared Function GetVolume(ByVal channel As OutputChannel) As Integer
        SyncLock Gate
            Dim value As Integer
            If Volumes.TryGetValue(channel, value) Then Return value
            Return -1
        End SyncLock
    End Function

    ' A new handle, or 0 when the device is not open or the file does not exist.
    Public Shared Function CreateStream(ByVal source As StreamSource, ByVal path As String, ByVal offset As Long, ByVal length As Long, ByVal flags As StreamFlags) As Integer
        SyncLock Gate
            If Not IsOpen OrElse String.IsNullOrEmpty(path) OrElse Not System.IO.File.Exists(path) Then Return 0
            Dim e As New Entry With {.IsStream = True, .Path = path, .AutoFree = (flags And StreamFlags.AutoFree) <> 0}
            Return Add(e)
        End SyncLock
    End Function

    Public Shared Function FreeStream(ByVal handle As Integer) As Boolean
        SyncLock Gate
            Dim e As Entry = Nothing
            If Not Entries.TryGetValue(handle, e) OrElse Not e.IsStream Then Return False
            Entries.Remove(handle)
            Return True
        End SyncLock
    End Function

    ' A new sample handle, or 0 when the device is not open or the file does not exist.
    Public Shared Function LoadSample(ByVal path As String) As Integer
        SyncLock Gate
            If Not IsOpen OrElse String.IsNullOrEmpty(path) OrElse Not System.IO.File.Exists(path) Then Return 0
            Return Add(New Entry With {.IsSample = True, .Path = path})
        End SyncLock
    End Function

    ' A new channel playing the sample, or 0 when the sample is unknown.
    Public Shared Function SampleGetChannel(ByVal sample As Integer) As Integer
        SyncLock Gate
            Dim s As Entry = Nothing
            If Not Entries.TryGetValue(sample, s) OrElse Not s.IsSample Then Return 0
            Return Add(New Entry With {.Sample = sample, .Path = s.Path})
        End SyncLock
    End Function

    ' Frees the sample and every channel made from it.
    Public Shared Function FreeSample(ByVal sample As Integer) As Boolean
        SyncLock Gate
            Dim s As Entry = Nothing
            If Not Entries.TryGetValue(sample, s) OrElse Not s.IsSample Then Return False
            For Each h As Integer In Entries.Where(Function(p) p.Value.Sample = sample).Select(Function(p) p.Key).ToList()
                Entries.Remove(h)
            Next
            Entries.Remove(sample)
            Return True
        End SyncLock
    End Function

    ' Starts (or resumes) a stream or channel.
    Public Shared Function ChannelPlay(ByVal handle As Integer, ByVal restart As Boolean) As Boolean
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing Then Return False
            e.State = DeviceKind.Playing
            e.Starts += 1
            Return True
        End SyncLock
    End Function

    Public Shared Function ChannelPause(ByVal handle As Integer) As Boolean
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing OrElse e.State <> DeviceKind.Playing Then Return False
            e.State = DeviceKind.Paused
            Return True
        End SyncLock
    End Function

    ' Test hook: a playing stream or channel reaches its end (Stopped; freed when AutoFree).
    Public Shared Function EndChannel(ByVal handle As Integer) As Boolean
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing OrElse e.State <> DeviceKind.Playing Then Return False
            Finish(handle, e)
            Return True
        End SyncLock
    End Function

    ' Stopped for an unknown or freed handle.
    Public Shared Function ChannelState(ByVal handle As Integer) As DeviceKind
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing Then Return DeviceKind.Stopped
            Return e.State
        End SyncLock
    End Function

    Public Shared Function ChannelSetPosition(ByVal handle As Integer, ByVal position As Long, ByVal mode As Integer) As Boolean
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing OrElse position < 0 Then Return False
            Return True
        End SyncLock
    End Function

    ' The file a stream, sample or channel was made from; Nothing for an unknown handle.
    Public Shared Function ChannelFile(ByVal handle As Integer) As String
        SyncLock Gate
            Dim e As Entry = Nothing
            If Not Entries.TryGetValue(handle, e) Then Return Nothing
            Return e.Path
        End SyncLock
    End Function

    ' How many times ChannelPlay started the stream or channel; 0 for an unknown handle.
    Public Shared Function ChannelStarts(ByVal handle As Integer) As Integer
        SyncLock Gate
            Dim e As Entry = Playable(handle)
            If e Is Nothing Then Return 0
            Return e.Starts
        End SyncLock
    End Function

    Private Shared Function Add(ByVal e As Entry) As Integer
        NextHandle += 1
        Entries(NextHandle) = e
        Return NextHandle
    End Function

    ' A live stream or sample channel (not a sample itself), or Nothing.
    Private Shared Function Playable(ByVal handle As Integer) As Entry
        Dim e As Entry = Nothing
        If Entries.TryGetValue(handle, e) AndAlso Not e.IsSample Then Return e
        Return Nothing
    End Function

    Private Shared Sub Finish(ByVal handle As Integer, ByVal e As Entry)
        e.State = DeviceKind.Stopped
        If e.IsStream AndAlso e.AutoFree Then Entries.Remove(handle)
    End Sub

End Class
