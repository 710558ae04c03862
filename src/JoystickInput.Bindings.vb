' Turns DirectInput game controller state into a 304-slot pressed-button array with key-repeat
' timing. AcquireDevices opens every attached controller into Devices and has to run first.
' UpdateButtons then polls them, maps hat directions to codes 300 to 303 and stick deflections to
' codes 200 to 203 alongside plain button indexes, and publishes PressedButtons and
' LatchedButtons, which IsPressed and AnyPressed read. HasAnyInput polls for activity without
' touching those arrays or the repeat timers, and LoadBindings fills ButtonMap from the JoyCodes
' section of the configuration.
Imports SharpDX.DirectInput

Partial Public Class JoystickInput

#Region "Vars"
    ''' <summary>
    ''' Recreated on each AcquireDevices call; every Joystick in Devices is built from it.
    ''' </summary>
    Private input As DirectInput
#End Region

#Region "Functions"

    ''' <summary>
    ''' An index outside PressedButtons returns False instead of throwing.
    ''' </summary>
    Public Function IsPressed(ByVal index As Integer) As Boolean
        If AppPaths.ControllerInputSuspended = True And AppPaths.ControllerInputAllowed = False Then Return False
        If PressedButtons Is Nothing = True Then Return False
        If (index < 0) Or (index > StringHelper.HighestIndex(PressedButtons)) Then Return False
        If PressedButtons(index) = True Then
            Return True
        End If
        Return False
    End Function

    Public Function AnyPressed() As Boolean
        ' Does not check the suspension flags that IsPressed checks. After an UpdateButtons call
        ' where no device responded, PressedButtons is empty and this returns False.
        For Each pressed In PressedButtons
            If pressed = True Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' By UpdateButtons' numbering, a field can hold a plain button index, 200 to 203 for the stick
    ''' left, right, up and down, or 300 to 303 for the hat in the same order.
    ''' </summary>
    Public Structure JoyCodeMap
        Dim Left As Integer
        Dim Right As Integer
        Dim PageLeft As Integer
        Dim PageRight As Integer
        Dim Quit As Integer
        Dim [Select] As Integer
        Dim Launch As Integer
        Dim Rotate As Integer
        Dim ExitEmulator As Integer
        Dim InGame As Integer
        Dim Instructions As Integer
        Dim Credit As Integer
        Dim Plunger As Integer
    End Structure


    Public Sub LoadBindings()
        ButtonMap.Left = 0
        ButtonMap.Right = 1
        ButtonMap.PageLeft = 4
        ButtonMap.PageRight = 5
        ButtonMap.[Select] = 2
        ButtonMap.Rotate = 17
        ButtonMap.Launch = 10
        ButtonMap.Quit = 4
        ButtonMap.ExitEmulator = 6
        ButtonMap.InGame = 1
        ButtonMap.Instructions = 11
        ButtonMap.Credit = 15
        ButtonMap.Plunger = 0

        ' Each read passes 60 as the fallback for its JoyCodes entry.
        ButtonMap.Left = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Left", 60)
        ButtonMap.Right = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Right", 60)
        ButtonMap.PageLeft = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "PageLeft", 60)
        ButtonMap.PageRight = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "PageRight", 60)
        ButtonMap.[Select] = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Select", 60)
        ButtonMap.Launch = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Launch", 60)
        ButtonMap.Quit = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Quit", 60)
        ButtonMap.Rotate = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Rotate", 60)
        ButtonMap.ExitEmulator = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "ExitEmulator", 60)
        ButtonMap.InGame = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "InGame", 60)
        ButtonMap.Instructions = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Instructions", 60)
        ButtonMap.Credit = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Credit", 60)
        ButtonMap.Plunger = AppConstants.MainForm.ConfigReader.GetInt("JoyCodes", "Plunger", 60)
    End Sub

    ''' <summary>
    ''' Polls each device and returns True on the first held button or on a stick axis beyond ±500,
    ''' which is half the ±1000 range AcquireDevices sets. Hat switches are not checked,
    ''' PressedButtons and the repeat timers are left untouched, and any exception yields False.
    ''' </summary>
    Public Function HasAnyInput() As Boolean
        Try
            For deviceIndex = 0 To StringHelper.HighestIndex(Devices)
                If PollDevice(deviceIndex, False) Then
                    RawButtons = CurrentState.Buttons
                    For buttonIndex = 0 To StringHelper.HighestIndex(RawButtons)
                        If RawButtons(buttonIndex) = True Then
                            Return True
                        End If
                    Next

                    If CurrentState.X < -500 Then
                        Return True
                    End If

                    If CurrentState.Y < -500 Then
                        Return True
                    End If

                    If CurrentState.X > 500 Then
                        Return True
                    End If

                    If CurrentState.Y > 500 Then
                        Return True
                    End If
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only the first input found is reported, checked in the order buttons, hat, stick, and once
    ''' something is found the remaining devices are not polled. PressedButtons is emptied on each call, so
    ''' a press appears only on calls that fire; between fires IsPressed returns False.
    ''' </summary>
    Public Sub UpdateButtons()
        ' These static locals keep the repeat state across calls: lastRepeat normally holds the
        ' TickCount when the current hold began, lastFire holds the TickCount of the last fire,
        ' and repeating records whether a fire has happened during this hold.
        Static lastRepeat As Integer
        Static lastFire As Integer
        Static repeating As Boolean

        If HasDevices = False Then Exit Sub

        Dim found As Boolean = False
        PressedButtons = New Boolean(-1) {}
        ' LatchedButtons is cleared on every call and receives the same presses as PressedButtons
        ' when a fire happens.
        ReDim LatchedButtons(303)
        For deviceIndex = 0 To StringHelper.HighestIndex(Devices)
            If PollDevice(deviceIndex, False) = True Then
                RawButtons = CurrentState.Buttons
                ' PressedButtons is sized only when a device responds; with no working device it stays
                ' empty.
                ReDim PressedButtons(303)
                ' Any held real button ends the scan, and the device's own Buttons array is later
                ' copied by index into PressedButtons.
                For Each pressed As Boolean In RawButtons
                    If pressed = True Then
                        InputState.ControllerInputSeen = True
                        found = True
                        Exit For
                    End If
                Next

                If found = True Then Exit For
                ' From here RawButtons holds only the synthetic codes, so real buttons are
                ' never mixed with them.
                RawButtons = New Boolean(303) {}

                ' Hat directions are tested on each hat in the order up, down, left, right; values
                ' of -1 or less are skipped.
                If CurrentState.PointOfViewControllers IsNot Nothing Then
                    For povIndex = 0 To StringHelper.HighestIndex(CurrentState.PointOfViewControllers)
                        Dim pov As Integer = CurrentState.PointOfViewControllers(povIndex)
                        If pov > -1 Then
                            If IsPovUp(pov) = True Then
                                RawButtons(302) = True
                                InputState.ControllerInputSeen = True
                                found = True
                                Exit For
                            End If

                            If IsPovDown(pov) Then
                                RawButtons(303) = True
                                InputState.ControllerInputSeen = True
                                found = True
                                Exit For
                            End If

                            If IsPovLeft(pov) = True Then
                                RawButtons(300) = True
                                InputState.ControllerInputSeen = True
                                found = True
                                Exit For
                            End If

                            If IsPovRight(pov) = True Then
                                RawButtons(301) = True
                                InputState.ControllerInputSeen = True
                                found = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                If found = True Then Exit For
                ' Stick axes are checked vertical first, so a diagonal past both thresholds
                ' reports only up (202) or down (203); for example, X = 800 and Y = -700 sets only
                ' 202.
                If CurrentState.Y < -500 Then
                    RawButtons(202) = True
                    InputState.ControllerInputSeen = True
                    found = True
                    Exit For
                End If

                If CurrentState.Y > 500 Then
                    RawButtons(203) = True
                    InputState.ControllerInputSeen = True
                    found = True
                    Exit For
                End If

                If CurrentState.X < -500 Then
                    RawButtons(200) = True
                    InputState.ControllerInputSeen = True
                    found = True
                    Exit For
                End If

                If CurrentState.X > 500 Then
                    RawButtons(201) = True
                    InputState.ControllerInputSeen = True
                    found = True
                    Exit For
                End If
            End If
        Next

        ' Releasing everything resets lastRepeat but not lastFire, so a quick new press still
        ' waits out JoystickRepeatInterval.
        If found = False Then
            lastRepeat = 0
            repeating = False
        End If

        ' TickCount wraps to a negative value after about 24.9 days. A stamp later than now is
        ' reset to 0 so the next comparison fires instead of stalling.
        If System.Environment.TickCount < lastRepeat Then lastRepeat = 0
        If System.Environment.TickCount < lastFire Then lastFire = 0
        If found = True And (lastRepeat = 0 Or (System.Environment.TickCount - lastRepeat) > AppConstants.MainForm.JoystickRepeatDelay) Then
            ' While input is held, lastRepeat stays at the first-press time, so once JoystickRepeatDelay has
            ' passed only JoystickRepeatInterval paces repeats. With AppPaths.FullDelayEveryRepeat set, lastRepeat is restamped
            ' on every pass, so the JoystickRepeatDelay wait applies each time.
            If (repeating = False) Or (lastRepeat = 0) Or (AppPaths.FullDelayEveryRepeat = True) Then lastRepeat = System.Environment.TickCount

            ' Example with JoystickRepeatDelay 400 and JoystickRepeatInterval 100, starting with
            ' both stamps at 0 and holding from 1000: at 1000 it fires, and at 1050 it waits for
            ' the delay. At 1401 it passes the delay and fires since 401 > 100, at 1450 it waits
            ' because only 49 have passed, and at 1502 it fires again.
            If lastFire = 0 Or (System.Environment.TickCount - lastFire) > AppConstants.MainForm.JoystickRepeatInterval Then
                lastFire = System.Environment.TickCount
                repeating = True
                For buttonIndex = 0 To StringHelper.HighestIndex(RawButtons)
                    If RawButtons(buttonIndex) Then
                        PressedButtons(buttonIndex) = True
                        LatchedButtons(buttonIndex) = PressedButtons(buttonIndex)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops every existing device, then opens each game controller found. A controller that fails
    ''' setup is removed from the array, so indexes stay contiguous. Returns False only if
    ''' enumeration itself fails; HasDevices is True once at least one device has been opened.
    ''' </summary>
    Public Function AcquireDevices() As Boolean
        ' HasDevices is cleared first, so a failure before any controller opens leaves it False.
        HasDevices = False
        Try
            For deviceIndex = 0 To StringHelper.HighestIndex(Devices)
                Try
                    Devices(deviceIndex).Unacquire()
                Catch
                End Try

                Try
                    Devices(deviceIndex).Dispose()
                    Devices(deviceIndex) = Nothing
                Catch
                End Try
            Next

            ReDim Devices(-1)
            Dim lastIndex As Integer = -1
            ' input is disposed and recreated so that enumeration starts from a fresh DirectInput
            ' object.
            If input IsNot Nothing Then input.Dispose()
            input = New DirectInput

            For Each instance As DeviceInstance In input.GetDevices(DeviceClass.GameControl, DeviceEnumerationFlags.AllDevices)
                Try
                    lastIndex += 1
                    ReDim Preserve Devices(lastIndex)
                    Devices(lastIndex) = Nothing
                    Devices(lastIndex) = New Joystick(input, instance.InstanceGuid)
                    ' NonExclusive combined with Background lets the controller be read while the
                    ' window lacks focus and be shared with other programs.
                    Devices(lastIndex).SetCooperativeLevel(AppConstants.MainForm.Handle, CooperativeLevel.NonExclusive Or CooperativeLevel.Background)
                    Devices(lastIndex).Acquire()
                    ' The ±1000 axis range is what gives the ±500 thresholds in UpdateButtons and
                    ' HasAnyInput their half-travel meaning.
                    Devices(lastIndex).Properties.Range = New InputRange(-1000, 1000)
                    HasDevices = True
                Catch
                    Try
                        Devices(lastIndex).Dispose()
                    Catch
                    End Try
                    ' Shrinking drops the failed slot so the next controller reuses it; from index
                    ' 0 the array becomes empty through ReDim Devices(-1).
                    If lastIndex > 0 Then
                        lastIndex -= 1
                        ReDim Preserve Devices(lastIndex)
                    Else
                        lastIndex -= 1
                        ReDim Devices(lastIndex)
                    End If
                End Try
            Next

            For deviceIndex = 0 To StringHelper.HighestIndex(Devices)
                ' Each remaining device is polled once, with True as the second argument, before
                ' returning.
                PollDevice(deviceIndex, True)
            Next

            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
