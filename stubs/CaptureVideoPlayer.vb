' Stand-in for NetVideoPlayer.CaptureVideoPlayer (video decoding through a sample grabber): only
' the members the program calls. It hands the work to Debian's ffprobe (size, frame rate and
' duration of the file) and ffmpeg (the frames, as raw 32-bit BGRA read from one ffmpeg child
' process that streams them in order and is restarted on a seek or a backwards jump). The play
' clock is a Stopwatch. No sound is played: the withAudio argument of Open is ignored.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace NetVideoPlayer

    Public Class CaptureVideoPlayer

        Private ReadOnly _lock As New Object()
        Private _input As String
        Private _width As Integer
        Private _height As Integer
        Private _fps As Double
        Private _duration As Long
        ' First frame index known to lie past the end (lowered when ffmpeg reaches the end early).
        Private _endIndex As Integer = Integer.MaxValue

        ' The play clock: position = _basePosition + time the Stopwatch has run, in 100 ns units.
        Private ReadOnly _clock As New Stopwatch()
        Private _basePosition As Long

        ' The decoder: one ffmpeg process writing frames _procNext, _procNext + 1, ... to its stdout.
        Private _proc As Process
        Private _procOut As Stream
        Private _procNext As Integer
        Private _frame As Byte()
        Private _frameIndex As Integer = -1
        Private _scratch As Byte()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Probes the file and decodes its first frame. False for a missing or undecodable file.
        ''' The second argument is always False in the program; withAudio is ignored.
        ''' </summary>
        Public Function Open(ByVal path As String, ByVal unused As Boolean, ByVal withAudio As Boolean) As Boolean
            SyncLock _lock
                InternalCleanup()
                _width = 0
                _height = 0
                _fps = 0
                _duration = 0
                _endIndex = Integer.MaxValue
                _basePosition = 0
                _input = Nothing
                If String.IsNullOrEmpty(path) Then Return False
                If File.Exists(path) Then
                    ' "file:" keeps ffmpeg from reading a colon in the name as a protocol.
                    _input = "file:" & System.IO.Path.GetFullPath(path)
                ElseIf path.Contains("://") Then
                    _input = path
                Else
                    Return False
                End If
                If Not Probe() Then Return False
                _frame = New Byte(_width * _height * 4 - 1) {}
                _scratch = New Byte(_frame.Length - 1) {}
                If Not DecodeFrame(0) Then
                    InternalCleanup()
                    _width = 0
                    _height = 0
                    Return False
                End If
                Return True
            End SyncLock
        End Function

        ''' <summary>Decodes the frame at the current position. Throws when none can be decoded.</summary>
        Public Sub GrabSample()
            SyncLock _lock
                If Not DecodeFrame(FrameIndexAt(CurrentPosition())) Then
                    Throw New InvalidOperationException("No frame could be decoded.")
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Copies the frame at the current position into the caller's memory: 32-bit BGRA,
        ''' stride = width * 4, at most length bytes. Rows are written BOTTOM-UP (the last picture
        ''' row first), as a DirectShow sample grabber delivers RGB32 frames: the program sets an
        ''' extra flip flag on the layer before every grabber copy and before drawing in grabber
        ''' mode (MainForm.Drawing.vb, the AppConstants.SampleGrabberPlayback branches toggle SurfaceInfo.UpsideDown against the flags used for
        ''' the top-down renderer surfaces), so it expects grabbed frames upside down.
        ''' </summary>
        Public Sub GrabSampleToMemory(ByVal ptr As IntPtr, ByVal length As Integer)
            SyncLock _lock
                If ptr = IntPtr.Zero OrElse length <= 0 Then Return
                If Not DecodeFrame(FrameIndexAt(CurrentPosition())) Then Return
                Dim stride As Integer = _width * 4
                For row As Integer = 0 To _height - 1
                    Dim offset As Long = CLng(_height - 1 - row) * stride
                    If offset >= length Then Continue For
                    Dim count As Integer = CInt(Math.Min(stride, length - offset))
                    Marshal.Copy(_frame, row * stride, New IntPtr(ptr.ToInt64() + offset), count)
                Next
            End SyncLock
        End Sub

        Public Function VideoWidth() As Integer
            Return _width
        End Function

        Public Function VideoHeight() As Integer
            Return _height
        End Function

        Public Function FPS() As Double
            Return _fps
        End Function

        ''' <summary>The duration in 100 ns units.</summary>
        Public Function GetDuration() As Long
            Return _duration
        End Function

        ''' <summary>The play clock in 100 ns units. It runs on past the duration.</summary>
        Public Function GetCurrentPosition() As Long
            SyncLock _lock
                Return CurrentPosition()
            End SyncLock
        End Function

        ''' <summary>Starts or resumes the play clock. False when no file is open.</summary>
        Public Function PlayWait() As Boolean
            SyncLock _lock
                If _width <= 0 Then Return False
                _clock.Start()
                Return True
            End SyncLock
        End Function

        Public Sub Pause()
            SyncLock _lock
                _clock.Stop()
            End SyncLock
        End Sub

        ''' <summary>Stops the clock and rewinds to the start.</summary>
        Public Sub StopWait()
            SyncLock _lock
                _clock.Reset()
                _basePosition = 0
            End SyncLock
        End Sub

        ''' <summary>Sets the clock to a position in 100 ns units; a running clock keeps running.</summary>
        Public Function SeekWait(ByVal position As Long) As Boolean
            SyncLock _lock
                If _width <= 0 Then Return False
                _basePosition = Math.Max(0L, position)
                If _clock.IsRunning Then
                    _clock.Restart()
                Else
                    _clock.Reset()
                End If
                Return True
            End SyncLock
        End Function

        ''' <summary>Stops the clock and the decoder process and drops the frame buffers.</summary>
        Public Sub InternalCleanup()
            SyncLock _lock
                _clock.Reset()
                StopDecoder()
                _frameIndex = -1
            End SyncLock
        End Sub

        Public Sub ReleaseAllInterfacesFinal()
            InternalCleanup()
        End Sub

        Public Sub Dispose()
            InternalCleanup()
            _frame = Nothing
            _scratch = Nothing
        End Sub

        Private Function CurrentPosition() As Long
            Return _basePosition + _clock.Elapsed.Ticks
        End Function

        ' The frame shown at a position: the last one starting at or before it.
        Private Function FrameIndexAt(ByVal position As Long) As Integer
            Dim index As Double = Math.Floor(position / 10000000.0 * _fps + 0.000001)
            If index < 0 Then index = 0
            If index > _endIndex - 1 Then index = _endIndex - 1
            Return CInt(Math.Max(0.0, index))
        End Function

        Private Function Probe() As Boolean
            Dim text As String = RunProbe()
            If text Is Nothing Then Return False
            Dim values As New Dictionary(Of String, String)
            For Each line As String In text.Split(ControlChars.Lf)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then values(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim().Trim(""""c)
            Next
            _width = CInt(ReadNumber(values, "streams.stream.0.width"))
            _height = CInt(ReadNumber(values, "streams.stream.0.height"))
            If _width <= 0 OrElse _height <= 0 Then Return False
            _fps = ReadRate(values, "streams.stream.0.avg_frame_rate")
            If _fps <= 0 Then _fps = ReadRate(values, "streams.stream.0.r_frame_rate")
            If _fps <= 0 Then _fps = 25
            Dim seconds As Double = ReadNumber(values, "streams.stream.0.duration")
            If seconds <= 0 Then seconds = ReadNumber(values, "format.duration")
            If seconds > 0 Then
                _duration = CLng(seconds * 10000000.0)
                _endIndex = Math.Max(1, CInt(Math.Ceiling(seconds * _fps - 0.000001)))
            End If
            Return True
        End Function

        Private Function RunProbe() As String
            Dim info As New ProcessStartInfo("ffprobe", "-v error -select_streams v:0 -show_entries " &
                "stream=width,height,avg_frame_rate,r_frame_rate,duration:format=duration -of flat " & Quote(_input))
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            info.CreateNoWindow = True
            Try
                Using p As Process = Process.Start(info)
                    p.BeginErrorReadLine()
                    Dim output As String = p.StandardOutput.ReadToEnd()
                    If Not p.WaitForExit(20000) Then
                        Try
                            p.Kill()
                        Catch
                        End Try
                        Return Nothing
                    End If
                    If p.ExitCode <> 0 Then Return Nothing
                    Return output
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function ReadNumber(ByVal values As Dictionary(Of String, String), ByVal key As String) As Double
            Dim text As String = Nothing
            Dim result As Double
            If values.TryGetValue(key, text) AndAlso Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
            Return 0
        End Function

        ' A rate such as "30000/1001"; 0 for "0/0" or anything unreadable.
        Private Shared Function ReadRate(ByVal values As Dictionary(Of String, String), ByVal key As String) As Double
            Dim text As String = Nothing
            If Not values.TryGetValue(key, text) Then Return 0
            Dim parts As String() = text.Split("/"c)
            Dim num As Double
            Dim den As Double = 1
            If Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, num) Then Return 0
            If parts.Length > 1 AndAlso Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, den) Then Return 0
            If den <= 0 OrElse num <= 0 Then Return 0
            Return num / den
        End Function

        ' Makes _frame hold frame index (or the last frame before the end). False if none decodes.
        Private Function DecodeFrame(ByVal index As Integer) As Boolean
            If _frame Is Nothing Then Return False
            If index = _frameIndex Then Return True
            Dim gap As Integer = Math.Max(10, CInt(_fps))
            If _proc Is Nothing OrElse index < _procNext OrElse index - _procNext > gap Then
                If Not StartDecoder(index) Then Return False
            End If
            Dim start As Integer = _procNext
            Do While _procNext <= index
                If Not ReadFrame() Then
                    ' The stream ended before index: the real end is known now.
                    StopDecoder()
                    _endIndex = _procNext
                    If _procNext > start Then Return True
                    ' Nothing at all from this seek point: step back towards the last frame.
                    If index <= 0 Then Return False
                    Return DecodeFrame(index - 1)
                End If
                Dim swap As Byte() = _frame
                _frame = _scratch
                _scratch = swap
                _frameIndex = _procNext
                _procNext += 1
            Loop
            Return True
        End Function

        Private Function StartDecoder(ByVal index As Integer) As Boolean
            StopDecoder()
            ' ffmpeg's input -ss gives the first frame starting at or after the time, so aim a
            ' quarter frame before frame index to get that frame.
            Dim seconds As Double = Math.Max(0.0, (index - 0.25) / _fps)
            Dim args As String = "-v error -nostdin -noautorotate -ss " & seconds.ToString("0.######", CultureInfo.InvariantCulture) &
                " -i " & Quote(_input) & " -map 0:v:0 -an -sn -fps_mode passthrough -f rawvideo -pix_fmt bgra -"
            Dim info As New ProcessStartInfo("ffmpeg", args)
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            info.CreateNoWindow = True
            Try
                _proc = Process.Start(info)
                _proc.BeginErrorReadLine()
                _procOut = _proc.StandardOutput.BaseStream
                _procNext = index
                Return True
            Catch
                StopDecoder()
                Return False
            End Try
        End Function

        ' Reads one whole frame from the decoder into _scratch. False at the end of the stream.
        Private Function ReadFrame() As Boolean
            Dim done As Integer = 0
            Do While done < _scratch.Length
                Dim count As Integer
                Try
                    count = _procOut.Read(_scratch, done, _scratch.Length - done)
                Catch
                    count = 0
                End Try
                If count <= 0 Then Return False
                done += count
            Loop
            Return True
        End Function

        ' Ends the child process, if any.
        Private Sub StopDecoder()
            If _proc Is Nothing Then Return
            Try
                If Not _proc.HasExited Then _proc.Kill()
            Catch
            End Try
            Try
                _procOut.Close()
            Catch
            End Try
            Try
                _proc.WaitForExit(2000)
                _proc.Dispose()
            Catch
            End Try
            _proc = Nothing
            _procOut = Nothing
        End Sub

        ' Quotes one argument the way Process splits its argument string.
        Private Shared Function Quote(ByVal text As String) As String
            Dim sb As New StringBuilder("""")
            Dim slashes As Integer = 0
            For Each c As Char In text
                If c = "\"c Then
                    slashes += 1
                    Continue For
                End If
                sb.Append("\"c, If(c = """"c, slashes * 2 + 1, slashes))
                sb.Append(c)
                slashes = 0
            Next
            sb.Append("\"c, slashes * 2)
            sb.Append(""""c)
            Return sb.ToString()
        End Function

    End Class

End Namespace
