''' <summary>
''' The key under which a list entry is found again after the list is rebuilt.
''' </summary>
Public NotInheritable Class Xgl
    ''' <summary>The text trimmed and in lower case; "" (or Nothing) gives "".</summary>
    Public Shared Function Xgl_Ver(ByVal text As String) As String
        Return LCase(Trim(text))
    End Function
End Class
