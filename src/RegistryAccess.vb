''' <summary>
''' Reads and writes a whole-number value in the registry.
''' </summary>
Public NotInheritable Class RegistryAccess
    ''' <summary>
    ''' Without write: the value under keyPath, or value when the key or name is missing. With
    ''' write: stores value (as a DWORD, creating the key when needed) and returns it.
    ''' </summary>
    Public Shared Function Setting(ByVal hive As Options.RegistryHive, ByVal keyPath As String, ByVal name As String, ByVal value As Integer, Optional ByVal write As Boolean = False) As Integer
        Using root As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(CType(hive, Microsoft.Win32.RegistryHive), Microsoft.Win32.RegistryView.Default)
            If write Then
                Using key As Microsoft.Win32.RegistryKey = root.CreateSubKey(keyPath)
                    key.SetValue(name, value, Microsoft.Win32.RegistryValueKind.DWord)
                End Using
                Return value
            End If

            Using key As Microsoft.Win32.RegistryKey = root.OpenSubKey(keyPath)
                If key Is Nothing Then
                    Return value
                End If
                Return CInt(key.GetValue(name, value))
            End Using
        End Using
    End Function
End Class
