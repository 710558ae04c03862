''' <summary>
''' The play statistics file, Databases\Statistics.ini under the program folder: [General] Version,
''' then one section per game (system section and ROM, see LoadGameStats) with LastPlayed,
''' TimesPlayed, SecondsPlayed, Description and DateAdded.
''' </summary>
Public Class StatsStore
    Inherits IniFile

    Public Sub New()
        MyBase.New(AppPaths.BasePath & "\Databases\Statistics.ini")
    End Sub
End Class
