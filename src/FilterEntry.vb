''' <summary>
''' One custom filter list: the .ini file holding its [Filter] section.
''' </summary>
Public Structure FilterEntry
    Public FilePath As String
End Structure
