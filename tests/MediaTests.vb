Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' The table video or still on the main screen (OpenMedia, UpdateDisplayFrame) and the DMD window
''' (PlayMedia), run from the program's start on media the tests make with ffmpeg.
''' </summary>
<Collection("MainForm")>
Public Class MediaTests
    Private Const FirstGame As String = "Comet (Orbit 1985)"

    ''' <summary>
    ''' The DMD window is made once per process, on the thread of the run that first shows it;
    ''' each test here starts the program on its own thread, so it gets a window of its own.
    ''' </summary>
    Public Sub New()
        MainHost.Screens.DmdInstance = Nothing
    End Sub

    <Fact>
    Public Sub TableVideoFramesReachTheLayerInOrderAndTheVideoLoops()
        WriteBaseFolder(VisualPinballOnly)
        MakeGreyClip("Media/Visual Pinball/Table Videos/" & FirstGame & ".mp4")
        Dim frames As New List(Of Integer)
        Run(Sub(form)
                Dim deadline As Date = Now.AddSeconds(4.5)
                Do While Now < deadline
                    ' One pass of the program's drawing loop.
                    CallMethod(form, "UpdateDisplayFrame", True, False, False, False)
                    Dim layer As AnimatedLayer = DrawnSlot(form)
                    If layer IsNot Nothing Then frames.Add(FrameOf(layer))
                    Threading.Thread.Sleep(15)
                Loop
            End Sub)
        AssertPlaysInOrderAndLoops(frames)
    End Sub

    <Fact>
    Public Sub DmdWindowShowsTheGamesDmdImage()
        WriteBaseFolder(VisualPinballOnly)
        FFmpeg("-f lavfi -i color=c=red:s=64x32 -frames:v 1", "Media/Visual Pinball/DMD Images/" & FirstGame & ".png")
        Run(Sub(form)
                Dim dmd As PinballDmdForm = MainHost.Screens.Dmd
                Assert.True(PumpUntil(Function() Not dmd.workerBusy, 10000))
                Assert.True(dmd.DisplayBox.Visible)
                ' What the window's picture box paints on screen.
                Dim box As PictureBox = dmd.DisplayBox
                Using shot As New Bitmap(box.Width, box.Height)
                    box.DrawToBitmap(shot, New Rectangle(0, 0, box.Width, box.Height))
                    Dim centre As Color = shot.GetPixel(box.Width \ 2, box.Height \ 2)
                    Assert.True(centre.R > 200 AndAlso centre.G < 50 AndAlso centre.B < 50, centre.ToString())
                    ' The image keeps its aspect: 64x32 across the width leaves black bands.
                    Assert.Equal(Color.Black.ToArgb(), shot.GetPixel(box.Width \ 2, 2).ToArgb())
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DmdWindowPlaysTheGamesDmdVideo()
        WriteBaseFolder(VisualPinballOnly)
        MakeGreyClip("Media/Visual Pinball/DMD Videos/" & FirstGame & ".mp4")
        Dim frames As New List(Of Integer)
        Run(Sub(form)
                Dim dmd As PinballDmdForm = MainHost.Screens.Dmd
                Dim deadline As Date = Now.AddSeconds(4.5)
                Do While Now < deadline
                    Dim layer As AnimatedLayer = dmd.mediaRenderer
                    Try
                        If layer IsNot Nothing Then frames.Add(FrameOf(layer))
                    Catch ex As InvalidOperationException
                        ' The player holds the layer locked while it copies a frame.
                    End Try
                    Application.DoEvents()
                    Threading.Thread.Sleep(15)
                Loop
                Assert.False(dmd.DisplayBox.Visible)
            End Sub)
        AssertPlaysInOrderAndLoops(frames)
    End Sub

    <Fact>
    Public Sub DmdWindowScrollsTheLogoAndThenTakesTheNextImage()
        WriteBaseFolder(VisualPinballOnly)
        FFmpeg("-f lavfi -i color=c=white:s=64x32 -frames:v 1", "Media/Company Logos/Orbit.png")
        FFmpeg("-f lavfi -i color=c=red:s=64x32 -frames:v 1", "Media/next.png")
        Run(Sub(form)
                Dim dmd As PinballDmdForm = MainHost.Screens.Dmd
                Dim logo As FieldInfo = GetType(PinballDmdForm).GetField("logoRenderer", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' The first game's manufacturer logo scrolls through the window, then is gone.
                dmd.StartFadeOut()
                Assert.True(PumpUntil(Function() logo.GetValue(dmd) IsNot Nothing, 10000))
                Assert.Equal(64, CType(logo.GetValue(dmd), AnimatedLayer).State.GetContentWidth())
                Assert.True(PumpUntil(Function() logo.GetValue(dmd) Is Nothing, 10000))
                ' PlayMedia waits for this before it starts the next picture, which now goes
                ' through the window's render device.
                Assert.True(PumpUntil(Function() Not dmd.workerBusy, 10000))
                dmd.PlayMedia(Path.Combine(BaseFolder, "Media", "next.png"))
                Assert.True(PumpUntil(Function() dmd.mediaRenderer IsNot Nothing, 10000))
                Using picture As Bitmap = dmd.mediaRenderer.ToBitmap()
                    Dim centre As Color = picture.GetPixel(32, 16)
                    Assert.True(centre.R > 200 AndAlso centre.G < 50 AndAlso centre.B < 50, centre.ToString())
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub OpenMediaTakesStillsAndShortcutsAndRefusesMissingFilesAndOtherTypes()
        WriteBaseFolder(VisualPinballOnly)
        MakeGreyClip("Media/clip.mp4")
        FFmpeg("-f lavfi -i color=c=blue:s=40x30 -frames:v 1", "Media/still.png")
        WriteFile("Media/clip.url", "[InternetShortcut]" & vbLf & "URL=file://" & Path.Combine(BaseFolder, "Media", "clip.mp4") & vbLf)
        Run(Sub(form)
                ' A missing video fails and leaves the screen cleared.
                Assert.False(CBool(CallMethod(form, "OpenMedia", Path.Combine(BaseFolder, "Media", "none.mp4"))))
                Assert.True(CBool(GetField(form, "VideoFailed")))
                ' A missing still fails too, and a type that is neither video nor still is refused.
                Assert.False(CBool(CallMethod(form, "OpenMedia", Path.Combine(BaseFolder, "Media", "none.png"))))
                Assert.False(CBool(CallMethod(form, "OpenMedia", Path.Combine(BaseFolder, "Media", "still.txt"))))

                ' A still lands in the ring of stills with its pixels.
                Assert.True(CBool(CallMethod(form, "OpenMedia", Path.Combine(BaseFolder, "Media", "still.png"))))
                Dim stills As AnimatedLayer() = CType(GetField(form, "StillSlots"), AnimatedLayer())
                Using picture As Bitmap = stills(CInt(GetField(form, "StillIndex"))).ToBitmap()
                    Assert.Equal(New Size(40, 30), picture.Size)
                    Assert.True(picture.GetPixel(20, 15).B > 200)
                End Using

                ' A .url shortcut plays the video its URL names.
                Assert.True(CBool(CallMethod(form, "OpenMedia", Path.Combine(BaseFolder, "Media", "clip.url"))))
                Assert.False(CBool(GetField(form, "VideoFailed")))
                Dim frames As New List(Of Integer)
                For i As Integer = 1 To 60
                    CallMethod(form, "UpdateDisplayFrame", True, False, False, False)
                    If DrawnSlot(form) IsNot Nothing Then frames.Add(FrameOf(DrawnSlot(form)))
                    Threading.Thread.Sleep(15)
                Next
                Assert.True(frames.Max() >= 5, String.Join(",", frames))

                ' VideoPlaybackController opens the clip through its sample grabber and keeps its size.
                Dim controller As New VideoPlaybackController()
                Assert.True(controller.Open(form, form.Device, 0, Path.Combine(BaseFolder, "Media", "clip.mp4"), False, False))
                Assert.Equal(New Size(32, 24), New Size(controller.GetVideoWidth(), controller.GetVideoHeight()))
                controller.Dispose()
            End Sub)
    End Sub

    ''' <summary>A clip of 20 frames at 10 a second, frame n an even grey of level 12 n.</summary>
    Private Shared Sub MakeGreyClip(ByVal relativePath As String)
        FFmpeg("-f lavfi -i ""color=c=black:s=32x24:r=10:d=2,format=rgb24,geq=r='N*12':g='N*12':b='N*12'"" -pix_fmt yuv420p", relativePath)
    End Sub

    Private Shared Sub FFmpeg(ByVal input As String, ByVal relativePath As String)
        Dim file As String = Path.Combine(BaseFolder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using p As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y " & input & " """ & file & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>The frame of a grey clip that a layer holds, from its centre pixel.</summary>
    Private Shared Function FrameOf(ByVal layer As AnimatedLayer) As Integer
        Using picture As Bitmap = layer.ToBitmap()
            Return CInt(picture.GetPixel(picture.Width \ 2, picture.Height \ 2).G / 12.0)
        End Using
    End Function

    ''' <summary>
    ''' The frames seen, repeats dropped, only rise, except where the clip starts again from its
    ''' end (at least once), and cover most of the clip.
    ''' </summary>
    Private Shared Sub AssertPlaysInOrderAndLoops(ByVal frames As List(Of Integer))
        Dim steps As New List(Of Integer)
        For Each frame As Integer In frames
            If steps.Count = 0 OrElse steps(steps.Count - 1) <> frame Then steps.Add(frame)
        Next
        Dim text As String = String.Join(",", steps)
        Dim loops As Integer = 0
        For i As Integer = 1 To steps.Count - 1
            If steps(i) < steps(i - 1) Then
                Assert.True(steps(i - 1) >= 15 AndAlso steps(i) <= 4, text)
                loops += 1
            End If
        Next
        Assert.True(loops >= 1, text)
        Assert.True(steps.Distinct().Count() >= 12, text)
    End Sub

    ''' <summary>The video slot UpdateDisplayFrame draws (DrawnFrameSlot 0 draws slot 2, 1 slot 0, 2 slot 1).</summary>
    Private Shared Function DrawnSlot(ByVal form As MainForm) As AnimatedLayer
        Dim slots As AnimatedLayer() = CType(GetField(form, "VideoFrameSlots"), AnimatedLayer())
        Return slots((CInt(GetField(form, "DrawnFrameSlot")) + 2) Mod 3)
    End Function

End Class
