''' <summary>
''' Keyboard state: the keys held down now, and the mouse-click flag the main window sets.
''' </summary>
Public NotInheritable Class AppState
    ''' <summary>Set when the main window receives a left mouse button press.</summary>
    Public Shared MouseClicked As Boolean

    ''' <summary>The fixed keyboard actions; each value is the key that performs it.</summary>
    Public Enum KeyAction
        VolumeDown = Keys.VolumeDown
        VolumeUp = Keys.VolumeUp
        Rotate = Keys.R
        Left = Keys.Left
        Right = Keys.Right
        Up = Keys.Up
        Down = Keys.Down
    End Enum

    ''' <summary>True while the key of the action is held down.</summary>
    Public Shared Function IsKeyDown(ByVal action As KeyAction) As Boolean
        Return IsHeld(CType(action, Keys))
    End Function

    Private Shared ReadOnly HeldKeys As New HashSet(Of Keys)
    Private Shared Watcher As KeyWatcher

    ''' <summary>
    ''' True while the key is held down. The first call starts watching the key messages of the
    ''' calling (window) thread; keys are seen from then on.
    ''' </summary>
    Friend Shared Function IsHeld(ByVal key As Keys) As Boolean
        If Watcher Is Nothing Then
            Watcher = New KeyWatcher()
            Application.AddMessageFilter(Watcher)
        End If
        SyncLock HeldKeys
            Return HeldKeys.Contains(key)
        End SyncLock
    End Function

    ''' <summary>Records key presses and releases as they pass through the message loop.</summary>
    Private NotInheritable Class KeyWatcher
        Implements IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_SYSKEYUP As Integer = &H105

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Select Case m.Msg
                Case WM_KEYDOWN, WM_SYSKEYDOWN
                    SyncLock HeldKeys
                        HeldKeys.Add(CType(m.WParam.ToInt32() And Keys.KeyCode, Keys))
                    End SyncLock
                Case WM_KEYUP, WM_SYSKEYUP
                    SyncLock HeldKeys
                        HeldKeys.Remove(CType(m.WParam.ToInt32() And Keys.KeyCode, Keys))
                    End SyncLock
            End Select
            ' The message goes on to the window as usual.
            Return False
        End Function
    End Class
End Class
