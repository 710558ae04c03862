' Stand-in for SharpDX.DirectInput (game controllers, a device): only the members the program
' calls. No controller is attached unless a test attaches one with DirectInput.Attach; the
' attached state is what the device then reports on each poll.
Namespace SharpDX.DirectInput

    Public Enum DeviceClass
        GameControl = 4
    End Enum

    Public Enum DeviceEnumerationFlags
        AllDevices = 0
    End Enum

    <Flags()>
    Public Enum CooperativeLevel
        NonExclusive = 2
        Background = 8
    End Enum

    Public Class DeviceInstance
        Public Property InstanceGuid As Guid
    End Class

    Public Structure InputRange
        Public Minimum As Integer
        Public Maximum As Integer

        Public Sub New(ByVal minimum As Integer, ByVal maximum As Integer)
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub
    End Structure

    Public Class JoystickState
        Public Property Buttons As Boolean() = New Boolean(127) {}
        Public Property X As Integer
        Public Property Y As Integer
        Public Property PointOfViewControllers As Integer() = {-1, -1, -1, -1}
    End Class

    Public Class DirectInput
        Private Shared ReadOnly Attached As New Dictionary(Of Guid, JoystickState)

        ''' <summary>Attaches a controller that reports the given state; the test changes the state to move it.</summary>
        Public Shared Function Attach(ByVal state As JoystickState) As Guid
            Dim id As Guid = Guid.NewGuid()
            SyncLock Attached
                Attached(id) = state
            End SyncLock
            Return id
        End Function

        Public Shared Sub DetachAll()
            SyncLock Attached
                Attached.Clear()
            End SyncLock
        End Sub

        Friend Shared Function StateOf(ByVal id As Guid) As JoystickState
            SyncLock Attached
                If Not Attached.ContainsKey(id) Then Throw New InvalidOperationException("The device is not attached.")
                Return Attached(id)
            End SyncLock
        End Function

        Public Function GetDevices(ByVal deviceClass As DeviceClass, ByVal flags As DeviceEnumerationFlags) As IList(Of DeviceInstance)
            SyncLock Attached
                Return Attached.Keys.Select(Function(id) New DeviceInstance With {.InstanceGuid = id}).ToList()
            End SyncLock
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Public Class DeviceProperties
        Public Property Range As InputRange
    End Class

    Public Class Joystick
        Implements IDisposable

        Private ReadOnly Id As Guid
        Private Acquired As Boolean
        Public ReadOnly Property Properties As New DeviceProperties

        Public Sub New(ByVal directInput As DirectInput, ByVal instanceGuid As Guid)
            DirectInput.StateOf(instanceGuid)
            Id = instanceGuid
        End Sub

        Public Sub SetCooperativeLevel(ByVal handle As IntPtr, ByVal level As CooperativeLevel)
        End Sub

        Public Sub Acquire()
            DirectInput.StateOf(Id)
            Acquired = True
        End Sub

        Public Sub Unacquire()
            Acquired = False
        End Sub

        Public Sub Poll()
            If Not Acquired Then Throw New InvalidOperationException("The device is not acquired.")
            DirectInput.StateOf(Id)
        End Sub

        ''' <summary>
        ''' Acquisition is not checked here, and X and Y come back exactly as attached, whatever
        ''' Properties.Range holds. DirectInput scales axes into the set range and refuses the state
        ''' of an unacquired device. Failures here raise InvalidOperationException, where SharpDX
        ''' raises SharpDXException.
        ''' </summary>
        Public Function GetCurrentState() As JoystickState
            Dim state As JoystickState = DirectInput.StateOf(Id)
            Return New JoystickState With {.Buttons = CType(state.Buttons.Clone(), Boolean()), .X = state.X, .Y = state.Y,
                .PointOfViewControllers = CType(state.PointOfViewControllers.Clone(), Integer())}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Acquired = False
        End Sub
    End Class

End Namespace
