Imports SharpDX.DirectInput

<Collection("MainForm")>
Public Class JoystickInputTests
    <Fact>
    Public Sub AttachedControllerIsMappedAndHeldInputRepeats()
        ' Detaching first leaves the state attached here as the only controller.
        DirectInput.DetachAll()
        Dim state As New JoystickState()
        DirectInput.Attach(state)
        ' Left=300 is a hat code rather than a button, and Select=3 is button 3; Quit is not
        ' given, so the 60 checked below is its default.
        WriteBaseFolder("[JoyCodes]" & vbLf & "Left=300" & vbLf & "Right=201" & vbLf & "Select=3" & vbLf & "Launch=202" & vbLf)
        Run(Sub(form)
            ' A 300 ms delay and a 100 ms interval keep the sleeps clear of both limits: 400 ms
            ' passes the delay, and 150 ms passes the interval.
            form.JoystickRepeatDelay = 300
            form.JoystickRepeatInterval = 100
            Dim joystick As New JoystickInput()
            joystick.LoadButtonMappings()
            Assert.Equal(300, joystick.ButtonMap.Left)
            Assert.Equal(60, joystick.ButtonMap.Quit)
            Assert.True(joystick.InitializeDevices())

            ' Hat values are in hundredths of a degree, so 27000 is pushed left, which must read
            ' as code 300, the Left mapping.
            state.PointOfViewControllers(0) = 27000
            joystick.PollInput()
            Assert.True(joystick.IsButtonPressed(joystick.ButtonMap.Left))
            Assert.True(InputState.ControllerInputSeen)

            ' Held: not again before the repeat delay, then again once it has passed.
            joystick.PollInput()
            ' The second poll comes at once, well inside 300 ms, so the held direction reports
            ' nothing.
            Assert.False(joystick.IsButtonPressed(joystick.ButtonMap.Left))
            Threading.Thread.Sleep(400)
            joystick.PollInput()
            Assert.True(joystick.IsButtonPressed(joystick.ButtonMap.Left))

            ' Released, then the stick and a button, each accepted at once.
            state.PointOfViewControllers(0) = -1
            ' -1 is the centred hat, so after this poll nothing is pressed.
            joystick.PollInput()
            Assert.False(joystick.AnyPressed())
            Threading.Thread.Sleep(150)
            ' The hat pushed straight up reports 0.
            state.PointOfViewControllers(0) = 0
            ' After a 150 ms pause, up is accepted at once as code 302.
            joystick.PollInput()
            Assert.True(joystick.IsButtonPressed(302))
            state.PointOfViewControllers(0) = -1
            joystick.PollInput()
            Threading.Thread.Sleep(150)
            ' X at 900 must read as the Right mapping, 201.
            state.X = 900
            joystick.PollInput()
            Assert.True(joystick.IsButtonPressed(joystick.ButtonMap.Right))
            state.X = 0
            state.Buttons(3) = True
            Threading.Thread.Sleep(150)
            ' UpdateButtons refreshes the held state that IsPressed reads: button 3 is down, and
            ' Right is up since X went back to 0.
            joystick.UpdateButtons()
            Assert.True(joystick.IsPressed(joystick.ButtonMap.Select))
            Assert.False(joystick.IsPressed(joystick.ButtonMap.Right))
            Assert.True(joystick.AnyInputDetected())
            End Sub)
        DirectInput.DetachAll()
    End Sub

    <Fact>
    Public Sub NoControllerReportsNothing()
        DirectInput.DetachAll()
        ' An empty settings file gives no mappings, and InitializeDevices still succeeds with no
        ' controller attached.
        WriteBaseFolder("")
        Run(Sub(form)
            Dim joystick As New JoystickInput()
            joystick.LoadButtonMappings()
            Assert.True(joystick.InitializeDevices())
            joystick.PollInput()
            Assert.False(joystick.IsButtonPressed(joystick.ButtonMap.Left))
            Assert.False(joystick.AnyInputDetected())
            Assert.False(joystick.HasAnyInput())
            End Sub)
    End Sub
End Class
