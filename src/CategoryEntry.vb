''' <summary>
''' A category of games: LoadGames keeps the games whose Name appears in the chosen category's
''' Games, or whose Group is the category.
''' </summary>
Public Structure CategoryEntry
    Public Name As String
    Public Games As GameEntry()
End Structure
