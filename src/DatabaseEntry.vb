''' <summary>
''' One system (database) of the list, with its default media. LoadGames fills it;
''' RefreshOverlays and MatchTableArtwork read it.
''' </summary>
Public Structure DatabaseEntry
    ''' <summary>The system's display name; also the base name of its underlay and overlay files.</summary>
    Public systemname As String
    ''' <summary>The system's config section name, lower-cased.</summary>
    Public systemsectionname As String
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

    ''' <summary>The names LoadGameList (MainForm.LoadGameList.vb) uses for the fields above.</summary>
    Public Property sSystemDisplayName As String
        Get
            Return systemname
        End Get
        Set(value As String)
            systemname = value
        End Set
    End Property
    Public Property sSectionName As String
        Get
            Return systemsectionname
        End Get
        Set(value As String)
            systemsectionname = value
        End Set
    End Property
    Public Property underlay_image As String
        Get
            Return systemunderlay
        End Get
        Set(value As String)
            systemunderlay = value
        End Set
    End Property
    Public Property overlay_image As String
        Get
            Return systemoverlay
        End Get
        Set(value As String)
            systemoverlay = value
        End Set
    End Property
    Public Property sTableVideo As String
        Get
            Return sysdefaultvideotable
        End Get
        Set(value As String)
            sysdefaultvideotable = value
        End Set
    End Property
    Public Property sBackGlassVideo As String
        Get
            Return sysdefaultvideobg
        End Get
        Set(value As String)
            sysdefaultvideobg = value
        End Set
    End Property
    Public Property sBackGlassImage As String
        Get
            Return sysdefaultimagebg
        End Get
        Set(value As String)
            sysdefaultimagebg = value
        End Set
    End Property
    Public Property sTopperVideo As String
        Get
            Return sysdefaultvideotopper
        End Get
        Set(value As String)
            sysdefaultvideotopper = value
        End Set
    End Property
    Public Property sTopperImage As String
        Get
            Return sysdefaultimagetopper
        End Get
        Set(value As String)
            sysdefaultimagetopper = value
        End Set
    End Property
    Public Property sDMDVideo As String
        Get
            Return sysdefaultvideodmd
        End Get
        Set(value As String)
            sysdefaultvideodmd = value
        End Set
    End Property
    Public Property sDMDImage As String
        Get
            Return sysdefaultimagedmd
        End Get
        Set(value As String)
            sysdefaultimagedmd = value
        End Set
    End Property
    Public Property sRealDMDVideo As String
        Get
            Return sysdefaultvideodmdreal
        End Get
        Set(value As String)
            sysdefaultvideodmdreal = value
        End Set
    End Property
    Public Property sRealDMDColorVideo As String
        Get
            Return sysdefaultvideodmdrealc
        End Get
        Set(value As String)
            sysdefaultvideodmdrealc = value
        End Set
    End Property
End Structure
