''' <summary>
''' One game of the list. The XML database parser (LoadGamesFromXml) fills the name, text and
''' flag fields; LoadGames, the filters and the media matcher (MatchTableArtwork) read them and
''' fill the media paths.
''' </summary>
Public Structure GameEntry
    ''' <summary>The name attribute of the game element (the table file name; path part removed).</summary>
    Public TableName As String
    ''' <summary>The full name attribute when it held a path.</summary>
    Public m_manualtablename As String
    ''' <summary>TableName cut before the first "(" or "[": the alternative name for media matching.</summary>
    Public AltTableName As String
    ''' <summary>The description element: the title shown in the list.</summary>
    Public Description As String
    ''' <summary>Description cut before the first "(" or "[": the alternative title for media matching.</summary>
    Public AltGameName As String
    Public Manufacturer As String
    ''' <summary>The year element, as text.</summary>
    Public Year As String
    ''' <summary>The type element (the filter key "category").</summary>
    Public classification As String
    ''' <summary>The comment element.</summary>
    Public GameComment As String
    Public Author As String
    Public Theme As String
    ''' <summary>The gridposition element, lower-cased without spaces.</summary>
    Public GridPosition As String
    Public Rom As String
    ''' <summary>The rating element: -1 to 5, 0 when unrated.</summary>
    Public Rating As Integer
    Public SendKeys_StartCommand As String
    Public SendKeys_ExitCommand As String
    ''' <summary>Another program to start the game with (kept only when it names an .exe).</summary>
    Public AlternateEXE As String
    Public HideDMD As Boolean
    Public HideBackglass As Boolean
    ''' <summary>The hidetopper element.</summary>
    Public HideTopperScreen As Boolean
    ''' <summary>The system's display name; also the name of its media folder.</summary>
    Public SystemName As String
    ''' <summary>The system's config section name.</summary>
    Public SystemSection As String
    ''' <summary>The menu (database path without ".xml") the entry came from.</summary>
    Public m_menuoption As String
    ''' <summary>The custom menu option passed to the parser.</summary>
    Public CustomDatabaseName As String
    Public boolAddTable As Boolean
    Public FromCustomDatabase As Boolean
    ''' <summary>True for an entry added by the folder scan without a database line.</summary>
    Public NotInDatabase As Boolean
    Public MatchedTableName As String
    Public ShortName As String
    ''' <summary>True for the entry that stands for a whole system in the all-systems list.</summary>
    Public IsSystem As Boolean
    ''' <summary>Marked as a favourite.</summary>
    Public IsFavorite As Boolean
    ''' <summary>Left out of the list (a backup file).</summary>
    Public Excluded As Boolean
    Public FavoriteGroup As String
    ''' <summary>The category (favourite group) the entry was listed under.</summary>
    Public Group As String
    ''' <summary>The name used to find the entry in the category lists.</summary>
    Public Name As String
    Public TimesPlayed As Long
    Public LastPlayed As Date
    Public DateModified As Date
    Public WheelFile As String
    Public WheelBitmap As AnimatedLayer
    Public Thumbnail As AnimatedLayer
    Public MediaPaths As String()
    Public TableAudio As String
    Public TableAudioLaunch As String
    Public TableVideo As String
    Public BackglassVideo As String
    Public TopperVideo As String
    Public DmdVideo As String
    Public RealDmdVideo As String
    Public VideoGameplay As String
    Public VideoPromo As String
    Public VideoTutorial As String
    Public ImageWheel As String
    Public ImageBackglass As String
    Public ImageTopper As String
    Public ImageDMD As String
    Public ImageFullDMD As String
    Public ImageRealDMD As String
    Public ImageManufacturerLogo As String
    Public ImageFlyers As String()
    ''' <summary>The instruction card file shown (a copy of ImageInstructionCards).</summary>
    Public ImageInstructions As String
    Public ImageInstructionCards As String
    Public ImageDefaultBackglassPossible As String
    Public ImageDefaultDMD As String
    Public ImageDefaultTopper As String
    ''' <summary>Instructions text (used only by LoadGameList).</summary>
    Public sINFO_Instructions As String
End Structure
