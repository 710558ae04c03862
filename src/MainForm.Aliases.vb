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

    Private Property imageSystemOverlayLogoList As Object
        Get
            Return OverlayImages
        End Get
        Set(value As Object)
            OverlayImages = value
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

    Private Property IMG_Popup As AnimatedLayer
        Get
            Return MainImage
        End Get
        Set(value As AnimatedLayer)
            MainImage = value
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

    ' LoadInstructionImage (MainForm.Window.vb).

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

    Private Function CheckForMedia(ByVal folder As String, ByVal firstName As String, ByVal secondName As String, ByVal extensions As String, ByVal strict As Boolean) As String
        Return FindMediaItem(folder, firstName, secondName, extensions, strict)
    End Function

    Private Function DirExists(ByRef folderPath As String) As Boolean
        Return IsAccessibleDirectory(folderPath)
    End Function

    Private Sub ReleaseImage(ByRef image As AnimatedLayer)
        DisposeAndClear(image)
    End Sub

    Private Function FileExistsCached(ByVal filePath As String) As Boolean
        Return TryLoadDirectoryIndex(filePath)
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

    ''' <summary>Makes the render context again for the window's present size and rotation.</summary>
    Private Sub SetupDX()
        If Device IsNot Nothing Then Device.Dispose()
        Device = New RenderContext(Me, AppArgs.Rotation)
    End Sub

#End Region

End Class
