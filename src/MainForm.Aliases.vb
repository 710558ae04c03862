''' <summary>
''' The names that the list loader LoadGameList and the info, art and background code
''' (MainForm.LoadGameList.vb, MainForm.GameImages.vb) and the instruction-card and window code
''' (MainForm.Window.vb) use.
''' Each one stands for the member of the other files that holds the same thing, so that both
''' sets of code work on one state.
''' </summary>
Partial Public Class MainForm

#Region "Names of the same state"

    ' LoadGameList (MainForm.LoadGameList.vb) names of the list, filter and progress state.

    Private Property sFilterSelAlt As String
        Get
            Return CurrentFilterText
        End Get
        Set(value As String)
            CurrentFilterText = value
        End Set
    End Property

    Private Property sFilterSelection As String
        Get
            Return CurrentSortKey
        End Get
        Set(value As String)
            CurrentSortKey = value
        End Set
    End Property

    Private Property sLastYearFilter As String
        Get
            Return NameFilter
        End Get
        Set(value As String)
            NameFilter = value
        End Set
    End Property

    Private Property sLastManufacturerFilter As String
        Get
            Return ManufacturerFilter
        End Get
        Set(value As String)
            ManufacturerFilter = value
        End Set
    End Property

    Private Property sLastCategoryFilter As String
        Get
            Return CategoryFilter
        End Get
        Set(value As String)
            CategoryFilter = value
        End Set
    End Property

    Private Property bLastFavoritesOnly As Boolean
        Get
            Return OnlyAdded
        End Get
        Set(value As Boolean)
            OnlyAdded = value
        End Set
    End Property

    Private Property bLastMostPlayed As Boolean
        Get
            Return OnlyPlayed
        End Get
        Set(value As Boolean)
            OnlyPlayed = value
        End Set
    End Property

    Private Property bLastRecentlyPlayed As Boolean
        Get
            Return RecentlyPlayedOnly
        End Get
        Set(value As Boolean)
            RecentlyPlayedOnly = value
        End Set
    End Property

    Private Property bLastRecentlyAdded As Boolean
        Get
            Return RecentlyModifiedOnly
        End Get
        Set(value As Boolean)
            RecentlyModifiedOnly = value
        End Set
    End Property

    Private Property iLastRatingFilter As Integer
        Get
            Return RotationFilter
        End Get
        Set(value As Integer)
            RotationFilter = value
        End Set
    End Property

    Private Property sLastSystemSelection As String
        Get
            Return SystemFilter
        End Get
        Set(value As String)
            SystemFilter = value
        End Set
    End Property

    Private Property sLastFilterFile As String
        Get
            Return FilterSettingsText
        End Get
        Set(value As String)
            FilterSettingsText = value
        End Set
    End Property

    Private Property bFiltersActive As Boolean
        Get
            Return ListLoaded
        End Get
        Set(value As Boolean)
            ListLoaded = value
        End Set
    End Property

    Private Property sDoneSystems As String
        Get
            Return LastMessage
        End Get
        Set(value As String)
            LastMessage = value
        End Set
    End Property

    Private Property alSysGameList As GameEntry()
        Get
            Return MasterGameList
        End Get
        Set(value As GameEntry())
            MasterGameList = value
        End Set
    End Property

    Private Property alSystem As DatabaseEntry()
        Get
            Return Databases
        End Get
        Set(value As DatabaseEntry())
            Databases = value
        End Set
    End Property

    Private Property lpszCustomFilterGameList As String()
        Get
            Return CustomFilterFiles
        End Get
        Set(value As String())
            CustomFilterFiles = value
        End Set
    End Property

    Private Property lpszFilterGameList As String()
        Get
            Return CustomDatabaseNames
        End Get
        Set(value As String())
            CustomDatabaseNames = value
        End Set
    End Property

    Private Property gbHorizTableImage As Boolean
        Get
            Return DesktopMode
        End Get
        Set(value As Boolean)
            DesktopMode = value
        End Set
    End Property

    Private Property bHasBally As Boolean
        Get
            Return HasBally
        End Get
        Set(value As Boolean)
            HasBally = value
        End Set
    End Property

    Private Property bHasGottlieb As Boolean
        Get
            Return HasGottlieb
        End Get
        Set(value As Boolean)
            HasGottlieb = value
        End Set
    End Property

    Private Property bHasWilliams As Boolean
        Get
            Return HasWilliams
        End Get
        Set(value As Boolean)
            HasWilliams = value
        End Set
    End Property

    Private Property bHasStern As Boolean
        Get
            Return HasStern
        End Get
        Set(value As Boolean)
            HasStern = value
        End Set
    End Property

    Private Property bHas70s As Boolean
        Get
            Return HasSevenDigit
        End Get
        Set(value As Boolean)
            HasSevenDigit = value
        End Set
    End Property

    Private Property bHas80s As Boolean
        Get
            Return HasEightDigit
        End Get
        Set(value As Boolean)
            HasEightDigit = value
        End Set
    End Property

    Private Property bHas90s As Boolean
        Get
            Return HasNineDigit
        End Get
        Set(value As Boolean)
            HasNineDigit = value
        End Set
    End Property

    Private Property bHas2000s As Boolean
        Get
            Return HasTwentyCode
        End Get
        Set(value As Boolean)
            HasTwentyCode = value
        End Set
    End Property

    Private Property g_iWheelArtOption As Integer
        Get
            Return OverlayMode
        End Get
        Set(value As Integer)
            OverlayMode = value
        End Set
    End Property

    Private Property strSystemOverlayLogoNamesList As String()
        Get
            Return SystemNames
        End Get
        Set(value As String())
            SystemNames = value
        End Set
    End Property

    Private Property imageSystemOverlayLogoList As Object
        Get
            Return OverlayImages
        End Get
        Set(value As Object)
            OverlayImages = value
        End Set
    End Property

    Private Property DirWheelCacheMatchFiles As String
        Get
            Return WheelCacheFolder
        End Get
        Set(value As String)
            WheelCacheFolder = value
        End Set
    End Property

    Private Property iSaveDataVersion As Integer
        Get
            Return CacheVersion
        End Get
        Set(value As Integer)
            CacheVersion = value
        End Set
    End Property

    Private Property dtSaveDataDate As Date
        Get
            Return CacheDate
        End Get
        Set(value As Date)
            CacheDate = value
        End Set
    End Property

    Private Property bShowingFavorites As Boolean
        Get
            Return RequireTableVideo
        End Get
        Set(value As Boolean)
            RequireTableVideo = value
        End Set
    End Property

    Private Property global_iNumFilesListed As Integer
        Get
            Return GameCount
        End Get
        Set(value As Integer)
            GameCount = value
        End Set
    End Property

    Private Property g_iGLFileLoadIDX As Integer
        Get
            Return ProgressValue
        End Get
        Set(value As Integer)
            ProgressValue = value
        End Set
    End Property

    Private Property g_iGLFileLoadcount As Integer
        Get
            Return ProgressStep
        End Get
        Set(value As Integer)
            ProgressStep = value
        End Set
    End Property

    Private Property smallGameList As GameEntry()
        Get
            Return DisplayList
        End Get
        Set(value As GameEntry())
            DisplayList = value
        End Set
    End Property

    ' RenderGameInfoImage, RenderGameImage, ReleaseResources and RefreshBackgroundMedia (MainForm.GameImages.vb).

    Private Property Games As GameEntry()
        Get
            Return GameList
        End Get
        Set(value As GameEntry())
            GameList = value
        End Set
    End Property

    Private Property SystemsDB As DatabaseEntry()
        Get
            Return Databases
        End Get
        Set(value As DatabaseEntry())
            Databases = value
        End Set
    End Property

    Private Property CurrentSystem As Integer
        Get
            Return SelectedIndex
        End Get
        Set(value As Integer)
            SelectedIndex = value
        End Set
    End Property

    Private Property TypeAddition As Integer
        Get
            Return MediaIndex
        End Get
        Set(value As Integer)
            MediaIndex = value
        End Set
    End Property

    Private Property IMG_Popup As AnimatedLayer
        Get
            Return MainImage
        End Get
        Set(value As AnimatedLayer)
            MainImage = value
        End Set
    End Property

    Private Property TEXTURE_BACKGROUND_LOADED As String
        Get
            Return CurrentDatabase
        End Get
        Set(value As String)
            CurrentDatabase = value
        End Set
    End Property

    Private Property TEXTURE_BACKGROUND_LOADED_VERTICAL As String
        Get
            Return CurrentUnderlay
        End Get
        Set(value As String)
            CurrentUnderlay = value
        End Set
    End Property

    Private Property TEXTURE_BACKGROUND_LOADED_HORIZ As String
        Get
            Return CurrentOverlay
        End Get
        Set(value As String)
            CurrentOverlay = value
        End Set
    End Property

    Private Property OVERLAY_DEFAULT As String
        Get
            Return DefaultOverlay
        End Get
        Set(value As String)
            DefaultOverlay = value
        End Set
    End Property

    Private Property OVERLAY_DEFAULT_HORIZ As String
        Get
            Return DefaultOverlayHoriz
        End Get
        Set(value As String)
            DefaultOverlayHoriz = value
        End Set
    End Property

    Private Property UNDERLAY_DEFAULT As String
        Get
            Return DefaultUnderlay
        End Get
        Set(value As String)
            DefaultUnderlay = value
        End Set
    End Property

    Private Property UNDERLAY_DEFAULT_HORIZ As String
        Get
            Return DefaultUnderlayHoriz
        End Get
        Set(value As String)
            DefaultUnderlayHoriz = value
        End Set
    End Property

    Private Property VBFDIC_INIT As Boolean
        Get
            Return UnderlayChecked
        End Get
        Set(value As Boolean)
            UnderlayChecked = value
        End Set
    End Property

    Private Property VBFDIC As Boolean
        Get
            Return UnderlayExists
        End Get
        Set(value As Boolean)
            UnderlayExists = value
        End Set
    End Property

    Private Property HFDIC_INIT As Boolean
        Get
            Return OverlayChecked
        End Get
        Set(value As Boolean)
            OverlayChecked = value
        End Set
    End Property

    Private Property HFDIC As Boolean
        Get
            Return OverlayExists
        End Get
        Set(value As Boolean)
            OverlayExists = value
        End Set
    End Property

    Private Property BGFadeCounter_Music As Integer
        Get
            Return UnderlayFrame
        End Get
        Set(value As Integer)
            UnderlayFrame = value
        End Set
    End Property

    Private Property BGFadeCounter_Music_Horiz As Integer
        Get
            Return OverlayFrame
        End Get
        Set(value As Integer)
            OverlayFrame = value
        End Set
    End Property

    Private Property MUSIC_BACKGROUND As AnimatedLayer
        Get
            Return UnderlayImage
        End Get
        Set(value As AnimatedLayer)
            UnderlayImage = value
        End Set
    End Property

    Private Property MUSIC_BACKGROUND_Horiz As AnimatedLayer
        Get
            Return OverlayImage
        End Get
        Set(value As AnimatedLayer)
            OverlayImage = value
        End Set
    End Property

    Private Property VideoMan As MediaPlayer
        Get
            Return LoaderWorker
        End Get
        Set(value As MediaPlayer)
            LoaderWorker = value
        End Set
    End Property

    Private Property VideoMan2 As MediaPlayer
        Get
            Return MediaWorker
        End Get
        Set(value As MediaPlayer)
            MediaWorker = value
        End Set
    End Property

    Private Property VideoMan3 As MediaPlayer
        Get
            Return DmdWorker
        End Get
        Set(value As MediaPlayer)
            DmdWorker = value
        End Set
    End Property

    Private Property dxTHREADPROC As Threading.Thread
        Get
            Return LoadThread
        End Get
        Set(value As Threading.Thread)
            LoadThread = value
        End Set
    End Property

    Private Property PLImage As AnimatedLayer
        Get
            Return MusicImage
        End Get
        Set(value As AnimatedLayer)
            MusicImage = value
        End Set
    End Property

    Private Property TEXTURE_BACKGROUND As AnimatedLayer
        Get
            Return LauncherImage
        End Get
        Set(value As AnimatedLayer)
            LauncherImage = value
        End Set
    End Property

    Private Property TEXTURE_BACKGROUND_Horiz As AnimatedLayer
        Get
            Return PowerImage
        End Get
        Set(value As AnimatedLayer)
            PowerImage = value
        End Set
    End Property

    Private Property BACKGROUND_IMAGE As AnimatedLayer
        Get
            Return SplashImage
        End Get
        Set(value As AnimatedLayer)
            SplashImage = value
        End Set
    End Property

    Private Property LastPlayedImages_DATA_COUNT As Integer
        Get
            Return GameEndedState
        End Get
        Set(value As Integer)
            GameEndedState = value
        End Set
    End Property

    Private Property OVERLAY_IMAGE As AnimatedLayer
        Get
            Return GameEndedImage
        End Get
        Set(value As AnimatedLayer)
            GameEndedImage = value
        End Set
    End Property

    Private Property STATIC_SELECTEDART As AnimatedLayer
        Get
            Return JoyLabel
        End Get
        Set(value As AnimatedLayer)
            JoyLabel = value
        End Set
    End Property

    Private Property STATIC_TEXTART As AnimatedLayer
        Get
            Return JoyLabel2
        End Get
        Set(value As AnimatedLayer)
            JoyLabel2 = value
        End Set
    End Property

    Private Property VIDEO_SELECTED As AnimatedLayer
        Get
            Return JoyLabelBack
        End Get
        Set(value As AnimatedLayer)
            JoyLabelBack = value
        End Set
    End Property

    Private Property VIDEO_UI As AnimatedLayer
        Get
            Return JoyLabelBack2
        End Get
        Set(value As AnimatedLayer)
            JoyLabelBack2 = value
        End Set
    End Property

    Private Property VIDEO_SELECTED_SUPPORT As AnimatedLayer
        Get
            Return JoyLabelBack3
        End Get
        Set(value As AnimatedLayer)
            JoyLabelBack3 = value
        End Set
    End Property

    Private Property LOADED_MARQUEE As AnimatedLayer
        Get
            Return NotesImage
        End Get
        Set(value As AnimatedLayer)
            NotesImage = value
        End Set
    End Property

    Private Property AUX_IMAGE_1 As AnimatedLayer
        Get
            Return DmdImage
        End Get
        Set(value As AnimatedLayer)
            DmdImage = value
        End Set
    End Property

    Private Property AUX_IMAGE_2 As AnimatedLayer
        Get
            Return DmdPicture
        End Get
        Set(value As AnimatedLayer)
            DmdPicture = value
        End Set
    End Property

    Private Property AUX_IMAGE_3 As AnimatedLayer
        Get
            Return TableImage
        End Get
        Set(value As AnimatedLayer)
            TableImage = value
        End Set
    End Property

    Private Property AUX_IMAGE_4 As AnimatedLayer
        Get
            Return PlayfieldImage
        End Get
        Set(value As AnimatedLayer)
            PlayfieldImage = value
        End Set
    End Property

    Private Property AUX_IMAGE_5 As AnimatedLayer
        Get
            Return InstructionsImage
        End Get
        Set(value As AnimatedLayer)
            InstructionsImage = value
        End Set
    End Property

    Private Property AUX_IMAGE_6 As AnimatedLayer
        Get
            Return JoyLabelBackRed
        End Get
        Set(value As AnimatedLayer)
            JoyLabelBackRed = value
        End Set
    End Property

    Private Property AUX_IMAGE_7 As AnimatedLayer
        Get
            Return JoyLabelBackYellow
        End Get
        Set(value As AnimatedLayer)
            JoyLabelBackYellow = value
        End Set
    End Property

    Private Property LOADED_NvramEXE As AnimatedLayer
        Get
            Return TurnImage
        End Get
        Set(value As AnimatedLayer)
            TurnImage = value
        End Set
    End Property

    Private Property EmulatorRunning As AnimatedLayer()
        Get
            Return EffectImages
        End Get
        Set(value As AnimatedLayer())
            EffectImages = value
        End Set
    End Property

    ' LoadInstructionImage (MainForm.Window.vb).

    Private Property SelectedGameSelection As Integer
        Get
            Return SelectedIndex
        End Get
        Set(value As Integer)
            SelectedIndex = value
        End Set
    End Property

    ''' <summary>The main settings (Config\<App>.ini).</summary>
    Private ReadOnly Property ConfigStore As ConfigStore
        Get
            Return ConfigReader
        End Get
    End Property

    ''' <summary>The play statistics file.</summary>
    Private ReadOnly Property SaveData As StatsStore
        Get
            Return StatsStore
        End Get
    End Property

#End Region

#Region "Calls of the same routines"

    Private Sub ShowStatus(ByVal message As String)
        LogMessage(message)
    End Sub

    Private Function ToBool(ByVal value As String) As Boolean
        Return ParseBoolean(value)
    End Function

    Private Sub ReadGamelistFromXML(ByVal databaseFile As String, ByVal systemConfigSection As String, ByVal systemDisplayName As String, ByVal isCustomSystem As Boolean, ByVal extraListName As String, ByVal menuPath As String, ByVal skipFolderScan As Boolean, ByVal isExtraList As Boolean)
        LoadGamesFromXml(databaseFile, systemConfigSection, systemDisplayName, isCustomSystem, extraListName, menuPath, skipFolderScan, isExtraList)
    End Sub

    Private Sub ReadGamelistFromKeymapperXML(ByVal databaseFile As String, ByVal systemConfigSection As String, ByVal systemDisplayName As String, ByVal isCustomSystem As Boolean, ByVal extraListName As String, ByVal menuPath As String)
        LoadDatabaseFile(databaseFile, systemConfigSection, systemDisplayName, isCustomSystem, extraListName, menuPath)
    End Sub

    Private Function CheckForMedia(ByVal folder As String, ByVal firstName As String, ByVal secondName As String, ByVal extensions As String, ByVal strict As Boolean) As String
        Return FindMediaItem(folder, firstName, secondName, extensions, strict)
    End Function

    Private Function DirExists(ByRef folderPath As String) As Boolean
        Return IsAccessibleDirectory(folderPath)
    End Function

    Private Function SearchItem(ByVal text As String, ByVal expression As String) As Boolean
        Return MatchesSearchExpression(text, expression)
    End Function

    Private Sub DisposeImage(ByRef image As AnimatedLayer)
        DisposeAndClear(image)
    End Sub

    Private Sub ReleaseImage(ByRef image As AnimatedLayer)
        DisposeAndClear(image)
    End Sub

    Private Function LoadBitmap(ByVal path As String) As Bitmap
        Return LoadBitmapFile(path)
    End Function

    Private Sub CreateOverlayGameList(ByVal onlyTableVideos As Boolean)
        MatchTableArtwork(onlyTableVideos)
    End Sub

    Private Sub ShowFilterCats()
        WriteListOfXMLforWatcher()
    End Sub

    Private Sub GetDatesForGameFromDB(ByVal index As Integer, ByVal fromMaster As Boolean, ByVal storeNew As Boolean)
        LoadGameStats(index, fromMaster, storeNew)
    End Sub

    Private Sub ForceWheelMediaToLoad()
        SortListEntries()
    End Sub

    Private Function FileExistsCached(ByVal filePath As String) As Boolean
        Return TryLoadDirectoryIndex(filePath)
    End Function

    Private Function File_Exists(ByVal path As String) As Boolean
        Return FileExistsAt(path)
    End Function

    Private Function File_OpenText(ByVal path As String) As IO.StreamReader
        Return OpenTextFile(path)
    End Function

    ''' <summary>A texture made from the bitmap; the bitmap may be disposed afterwards.</summary>
    Private Function Image_Convert(ByVal image As Bitmap) As AnimatedLayer
        Return CreateTexture(image)
    End Function

