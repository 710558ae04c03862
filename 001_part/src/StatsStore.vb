''' <summary>
''' The play statistics file, Databases\Statistics.ini under the program folder: [General] Version,
''' then one section per game (system section and ROM, see LoadGameStats) with LastPlayed,
''' TimesPlayed, SecondsPlayed, Description and DateAdded. The short members a and d are the names
''' the information panel reads it by.
''' </summary>
Public Class StatsStore
    Inherits IniFile

    Public Sub New()
        MyBase.New(AppPaths.BasePath & "\Databases\Statistics.ini")
    End Sub

    ''' <summary>The path of the file.</summary>
    Public Function a() As String
        Return FilePath
    End Function

    Public Function a(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Return ReadString(section, key, defaultValue)
    End Function

    Public Function a(ByVal section As String, ByVal key As String, ByVal defaultValue As Long) As Long
        Return ReadLong(section, key, defaultValue)
    End Function

    ''' <summary>The section headers as "[name]" in lower case, closed by the end marker entry.</summary>
    Public ReadOnly Property d As ArrayList
        Get
            Return Sections
        End Get
    End Property
End Class
