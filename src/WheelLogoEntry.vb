''' <summary>
''' A manufacturer logo of Media\Company Logos. MatchTableArtwork gives a game the first logo whose
''' year range and Manufacturer fit it, else the first whose GameName occurs in the game's
''' manufacturer, else the one named "no image".
''' </summary>
Public Structure WheelLogoEntry
    ''' <summary>The name the logo is matched by, in lower case.</summary>
    Public LogoName As String
    ''' <summary>The manufacturer a year-range logo belongs to, in lower case.</summary>
    Public Manufacturer As String
    ''' <summary>The file name inside Company Logos.</summary>
    Public ImageFile As String
    ''' <summary>The years the logo was used, both inclusive; 0 to 9999999 means no limit.</summary>
    Public FirstYear As Integer
    Public LastYear As Integer
End Structure
