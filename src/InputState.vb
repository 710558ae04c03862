''' <summary>
''' Set whenever any controller input is seen.
''' </summary>
Public NotInheritable Class InputState
    Public Shared i As Boolean
End Class
