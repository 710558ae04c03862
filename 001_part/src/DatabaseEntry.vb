''' <summary>
''' One system (database) of the list, with its default media. LoadGames fills it;
''' RefreshOverlays and MatchTableArtwork read it.
''' </summary>
Public Structure DatabaseEntry
    ''' <summary>The system's display name; also the base name of its underlay and overlay files.</summary>
    Public systemname As String
    ''' <summary>The system's config section name, lower-cased.</summary>
    Public sysdescription As String
    ''' <summary>Path of the underlay image, "" when none.</summary>
    Public systemunderlay As String
    ''' <summary>Path of the overlay image, "" when none.</summary>
    Public systemoverlay As String
    Public sysdefaultvideotable As String
    Public sysdefaultvideobg As String
    Public sysdefaultimagebg As String
    Public sysdefaultvideotopper As String
    Public sysdefaultimagetopper As String
    Public sysdefaultvideodmd As String
    Public sysdefaultimagedmd As String
    ''' <summary>Default media for a real (monochrome) DMD.</summary>
    Public sysdefaultvideodmdreal As String
    ''' <summary>Default media for a real colour DMD.</summary>
    Public sysdefaultvideodmdrealc As String
End Structure