#End Region

#Region "Instruction card and window state"

    ''' <summary>The instruction card (or the picture of the flash movie) shown over the table.</summary>
    Private InstructionCard As AnimatedLayer = Nothing
    ''' <summary>The translucent black layer drawn under the instruction card.</summary>
    Private InstructionShade As AnimatedLayer = Nothing
    ''' <summary>Which card of a table to show: 0 for the table's own file, N for "name N.ext".</summary>
    Private ForceImageNumber As Integer = 0
    ''' <summary>The step of the card's scroll animation; a new card restarts it at 130 unless it stands at 10.</summary>
    Private CardScrollStep As Integer = 0
    ''' <summary>The game whose card was loaded last, -1 before the first.</summary>
    Private LastTableIndexLoaded As Integer = -1
    ''' <summary>True once the flash player's interfaces were released after the last movie.</summary>
    Private bFlashReseted As Boolean = False
    ''' <summary>
    ''' The flash player that renders .swf instruction cards (Initialize, LoadMovie, Play, Update,
    ''' GetHBITMAP, SwfWidth, SwfHeight, ReleaseInterfaces...); Nothing when there is none, and then
    ''' .swf cards are skipped.
    ''' </summary>
    Private SWFPlayer As Headsoft.SWF = Nothing
    ''' <summary>The window state seen last by HandleWindowStateChanged (0 after a change).</summary>
    Private LastWndState As Integer = 0

    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>A layer holding a copy of the bitmap, made on the form's device.</summary>
    Private Function StillImage(ByVal image As Bitmap) As AnimatedLayer
        Return CreateTexture(image)
    End Function

    ''' <summary>Makes the render context again for the window's present size and rotation.</summary>
    Private Sub SetupDX()
        If Device IsNot Nothing Then Device.Dispose()
        Device = New RenderContext(Me, AppArgs.Rotation)
    End Sub

#End Region

End Class
