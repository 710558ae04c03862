' Reads DirectInput game controllers through SharpDX and turns their buttons, POV hats and X/Y
' axes into flags indexed by button number. InitializeDevices enumerates and acquires the
' game-control devices. Each PollInput call polls them in order through PollDevice into the shared
' CurrentState and maps the first input found into RawButtons. Once the repeat-delay and
' repeat-interval gates pass, it copies that input into PressedButtons and LatchedButtons.
' IsButtonPressed and AnyButtonPressed answer from PressedButtons, and LoadButtonMappings fills
' ButtonMap from the JoyCodes configuration section.
Imports SharpDX.DirectInput

Partial Public Class JoystickInput

    ''' <summary>
    ''' Holds one button number per action, filled by LoadButtonMappings.
    ''' </summary>
    Public Structure JoystickButtonMap

        ''' <summary>
        ''' JoyCode Left
        ''' </summary>
        Public Left As Integer

        ''' <summary>
        ''' JoyCode Right
        ''' </summary>
        Public Right As Integer

        ''' <summary>
        ''' JoyCode PageLeft
        ''' </summary>
        Public PageLeft As Integer

        ''' <summary>
        ''' JoyCode PageRight
        ''' </summary>
        Public PageRight As Integer

        ''' <summary>
        ''' JoyCode Quit
        ''' </summary>
        Public Quit As Integer

        ''' <summary>
        ''' JoyCode Select
        ''' </summary>
        Public [Select] As Integer

        ''' <summary>
        ''' JoyCode Launch
        ''' </summary>
        Public Launch As Integer

        ''' <summary>
        ''' JoyCode Rotate
        ''' </summary>
        Public Rotate As Integer

        ''' <summary>
        ''' JoyCode ExitEmulator
        ''' </summary>
        Public ExitEmulator As Integer

        ''' <summary>
        ''' JoyCode InGame
        ''' </summary>
        Public InGame As Integer

        ''' <summary>
        ''' JoyCode Instructions
        ''' </summary>
        Public Instructions As Integer

        ''' <summary>
        ''' JoyCode Coin1/Credit
        ''' </summary>
        Public Credit As Integer

        ''' <summary>
        ''' JoyCode Plunger/Plunge
        ''' </summary>
        Public Plunger As Integer
    End Structure

    Public ButtonMap As JoystickInput.JoystickButtonMap

    ''' <summary>
    ''' 304 flags, indices 0 to 303, reallocated as all False on every PollInput call and set
    ''' alongside PressedButtons. Unlike PressedButtons, it keeps this size even when no device
    ''' could be polled.
    ''' </summary>
    Public Shared LatchedButtons(303) As Boolean
    ''' <summary>
    ''' Empty until a device polls successfully in PollInput, then 304 flags that are set only when
    ''' the repeat gates let the current input through.
    ''' </summary>
    Public Shared PressedButtons(-1) As Boolean
    ''' <summary>
    ''' True only after InitializeDevices has acquired at least one device; PollInput returns at
    ''' once otherwise.
    ''' </summary>
    Private HasDevices As Boolean = False

    ''' <summary>
    ''' Use this when you need to know the outcome of several buttons.
    ''' (Get Pressed Buttons Combination Outcome)
    ''' </summary>
    Public Shared RawButtons() As Boolean

    Public Shared IsEnabled As Boolean

    ''' <summary>
    ''' DirectInput - Joystick and gamepad input device.
    ''' </summary>
    Public Devices() As Joystick = New Joystick(-1) {}

    ''' <summary>
    ''' DirectInput - Joystick and gamepad input device state.
    ''' </summary>
    Public Shared CurrentState As New JoystickState

    Public ActiveDevice As Integer = -1

    Public Shared LastDevice As Integer = -1

    ''' <summary>
    ''' Environment.TickCount at the start of the current held input, or 0 when none is held; the
    ''' repeat-delay gate measures from it.
    ''' </summary>
    Private RepeatStartTicks As Integer

    ''' <summary>
    ''' TickCount of the last input that passed both gates. Unlike RepeatStartTicks it is not reset
    ''' when input stops, so the interval gate also spaces out separate presses.
    ''' </summary>
    Private LastPressTicks As Integer

    ''' <summary>
    ''' True from the first input that passes the gates until a poll finds no input. While it is
    ''' True, RepeatStartTicks is kept unless AppPaths.FullDelayEveryRepeat is set.
    ''' </summary>
    Private RepeatActive As Boolean


    ''' <summary>
    ''' Returns False while controller input is suspended and not allowed, and for an index outside
    ''' PressedButtons. That includes every index while PressedButtons is empty, which happens when
    ''' the last PollInput polled no device.
    ''' </summary>
    Public Function IsButtonPressed(ByVal button As Integer) As Boolean
        If (AppPaths.ControllerInputSuspended And Not AppPaths.ControllerInputAllowed) Then
            Return False
        End If

        If PressedButtons Is Nothing Then
            Return False
        ElseIf button < 0 Or button > UBound(PressedButtons) Then
            Return False
        End If

        If PressedButtons(button) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Scans PressedButtons as the last PollInput left it, so an empty array, or a poll blocked by
    ''' the repeat gates, gives False.
    ''' </summary>
    Public Function AnyButtonPressed() As Boolean
        For Each buttonPressed As Boolean In PressedButtons
            If buttonPressed Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reset all key-codes to factory defauls.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadButtonMappings()
        ButtonMap.Left = 0 'Left
        ButtonMap.Right = 1 'Right
        ButtonMap.PageLeft = 4 'PageLeft
        ButtonMap.PageRight = 5 'PageRight
        ButtonMap.[Select] = 2 'Select
        ButtonMap.Launch = 17 'Launch
        ButtonMap.Quit = 10 'Quit
        ButtonMap.Rotate = 4 'Rotate
        ButtonMap.ExitEmulator = 6 'ExitEmulator
        ButtonMap.InGame = 1 'InGame
        ButtonMap.Instructions = 11 'Instructions
        ButtonMap.Credit = 15 'Credit
        ButtonMap.Plunger = 16 'Plunger

        ' Each number is read from the JoyCodes section through ConfigReader.ReadInt; a missing,
        ' non-numeric or non-integer entry gives 60.
        ButtonMap.Left = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Left", 60)
        ButtonMap.Right = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Right", 60)
        ButtonMap.PageLeft = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "PageLeft", 60)
        ButtonMap.PageRight = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "PageRight", 60)
        ButtonMap.[Select] = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Select", 60)
        ButtonMap.Launch = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Launch", 60)
        ButtonMap.Quit = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Quit", 60)
        ButtonMap.Rotate = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Rotate", 60)
        ButtonMap.ExitEmulator = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "ExitEmulator", 60)
        ButtonMap.InGame = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "InGame", 60)
        ButtonMap.Instructions = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Instructions", 60)
        ButtonMap.Credit = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Credit", 60)
        ButtonMap.Plunger = AppConstants.MainForm.ConfigReader.ReadInt("JoyCodes", "Plunger", 60)
    End Sub

    ''' <summary>
    ''' Polls every device without the repeat gates or POV hats. It returns True for the first
    ''' pressed button, or for an X or Y axis beyond ±500 of the -1000 to 1000 range. Any exception
    ''' ends the scan with False, and the shared CurrentState and RawButtons are overwritten as a
    ''' side effect.
    ''' </summary>
    Public Function AnyInputDetected() As Boolean
        Try
            For deviceIndex As Integer = 0 To UBound(Devices)
                If PollDevice(deviceIndex, False) = True Then
                    RawButtons = CurrentState.Buttons

                    For buttonIndex As Integer = 0 To UBound(RawButtons)
                        If RawButtons(buttonIndex) Then
                            Return True
                        End If
                    Next

                    If CurrentState.X < -500 Then Return True
                    If CurrentState.Y < -500 Then Return True
                    If CurrentState.X > 500 Then Return True
                    If CurrentState.Y > 500 Then Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Rebuilds PressedButtons and LatchedButtons on each call, and the first input found wins.
    ''' Within a device, raw buttons come first, then the first hat pointing in one of four
    ''' directions, then the Y axis before X. Once input is found, later devices are not polled.
    ''' </summary>
    Public Sub PollInput()
        If Not HasDevices Then
            Exit Sub
        End If

        Dim inputFound As Boolean = False
        ReDim PressedButtons(-1)

        ReDim LatchedButtons(303)

        Dim deviceIndex As Integer
        Dim povIndex As Integer
        Dim item As Integer

        For deviceIndex = 0 To UBound(Devices)
            If PollDevice(deviceIndex, False) = True Then
                RawButtons = CurrentState.Buttons

                ' Reallocating here clears flags left by a previously polled device.
                ReDim PressedButtons(303)

                For Each flag As Boolean In RawButtons
                    If flag = True Then
                        InputState.ControllerInputSeen = True
                        inputFound = True
                        Exit For
                    End If
                Next

                If inputFound = True Then
                    Exit For
                End If

                ' The device's button array is swapped for a blank 304-slot array. Hat directions
                ' go to slots 300 to 303 and axis directions to 200 to 203, and a later device
                ' replaces this array again.
                ReDim RawButtons(303)

                If CurrentState.PointOfViewControllers IsNot Nothing Then
                    For povIndex = 0 To UBound(CurrentState.PointOfViewControllers)
                        item = CurrentState.PointOfViewControllers(povIndex)

                        ' DirectInput reports a hat in hundredths of a degree clockwise from up
                        ' and -1 when centered, so negative values are skipped.
                        If item >= 0 Then
                            If IsPovUp(item) Then
                                RawButtons(302) = True
                                InputState.ControllerInputSeen = True
                                inputFound = True
                                Exit For
                            ElseIf IsPovDown(item) Then
                                RawButtons(303) = True
                                InputState.ControllerInputSeen = True
                                inputFound = True
                                Exit For
                            ElseIf IsPovLeft(item) Then
                                RawButtons(300) = True
                                InputState.ControllerInputSeen = True
                                inputFound = True
                                Exit For
                            ElseIf IsPovRight(item) Then
                                RawButtons(301) = True
                                InputState.ControllerInputSeen = True
                                inputFound = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                If inputFound Then
                    Exit For
                End If

                ' Acquisition sets the range to -1000 to 1000, so ±500 is half deflection. Only
                ' one axis direction is set, with up and down checked before left and right.
                If CurrentState.Y < -500 Then
                    RawButtons(202) = True
                    InputState.ControllerInputSeen = True
                    inputFound = True
                    Exit For
                ElseIf CurrentState.Y > 500 Then
                    RawButtons(203) = True
                    InputState.ControllerInputSeen = True
                    inputFound = True
                    Exit For
                ElseIf CurrentState.X < -500 Then
                    RawButtons(200) = True
                    InputState.ControllerInputSeen = True
                    inputFound = True
                    Exit For
                ElseIf CurrentState.X > 500 Then
                    RawButtons(201) = True
                    InputState.ControllerInputSeen = True
                    inputFound = True
                    Exit For
                End If
            End If
        Next

        ' With no input, the delay gate is reset so the next press passes at once.
        If inputFound = False Then
            RepeatStartTicks = 0
            RepeatActive = False
        End If

        ' Environment.TickCount wraps to a negative value after about 24.9 days. Restarting the
        ' timers keeps the elapsed-time subtractions from staying negative or overflowing.
        If Environment.TickCount < RepeatStartTicks Then
            RepeatStartTicks = 0
        End If
        If Environment.TickCount < LastPressTicks Then LastPressTicks = 0

        ' Input passes on the first poll of a press, and after that only once more than
        ' MainForm.JoystickRepeatDelay milliseconds have passed since RepeatStartTicks.
        If inputFound And (RepeatStartTicks = 0 Or Environment.TickCount - RepeatStartTicks > AppConstants.MainForm.JoystickRepeatDelay) Then
            ' Example with a repeat delay of 300 and an interval of 100, the previous accepted
            ' press being long past: a press at tick 1000 passes and sets both timers, and at 1200
            ' the delay gate blocks. At 1301 it passes, and RepeatStartTicks stays 1000 because
            ' RepeatActive is set. At 1350 the delay gate passes, but 1350 - 1301 is not over 100,
            ' so nothing is reported.
            If Not RepeatActive Or RepeatStartTicks = 0 Or AppPaths.FullDelayEveryRepeat Then
                RepeatStartTicks = Environment.TickCount
            End If

            ' A second gate requires more than MainForm.JoystickRepeatInterval milliseconds since the last accepted
            ' press.
            If LastPressTicks = 0 Or Environment.TickCount - LastPressTicks > AppConstants.MainForm.JoystickRepeatInterval Then
                LastPressTicks = Environment.TickCount

                RepeatActive = True

                ' Only True flags are copied; all others stay False from the reallocation at the
                ' top.
                For item = 0 To UBound(RawButtons)
                    If RawButtons(item) Then
                        PressedButtons(item) = True
                        LatchedButtons(item) = PressedButtons(item)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases and forgets any existing devices, then creates a new DirectInput instance and opens
    ''' each enumerated game-control device. It returns True once enumeration finishes, even if no
    ''' device could be opened, and HasDevices tells whether any was. An exception outside the
    ''' per-device handling returns False.
    ''' </summary>
    Public Function InitializeDevices() As Boolean
        HasDevices = False

        Try
            For i As Integer = 0 To UBound(Devices)
                Try
                    Devices(i).Unacquire()
                Catch
                End Try

                Try
                    Devices(i).Dispose()

                    Devices(i) = Nothing
                Catch
                End Try
            Next

            ReDim Devices(-1)

            Dim lastDeviceIndex As Integer = -1
            Dim dinput As New DirectInput()
            ' The instance of the previous scan is released once its devices are.
            If input IsNot Nothing Then input.Dispose()
            input = dinput

            Using enumerator As IEnumerator(Of DeviceInstance) = dinput.GetDevices(DeviceClass.GameControl, DeviceEnumerationFlags.AllDevices).GetEnumerator
                While enumerator.MoveNext()
                    Dim instance As DeviceInstance = enumerator.Current
                    Try
                        lastDeviceIndex = lastDeviceIndex + 1
                        ReDim Preserve Devices(lastDeviceIndex)

                        Devices(lastDeviceIndex) = Nothing
                        Devices(lastDeviceIndex) = New Joystick(dinput, instance.InstanceGuid)
                        ' Background and NonExclusive let the device be read while the window is
                        ' not in front and shared with other programs. The -1000 to 1000 range set
                        ' next is what the ±500 thresholds rely on.
                        Devices(lastDeviceIndex).SetCooperativeLevel(AppConstants.MainForm.Handle, CooperativeLevel.Background Or CooperativeLevel.NonExclusive)
                        Devices(lastDeviceIndex).Acquire()
                        Devices(lastDeviceIndex).Properties.Range = New InputRange(-1000, 1000)
                        HasDevices = True
                    Catch
                        ' A device that fails to open is released and dropped, and the array shrinks
                        ' back. When it was the only entry, the array becomes empty.
                        If Devices(lastDeviceIndex) IsNot Nothing Then Devices(lastDeviceIndex).Dispose()
                        If lastDeviceIndex > 0 Then
                            lastDeviceIndex = lastDeviceIndex - 1

                            ReDim Preserve Devices(lastDeviceIndex)
                        Else
                            lastDeviceIndex = lastDeviceIndex - 1

                            ReDim Devices(lastDeviceIndex)
                        End If
                    End Try
                End While
            End Using

            ' Each opened device is polled once right away, so CurrentState ends up holding the
            ' last one's state.
            For j As Integer = 0 To UBound(Devices)
                PollDevice(j, True)
            Next

            Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Unacquires and disposes every device while leaving the array length unchanged. Unless
    ''' keepReleased is True, it processes pending window events twice and calls InitializeDevices
    ''' to open the devices again; failures are swallowed.
    ''' </summary>
    Public Sub ReleaseDevices(Optional ByVal keepReleased As Boolean = False)
        For i As Integer = 0 To UBound(Devices)
            If Not Devices(i) Is Nothing Then
                Try
                    Devices(i).Unacquire()
                Catch
                End Try

                Try
                    Devices(i).Dispose()

                    Try
                        Devices(i) = Nothing
                    Catch
                    End Try
                Catch
                End Try
            End If
        Next

        If Not keepReleased Then
            Try
                AppConstants.MainForm.ProcessPendingEvents()
                AppConstants.MainForm.ProcessPendingEvents()
                InitializeDevices()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads one device into the returned state without touching CurrentState, acquiring it again
    ''' on every call. An index above the last device, an empty slot, or a failed acquire, poll or
    ''' read gives a new default JoystickState.
    ''' </summary>
    Public Function GetJoystickState(ByVal joystickIndex As Integer) As JoystickState
        'Game-Controller State

        Dim DefaultState As New JoystickState

        If joystickIndex > UBound(Devices) Then
            Return DefaultState
        End If

        If Devices(joystickIndex) Is Nothing Then
            Return DefaultState
        End If

        Try
            Devices(joystickIndex).Acquire()
            Devices(joystickIndex).Poll()
        Catch
            Return DefaultState
        End Try

        Try
            Return Devices(joystickIndex).GetCurrentState()
        Catch
        End Try

        Return DefaultState
    End Function

    ''' <summary>
    ''' Polls one device and stores its state in the shared CurrentState. A failed poll, as after
    ''' the device was lost, is retried once after reacquiring it and restoring the -1000 to 1000
    ''' range. Any failure, including an index outside Devices, returns False, and CurrentState
    ''' keeps its previous value.
    ''' </summary>
    Public Function PollDevice(ByVal joystickIndex As Integer, Optional ByVal initial As Boolean = False) As Boolean

        Try
            Devices(joystickIndex).Poll()
        Catch
            Try
                Devices(joystickIndex).Acquire()

                Devices(joystickIndex).Properties.Range = New InputRange(-1000, 1000)

                Devices(joystickIndex).Poll()
            Catch
                Return False
            End Try
        End Try

        Try
            CurrentState = Devices(joystickIndex).GetCurrentState()

            Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Down is strictly between 13500 and 22500.
    ''' </summary>
    Public Function IsPovDown(ByVal value As Integer) As Boolean
        If value > 13500 And value < 22500 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Up covers values below 4500 and from 31500 on, wrapping around 0 at due up; the centered
    ''' value -1 is excluded.
    ''' </summary>
    Public Function IsPovUp(ByVal value As Integer) As Boolean
        If value = -1 Then Return False
        If value < 4500 OrElse value >= 31500 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Left is strictly between 22500 and 31500.
    ''' </summary>
    Public Function IsPovLeft(ByVal value As Integer) As Boolean
        If value > 22500 And value < 31500 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Right is strictly between 4500 and 13500, so due right, 9000, matches here. With the other
    ''' checks, the exact diagonals 4500, 13500 and 22500 select no direction, while 31500 counts as
    ''' up.
    ''' </summary>
    Public Function IsPovRight(ByVal value As Integer) As Boolean
        If value < 13500 And value > 4500 Then
            Return True
        End If

        Return False
    End Function

    Public Sub New()
    End Sub

End Class
