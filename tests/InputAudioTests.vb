Imports System.Windows.Forms
Imports SharpDX.DirectInput

''' <summary>
''' The input job on the running program's InputTimer (keys as they pass the window's message loop,
''' a [JoyCodes]-mapped controller) and the audio job on its AudioEngine timer, through the
''' OutputDevice stand-in.
''' </summary>
<Collection("MainForm")>
Public Class InputAudioTests
    ''' <summary>
    ''' These are the Win32 key message numbers; wParam carries the virtual-key code, which is what
    ''' a Keys value is.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101

    ''' <summary>A key message as the window's message loop passes it on.</summary>
    Private Shared Sub SendKey(ByVal form As MainForm, ByVal msg As Integer, ByVal key As Keys)
        ' Application.FilterMessage runs the message through the registered message filters
        ' without queuing it, so the program sees the key the way its message loop would pass it
        ' on.
        Dim m As Message = Message.Create(form.Handle, msg, New IntPtr(CInt(key)), IntPtr.Zero)
        Application.FilterMessage(m)
    End Sub

    ''' <summary>Holds the key down until the program has acted on it, then lets it go.</summary>
    Private Shared Sub Press(ByVal form As MainForm, ByVal key As Keys, ByVal acted As Func(Of Boolean))
        SendKey(form, WM_KEYDOWN, key)
        ' If the program has not acted within 3000 ms the assert fails before the key up is sent.
        Assert.True(PumpUntil(acted, 3000))
        SendKey(form, WM_KEYUP, key)
    End Sub

    <Fact>
    Public Sub KeysChangeBrightnessAndRotationAndADirectionClicksOncePerPress()
        ' Controllers left attached by other tests are removed, so only this pad is seen; the same
        ' is done after the run.
        DirectInput.DetachAll()
        Dim pad As New JoystickState()
        DirectInput.Attach(pad)
        ' Left is mapped to button 3 of the pad, and the select sound is written so there is a
        ' channel whose starts count the clicks.
        WriteBaseFolder(VisualPinballOnly & "[JoyCodes]" & vbLf & "Left=3" & vbLf)
        WriteFile("Media/Navigation Sounds/select.wav", "x")
        Run(Sub(form)
                ' The first input ticks start watching the keys.
                PumpUntil(Function() False, 500)
                ' One VolumeDown press lowers GlobalAlpha from 255 to 245 and VolumeUp restores
                ' 255, a step of 10 each way.
                Press(form, Keys.VolumeDown, Function() form.Device.GlobalAlpha <> 255)
                Assert.Equal(245, form.Device.GlobalAlpha)
                Press(form, Keys.VolumeUp, Function() form.Device.GlobalAlpha <> 245)
                Assert.Equal(255, form.Device.GlobalAlpha)
                ' Each R press is expected to step the rotation 0 → 90 → 270 → 0, and ConfigReader
                ' must hold each new value as [Display] Rotate straight after the press.
                For Each expected As Integer In {90, 270, 0}
                    ' The wait ends on a change from the value read before the press, not on a
                    ' fixed value.
                    Dim before As Integer = AppArgs.Rotation
                    Press(form, Keys.R, Function() AppArgs.Rotation <> before)
                    Assert.Equal(expected, AppArgs.Rotation)
                    Assert.Equal(expected, form.ConfigReader.ReadInt("Display", "Rotate", -1))
                Next

                ' The mapped button held over many fast ticks clicks once; after a pause, again.
                form.InputTimer.Interval = 20
                ' GetField reads the private channel number of the select sound; its start count
                ' is the number of clicks.
                Dim click As Integer = CType(GetField(form, "SelectChannel"), Integer)
                pad.Buttons(3) = True
                ' At a 20 ms interval, 500 ms is about 25 ticks with the button held, yet only one
                ' start is allowed.
                PumpUntil(Function() False, 500)
                Assert.Equal(1, OutputDevice.ChannelStarts(click))
                pad.Buttons(3) = False
                ' A 400 ms release ends the hold, so pressing again must give a second start
                ' within a second.
                PumpUntil(Function() False, 400)
                pad.Buttons(3) = True
                Assert.True(PumpUntil(Function() OutputDevice.ChannelStarts(click) = 2, 1000))
                pad.Buttons(3) = False
            End Sub)
        DirectInput.DetachAll()
        ' Once the window has closed, the saved settings file must hold the last rotation, 0, with
        ' the key in lower case directly under [Display].
        Dim settings As String = IO.File.ReadAllText(New ConfigStore().FilePath)
        Assert.Contains("[Display]" & vbCrLf & "rotate=0", settings)
    End Sub

    <Fact>
    Public Sub NavigationSoundsLoadThePlaylistAdvancesAndTheMusicFades()
        WriteBaseFolder(VisualPinballOnly & "[Audio]" & vbLf & "StreamVolume=50" & vbLf & "SampleVolume=70" & vbLf)
        ' The order matches the channels array below, so index i pairs each sound file with its
        ' channel field.
        Dim sounds As String() = {"select.wav", "lflipper.mp3", "rflipper.ogg", "launch.wav", "Login.wav"}
        For Each sound As String In sounds
            WriteFile("Media/Navigation Sounds/" & sound, "x")
        Next
        For Each music As String In {"intro", "one", "two"}
            WriteFile("Media/Music/" & music & ".mp3", "x")
        Next
        Run(Sub(form)
                ' Volumes of 50 and 70 from [Audio] are expected in the device config multiplied
                ' by 100: 5000 and 7000.
                Assert.Equal(5000, OutputDevice.GetConfig(OutputDevice.OutputChannel.StreamVolume))
                Assert.Equal(7000, OutputDevice.GetConfig(OutputDevice.OutputChannel.SampleVolume))
                Dim channels As String() = {"SelectChannel", "LeftFlipperChannel", "RightFlipperChannel", "LaunchChannel", "LoginChannel"}
                For i As Integer = 0 To 4
                    Assert.EndsWith("\Navigation Sounds\" & sounds(i), OutputDevice.ChannelFile(CType(GetField(form, channels(i)), Integer)))
                Next

                ' Nothing in the program fills the playlist; entries are put in as "file||tag".
                form.AudioEngine.Interval = 10
                Dim playlist As ArrayList = CType(GetField(form, "Playlist"), ArrayList)
                For Each entry As String In {"intro||startup", "one||", "two||"}
                    ' Replace turns "intro||startup" into "intro.mp3||startup", so each entry is a
                    ' full path with its tag kept after the separator.
                    playlist.Add(Path.Combine(BaseFolder, "Media", "Music", Replace(entry, "||", ".mp3||")))
                Next
                Dim played As New List(Of String)
                Dim stream As Integer
                ' The stream is read four times; from the second round on, the test ends the
                ' playing stream so the engine has to start another.
                For i As Integer = 1 To 4
                    ' Ending the previous round's stream stands for the track finishing on its
                    ' own.
                    If i > 1 Then OutputDevice.EndChannel(stream)
                    Assert.True(PumpUntil(Function()
                                              stream = CType(GetField(form, "CurrentStream"), Integer)
                                              Return OutputDevice.ChannelState(stream) = OutputDevice.DeviceKind.Playing
                                          End Function, 3000))
                    played.Add(Path.GetFileNameWithoutExtension(OutputDevice.ChannelFile(stream)))
                Next
                ' The tagged intro is expected to play first and then drop out of the rotation,
                ' leaving two entries; the other two alternate, so no track plays twice in a row.
                Assert.Equal("intro", played(0))
                Assert.DoesNotContain("intro", played.Skip(1))
                Assert.NotEqual(played(1), played(2))
                Assert.NotEqual(played(2), played(3))
                Assert.Equal(2, playlist.Count)

                ' A fade in reaches its target; a fade out reaches 0 and pauses the music, which the
                ' playlist then keeps; the next fade in resumes it.
                SetField(form, "MusicChannel", stream)
                ' MusicChannel was set to the stream just before, and TargetVolume 100 starts a
                ' fade in that must reach a music volume of 100.
                SetField(form, "TargetVolume", 100)
                Assert.True(PumpUntil(Function() OutputDevice.GetVolume(OutputDevice.OutputChannel.Music) = 100, 3000))
                SetField(form, "FadingOut", True)
                Assert.True(PumpUntil(Function() OutputDevice.ChannelState(stream) = OutputDevice.DeviceKind.Paused, 3000))
                Assert.Equal(0, OutputDevice.GetVolume(OutputDevice.OutputChannel.Music))
                ' The 100 ms of ticks give the engine a chance to replace the paused stream; an
                ' unchanged CurrentStream shows that it keeps it.
                PumpUntil(Function() False, 100)
                Assert.Equal(stream, CType(GetField(form, "CurrentStream"), Integer))
                SetField(form, "FadingOut", False)
                Assert.True(PumpUntil(Function() OutputDevice.ChannelState(stream) = OutputDevice.DeviceKind.Playing, 3000))
            End Sub)
    End Sub
End Class
