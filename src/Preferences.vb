''' <summary>
''' The keys the user assigns to actions in the settings, section [KeyCodes] (key codes as Keys
''' values, like the joystick's [JoyCodes]). An action without a key there has none.
''' </summary>
Public NotInheritable Class Preferences
    Public Enum PreferenceKey
        Rotate
        Left
        Right
        Up
        Down
    End Enum

    ''' <summary>True while the key the settings assign to the action is held down.</summary>
    Public Shared Function IsPressed(ByVal action As PreferenceKey) As Boolean
        If AppConstants.MainForm Is Nothing OrElse AppConstants.MainForm.ConfigReader Is Nothing Then
            Return False
        End If
        Dim key As Keys = Keys.None
        AppConstants.MainForm.ConfigReader.ReadKey("KeyCodes", action.ToString(), key)
        If key = Keys.None Then
            Return False
        End If
        Return AppState.IsHeld(key)
    End Function
End Class
