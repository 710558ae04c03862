''' <summary>
''' The key under which a list entry is found again after the list is rebuilt.
''' </summary>
Public NotInheritable Class ListEntryKey
    ''' <summary>The text trimmed and in lower case; "" (or Nothing) gives "".</summary>
    Public Shared Function FromText(ByVal text As String) As String
        Return LCase(Trim(text))
    End Function
End Class
