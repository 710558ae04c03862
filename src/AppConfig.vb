''' <summary>
''' Settings read from the main settings file (MainForm.ConfigReader) by code that has no settings object at hand.
''' </summary>
Public NotInheritable Class AppConfig
    ''' <summary>The value of key in section, or defaultValue when it is missing or no settings file is open.</summary>
    Public Shared Function ReadSetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        If AppConstants.MainForm Is Nothing OrElse AppConstants.MainForm.ConfigReader Is Nothing Then
            Return defaultValue
        End If
        Return AppConstants.MainForm.ConfigReader.ReadString(section, key, defaultValue)
    End Function
End Class
