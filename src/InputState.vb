''' <summary>
''' Set whenever any controller input is seen.
''' </summary>
Public NotInheritable Class InputState
    Public Shared ControllerInputSeen As Boolean
End Class
