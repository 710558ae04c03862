''' <summary>
''' Program options; RegistryHive names the registry roots that RegistryAccess reads and writes.
''' </summary>
Public Class Options
    Public Enum RegistryHive
        CurrentUser = Microsoft.Win32.RegistryHive.CurrentUser
    End Enum
End Class
