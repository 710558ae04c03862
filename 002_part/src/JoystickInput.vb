Imports SharpDX.DirectInput

''' <summary>
''' Polls every acquired DirectInput game controller and exposes the result as a 304-entry Buttons
''' array. Indexes 200 and 201 are stick X low and high, and 202 and 203 are stick Y low and high.
''' Indexes 300 to 303 are hat left, right, up and down.
''' </summary>
Public Class JoystickInput

#Region "Vars"
    Public Shared PreviousButtons(303) As Boolean
    Public Shared Buttons() As Boolean = {}
    Private _acquired As Boolean = False
    Public Shared CurrentButtons() As Boolean
    Public Shared Enabled As Boolean = False
    Public _devices() As Joystick = {}
    ''' <summary>
    ''' Shared across instances and overwritten by every successful PollDevice.
    ''' </summary>
    Public Shared _state As New JoystickState
    Public _selectedDevice As Integer = -1
    Public Shared _lastDeviceIndex As Integer = -1
#End Region

#Region "Functions"

    ''' <summary>
    ''' An index outside Buttons returns False instead of throwing.
    ''' </summary>
    Public Function IsPressed(ByVal index As Integer) As Boolean
        If AppPaths.anu = True And AppPaths.anx = False Then Return Nothing
        If Buttons Is Nothing = True Then Return Nothing
        If (index < 0) Or (index > StringHelper2.au(Buttons)) Then Return Nothing
        If Buttons(index) = True Then
            Return True
        End If
        Return Nothing
    End Function

    Public Function AnyPressed() As Boolean
        For Each pressed In Buttons
            If pressed = True Then Return True
        Next
        Return False
    End Function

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

    Public Bindings As JoyCodeMap

    Public Sub LoadBindings()
        Bindings.Left = 0
        Bindings.Right = 1
        Bindings.PageLeft = 4
        Bindings.PageRight = 5
        Bindings.[Select] = 2
        Bindings.Rotate = 17
        Bindings.Launch = 10
        Bindings.Quit = 4
        Bindings.ExitEmulator = 6
        Bindings.InGame = 1
        Bindings.Instructions = 11
        Bindings.Credit = 15
        Bindings.Plunger = 0

        ' A missing key gives 60.
        Bindings.Left = q.au.jv.GetInt("JoyCodes", "Left", 60)
        Bindings.Right = q.au.jv.GetInt("JoyCodes", "Right", 60)
        Bindings.PageLeft = q.au.jv.GetInt("JoyCodes", "PageLeft", 60)
        Bindings.PageRight = q.au.jv.GetInt("JoyCodes", "PageRight", 60)
        Bindings.[Select] = q.au.jv.GetInt("JoyCodes", "Select", 60)
        Bindings.Launch = q.au.jv.GetInt("JoyCodes", "Launch", 60)
        Bindings.Quit = q.au.jv.GetInt("JoyCodes", "Quit", 60)
        Bindings.Rotate = q.au.jv.GetInt("JoyCodes", "Rotate", 60)
        Bindings.ExitEmulator = q.au.jv.GetInt("JoyCodes", "ExitEmulator", 60)
        Bindings.InGame = q.au.jv.GetInt("JoyCodes", "InGame", 60)
        Bindings.Instructions = q.au.jv.GetInt("JoyCodes", "Instructions", 60)
        Bindings.Credit = q.au.jv.GetInt("JoyCodes", "Credit", 60)
        Bindings.Plunger = q.au.jv.GetInt("JoyCodes", "Plunger", 60)
    End Sub

    ''' <summary>
    ''' Reads raw buttons and stick position only; the hat switch is not checked here. Any exception
    ''' ends the scan with False.
    ''' </summary>
    Public Function HasAnyInput() As Boolean
        Try
            For deviceIndex = 0 To StringHelper2.au(_devices)
                If PollDevice(deviceIndex, False) Then
                    CurrentButtons = _state.Buttons
                    For buttonIndex = 0 To StringHelper2.au(CurrentButtons)
                        If CurrentButtons(buttonIndex) = True Then
                            Return True
                        End If
                    Next

                    ' ±500 is half deflection of the -1000 to 1000 range set when acquiring.
                    If _state.X < -500 Then
                        Return True
                    End If

                    If _state.Y < -500 Then
                        Return True
                    End If

                    If _state.X > 500 Then
                        Return True
                    End If

                    If _state.Y > 500 Then
                        Return True
                    End If
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first input found is reported, checked in the order buttons, hat, stick, and once
    ''' something is found the remaining devices are not polled. Buttons is emptied on each call, so
    ''' a press appears only on calls that fire; between fires IsPressed returns False.
    ''' </summary>
    Public Sub UpdateButtons()
        Static lastRepeat As Integer
        Static lastFire As Integer
        Static repeating As Boolean

        If _acquired = False Then Exit Sub

        Dim found As Boolean = False
        Buttons = New Boolean(-1) {}
        ReDim PreviousButtons(303)
        For deviceIndex = 0 To StringHelper2.au(_devices)
            If PollDevice(deviceIndex, False) = True Then
                CurrentButtons = _state.Buttons
                ' Buttons is sized only when a device responds; with no working device it stays
                ' empty.
                ReDim Buttons(303)
                For Each pressed As Boolean In CurrentButtons
                    If pressed = True Then
                        t.i = True
                        found = True
                        Exit For
                    End If
                Next

                ' The Exit For above leaves only the button loop; this one leaves the device loop.
                If found = True Then Exit For
                ' From here CurrentButtons holds only the synthetic codes, so real buttons are
                ' never mixed with them.
                CurrentButtons = New Boolean(303) {}

                If _state.PointOfViewControllers IsNot Nothing Then
                    For povIndex = 0 To StringHelper2.au(_state.PointOfViewControllers)
                        Dim pov As Integer = _state.PointOfViewControllers(povIndex)
                        If pov > -1 Then
                            If IsPovUp(pov) = True Then
                                CurrentButtons(302) = True
                                t.i = True
                                found = True
                                Exit For
                            End If

                            If IsPovDown(pov) Then
                                CurrentButtons(303) = True
                                t.i = True
                                found = True
                                Exit For
                            End If

                            If IsPovLeft(pov) = True Then
                                CurrentButtons(300) = True
                                t.i = True
                                found = True
                                Exit For
                            End If

                            If IsPovRight(pov) = True Then
                                CurrentButtons(301) = True
                                t.i = True
                                found = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' The Exit For in the hat loop leaves only that loop; this one leaves the device
                ' loop.
                If found = True Then Exit For
                If _state.Y < -500 Then
                    CurrentButtons(202) = True
                    t.i = True
                    found = True
                    Exit For
                End If

                If _state.Y > 500 Then
                    CurrentButtons(203) = True
                    t.i = True
                    found = True
                    Exit For
                End If

                If _state.X < -500 Then
                    CurrentButtons(200) = True
                    t.i = True
                    found = True
                    Exit For
                End If

                If _state.X > 500 Then
                    CurrentButtons(201) = True
                    t.i = True
                    found = True
                    Exit For
                End If
            End If
        Next

        ' Releasing everything resets lastRepeat but not lastFire, so a quick new press still
        ' waits out q.au.aeq.
        If found = False Then
            lastRepeat = 0
            repeating = False
        End If

        ' TickCount wraps to negative after about 24.9 days; resetting here keeps the elapsed test
        ' from stalling.
        If System.Environment.TickCount < lastRepeat Then lastRepeat = 0
        If found = True And (lastRepeat = 0 Or (System.Environment.TickCount - lastRepeat) > q.au.aep) Then
            ' While input is held, lastRepeat stays at the first-press time, so once q.au.aep has
            ' passed only q.au.aeq paces repeats. With AppPaths.anm set, lastRepeat is restamped
            ' on every pass, so the q.au.aep wait applies each time.
            If (repeating = False) Or (lastRepeat = 0) Or (AppPaths.anm = True) Then lastRepeat = System.Environment.TickCount

            If lastFire = 0 Or (System.Environment.TickCount - lastFire) > q.au.aeq Then
                lastFire = System.Environment.TickCount
                repeating = True
                For buttonIndex = 0 To StringHelper2.au(CurrentButtons)
                    If CurrentButtons(buttonIndex) Then
                        Buttons(buttonIndex) = True
                        PreviousButtons(buttonIndex) = Buttons(buttonIndex)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops every existing device, then opens each game controller found. A controller that fails
    ''' setup is removed from the array, so indexes stay contiguous. Returns False only if
    ''' enumeration itself fails; _acquired is True once at least one device has been opened.
    ''' </summary>
    Public Function AcquireDevices() As Boolean
        _acquired = False
        Try
            For deviceIndex = 0 To StringHelper2.au(_devices)
                Try
                    _devices(deviceIndex).Unacquire()
                Catch
                End Try

                Try
                    _devices(deviceIndex).Dispose()
                    _devices(deviceIndex) = Nothing
                Catch
                End Try
            Next

            ReDim _devices(-1)
            Dim lastIndex As Integer = -1
            Dim input As New DirectInput

            For Each instance As DeviceInstance In input.GetDevices(DeviceClass.GameControl, DeviceEnumerationFlags.AllDevices)
                Try
                    lastIndex += 1
                    ReDim Preserve _devices(lastIndex)
                    _devices(lastIndex) = Nothing
                    _devices(lastIndex) = New Joystick(input, instance.InstanceGuid)
                    ' NonExclusive with Background lets the controller be read while the window
                    ' lacks focus and while other programs also use it.
                    _devices(lastIndex).SetCooperativeLevel(q.au.Handle, CooperativeLevel.NonExclusive Or CooperativeLevel.Background)
                    _devices(lastIndex).Acquire()
                    _devices(lastIndex).Properties.Range = New InputRange(-1000, 1000)
                    _acquired = True
                Catch
                    If lastIndex > 0 Then
                        lastIndex -= 1
                        ReDim Preserve _devices(lastIndex)
                    Else
                        lastIndex -= 1
                        ReDim _devices(lastIndex)
                    End If
                End Try
            Next

            For deviceIndex = 0 To StringHelper2.au(_devices)
                PollDevice(deviceIndex, True)
            Next

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without skipReacquire the devices are reopened straight away. With it, the slots stay
    ''' Nothing, and PollDevice returns False for them until AcquireDevices runs.
    ''' </summary>
    Public Sub ReleaseDevices(Optional skipReacquire As Boolean = False)
        For deviceIndex = 0 To StringHelper2.au(_devices)
            If IsNothing(_devices(deviceIndex)) = False Then
                Try
                    _devices(deviceIndex).Unacquire()
                Catch
                End Try

                Try
                    _devices(deviceIndex).Dispose()
                    Try
                        _devices(deviceIndex) = Nothing
                    Catch
                    End Try
                Catch
                End Try
            End If
        Next

        If skipReacquire = True Then Exit Sub
        Try
            q.au.RunRetryLoop()
            q.au.RunRetryLoop()
            AcquireDevices()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An index past the end or an unusable device gives an empty state; unlike PollDevice, this
    ''' method does not touch _state.
    ''' </summary>
    Public Function GetDeviceState(ByVal index As Integer) As JoystickState
        Dim emptyState As New JoystickState
        If index > StringHelper2.au(_devices) Then Return emptyState
        If IsNothing(_devices(index)) = True Then Return emptyState

        Try
            _devices(index).Acquire()
            _devices(index).Poll()
        Catch
            Return emptyState
        End Try

        Try
            Return _devices(index).GetCurrentState()
        Catch
            Return emptyState
        End Try
    End Function

    ''' <summary>
    ''' On a failed poll the device is reacquired and its range set again before one retry. True
    ''' means _state now holds this device's reading.
    ''' </summary>
    Public Function PollDevice(ByVal index As Integer, Optional force As Boolean = False) As Boolean
        Try
            _devices(index).Poll()
        Catch
            Try
                _devices(index).Acquire()
                _devices(index).Properties.Range = New InputRange(-1000, 1000)
                _devices(index).Poll()
            Catch
                Return False
            End Try
        End Try

        Try
            _state = _devices(index).GetCurrentState()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DirectInput reports hat angles in hundredths of a degree clockwise from north, with -1 for
    ''' centred. Down covers 13500 to 22500 exclusive.
    ''' </summary>
    Public Function IsPovDown(ByVal pov As Integer) As Boolean
        If pov > 13500 And pov < 22500 Then
            Return True
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The exact diagonals 4500, 13500 and 22500 match no direction, while 31500 counts as up.
    ''' </summary>
    Public Function IsPovUp(ByVal pov As Integer) As Boolean
        If (pov = -1) Then
            'Is the center position
            Return Nothing
        ElseIf (pov = 0) Then
            'Is north
            Return Nothing
        ElseIf (pov < 4500) OrElse Not (pov < 31500) Then
            Return True
        Else
            Return Nothing
        End If
    End Function

    Public Function IsPovLeft(ByVal pov As Integer) As Boolean
        If pov > 22500 And pov < 31500 Then
            Return True
        Else
            Return Nothing
        End If
    End Function

    Public Function IsPovRight(ByVal pov As Integer) As Boolean
        If pov < 13500 And pov > 4500 Then
            Return True
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Sub New"

    Public Sub New()
    End Sub

#End Region

End Class
