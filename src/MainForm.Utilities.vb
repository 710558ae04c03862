Partial Public Class MainForm
    ''' <summary>
    ''' Held controller input repeats after JoystickRepeatDelay milliseconds, at most once every JoystickRepeatInterval milliseconds.
    ''' </summary>
    Friend JoystickRepeatDelay As Integer
    Friend JoystickRepeatInterval As Integer

    ''' <summary>
    ''' Shared, so that it also serves before any window exists.
    ''' </summary>
    Public Shared Function FileExistsAt(ByVal path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    Public Shared Function OpenTextFile(ByVal path As String) As IO.StreamReader
        Return IO.File.OpenText(path)
    End Function

    Friend Sub ProcessPendingEvents()
        Application.DoEvents()
    End Sub
End Class
