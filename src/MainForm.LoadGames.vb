' Rebuilds the game list shown on the wheel. On the first call it reads every enabled system
' database and custom XML database from disk into GameList and builds the per-system Databases
' table; on later calls it starts from a copy of MasterGameList instead. A chain of filters then
' narrows GameList in place: custom filter INI, year prefix, system, favorites, rating, most
' played, recently played, recently modified, manufacturer and category, in that order. Each
' filter copies the current list aside and keeps matching entries in their order. On the first
' call it also sets the manufacturer and decade flags, refreshes the wheel cache fingerprint,
' loads statistics and stores the result as MasterGameList. Group members and, if required,
' entries without table videos are then removed, and the list is sorted and repeated until it is
' long enough for the wheel, with DisplayList sized to match.
Imports System.Text.RegularExpressions

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Empty strings, False and 0 switch the matching filter off. year_prefix and manufacturer are
    ''' prefix matches. category selects a group or a named category. only_added keeps favorites.
    ''' only_played and recently_played build top-20 lists and recently_modified a top-25 list.
    ''' rating_filter is an exact rating, or -2 for unrated games. system_filter is a system name,
    ''' or the marker '||ALLSYS||' for a list of systems instead of games. custom_filter_ini is the
    ''' path of a filter INI. match_artwork is only used on the first, full load.
    ''' </summary>
    Private Sub LoadGames(ByVal year_prefix As String,
                          ByVal manufacturer As String,
                          ByVal category As String,
                          ByVal only_added As Boolean,
                          ByVal only_played As Boolean,
                          ByVal recently_played As Boolean,
                          ByVal rating_filter As Integer,
                          ByVal system_filter As String,
                          ByVal match_artwork As Boolean,
                          ByVal recently_modified As Boolean,
                          ByVal custom_filter_ini As String)

        ' The filter arguments are stored in form fields before any loading starts, so the fields
        ' describe the list being built. The free-text filter and sort key are cleared because a
        ' freshly built list has neither applied. ListLoaded is set here at the start, not after
        ' the work finishes.
        CurrentFilterText = ""
        CurrentSortKey = ""
        YearPrefixFilter = year_prefix
        ManufacturerFilter = manufacturer
        CategoryFilter = category
        FavoritesOnly = only_added
        MostPlayedOnly = only_played
        RecentlyPlayedOnly = recently_played
        RecentlyAddedOnly = recently_modified
        SelectedRating = rating_filter
        SystemFilter = system_filter
        FilterFilePath = custom_filter_ini
        ListLoaded = True
        ' These defaults describe a filter that lets everything through: years 0 to 50000 and '*'
        ' for every text pattern. The INI filter block further down runs only when filt_system is
        ' non-empty, and filt_system is filled only from an INI. So without an INI none of these
        ' values is ever compared.
        Dim filt_year_from As Integer = 0
        Dim filt_year_to As Integer = 50000
        Dim filt_file As String = "*"
        Dim filt_desc As String = "*"
        Dim filt_cat As String = "*"
        Dim filt_manu As String = "*"
        Dim filt_system As String = ""
        Dim filt_author As String = ""
        Dim filt_comment As String = ""
        Dim filt_theme As String = ""
        ' The filter INI is read only when a path was given and the file exists. Every text value
        ' is lower-cased because the matching below compares against lower-cased game fields.
        ' Missing text keys fall back to '*', which matches all. System is the exception: it falls
        ' back to empty, and an empty System switches the whole INI filter off. Year_To falls back
        ' to 5000 here.
        If custom_filter_ini <> "" AndAlso FileExistsAt(custom_filter_ini) Then
            Dim Sett As New IniFile(custom_filter_ini)
            filt_system = LCase(Sett.ReadString("Filter", "System", ""))
            filt_year_from = Sett.ReadInt("Filter", "Year_From", 0)
            filt_year_to = Sett.ReadInt("Filter", "Year_To", 5000)
            filt_file = LCase(Sett.ReadString("Filter", "File", "*"))
            filt_desc = LCase(Sett.ReadString("Filter", "Description", "*"))
            filt_manu = LCase(Sett.ReadString("Filter", "Manufacturer", "*"))
            filt_cat = LCase(Sett.ReadString("Filter", "category", "*"))
            filt_comment = LCase(Sett.ReadString("Filter", "comment", "*"))
            filt_author = LCase(Sett.ReadString("Filter", "author", "*"))
            filt_theme = LCase(Sett.ReadString("Filter", "theme", "*"))
            ' The INI object is released as soon as its keys are read; only the local filt_ values
            ' are used afterwards.
            Sett.Release()
        End If

        ' LastMessage is cleared on every rebuild, whichever branch runs below.
        LastMessage = ""

        ' The wheel bitmaps held by the previous list are disposed before the array is dropped.
        ' Dropping the array alone would leave those images for the garbage collector.
        For game_index As Integer = 0 To UBound(GameList)
            DisposeAndClear(GameList(game_index).WheelBitmap)
        Next

        ' ReDim to -1 yields an empty array whose UBound is -1. UBound -1 is the emptiness test
        ' this method uses for GameList, MasterGameList and Databases.
        ReDim GameList(-1)

        ' Both folders are shared by every system block below. Each system's underlay and overlay
        ' are looked up there by its systemname.
        Dim Underlay_Folder As String = AppPaths.AppPath & "\Media\System Underlays\"
        Dim Overlay_Folder As String = AppPaths.AppPath & "\Media\System Overlays\"

        ' An empty MasterGameList means no full load has happened yet, so every database is read
        ' from disk. Otherwise the Else branch copies the master list and skips all disk access.
        ' The same test is repeated further down to decide whether flags, statistics and the
        ' master copy are built.
        If UBound(MasterGameList) < 0 Then

            ' Environment.TickCount is sampled here and again after the last database, giving the
            ' millisecond figure written to the log.
            Dim load_start_tick As Integer = Environment.TickCount

            ' Databases is rebuilt from empty in the order the blocks below run: the seven
            ' built-in systems, then enabled custom slots 1 to 60. That order fixes each system's
            ' index, and SystemNames and OverlayImages later reuse the same indexes.
            ReDim Databases(-1)
            Dim SysId As Integer

            'Zaccaria
            If ParseBoolean(ConfigReader.ReadString("Zaccaria", "Enabled", "false")) Then
                ' A built-in system is loaded only when its config section parses as Enabled and
                ' its main file exists at Databases\<name>\<name>.xml. Zaccaria, Pinball FX2,
                ' Pinball FX3 and Pinball Arcade default to disabled. Future Pinball, Visual
                ' Pinball and MFME default to enabled.
                If FileExistsAt(AppPaths.AppPath & "\Databases\Zaccaria\Zaccaria.xml") Then
                    LogMessage("Loading Database: Zaccaria")
                    LoadGamesFromXml(AppPaths.AppPath & "\Databases\Zaccaria\Zaccaria.xml", "Zaccaria", "Zaccaria", False, "", "Zaccaria\Zaccaria", True, False)
                    ' The Databases entry is added only after the XML has been loaded: ReDim
                    ' Preserve grows the array by one, and SysId becomes the new last index. A
                    ' system whose XML is missing therefore gets no Databases entry.
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Zaccaria"
                    ' systemsectionname holds the lower-cased config section name. Later it becomes
                    ' SystemSection for the all-systems entries.
                    Databases(SysId).systemsectionname = LCase("Zaccaria")
                    ' The underlay is the first of .gif, .apng and .png that exists under System
                    ' Underlays with the system's name. If none exists, the field keeps its
                    ' default value. The overlay search just below uses the same order in System
                    ' Overlays.
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Pinball FX2
            If ParseBoolean(ConfigReader.ReadString("PinballFX2", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\Pinball FX2\Pinball FX2.xml") Then
                    LogMessage("Loading Database: Pinball FX2")
                    LoadGamesFromXml(AppPaths.AppPath & "\Databases\Pinball FX2\Pinball FX2.xml", "Pinball FX2", "Pinball FX2", False, "", "Pinball FX2\Pinball FX2", True, False)
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Pinball FX2"
                    Databases(SysId).systemsectionname = LCase("Pinball FX2")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Pinball FX3
            If ParseBoolean(ConfigReader.ReadString("PinballFX3", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\Pinball FX3\Pinball FX3.xml") Then
                    LogMessage("Loading Database: Pinball FX3")
                    LoadGamesFromXml(AppPaths.AppPath & "\Databases\Pinball FX3\Pinball FX3.xml", "Pinball FX3", "Pinball FX3", False, "", "Pinball FX3\Pinball FX3", True, False)
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Pinball FX3"
                    Databases(SysId).systemsectionname = LCase("Pinball FX3")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Pinball Arcade
            If ParseBoolean(ConfigReader.ReadString("PinballArcade", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\Pinball Arcade\Pinball Arcade.xml") Then
                    LogMessage("Loading Database: Pinball Arcade")
                    LoadGamesFromXml(AppPaths.AppPath & "\Databases\Pinball Arcade\Pinball Arcade.xml", "Pinball Arcade", "Pinball Arcade", False, "", "Pinball Arcade\Pinball Arcade", True, False)
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Pinball Arcade"
                    Databases(SysId).systemsectionname = LCase("Pinball Arcade")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Future Pinball
            If ParseBoolean(ConfigReader.ReadString("FuturePinball", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\Future Pinball\Future Pinball.xml") Then
                    LogMessage("Loading Database: Future Pinball")
                    ' Future Pinball, Visual Pinball and MFME are read with LoadDatabaseFile
                    ' rather than LoadGamesFromXml. Their systemsectionname is the config section
                    ' name without spaces, such as 'futurepinball'. systemname keeps the spaced
                    ' form, which is also the name used for media files and folders.
                    LoadDatabaseFile(AppPaths.AppPath & "\Databases\Future Pinball\Future Pinball.xml", "FuturePinball", "Future Pinball", False, "", "Future Pinball\Future Pinball")
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Future Pinball"
                    Databases(SysId).systemsectionname = LCase("FuturePinball")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Visual Pinball
            If ParseBoolean(ConfigReader.ReadString("VisualPinball", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\Visual Pinball\Visual Pinball.xml") Then
                    LogMessage("Loading Database: Visual Pinball")
                    LoadDatabaseFile(AppPaths.AppPath & "\Databases\Visual Pinball\Visual Pinball.xml", "VisualPinball", "Visual Pinball", False, "", "Visual Pinball\Visual Pinball")
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "Visual Pinball"
                    Databases(SysId).systemsectionname = LCase("VisualPinball")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'MFME
            If ParseBoolean(ConfigReader.ReadString("MFME", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.AppPath & "\Databases\MFME\MFME.xml") Then
                    LogMessage("Loading Database: MFME")
                    LoadDatabaseFile(AppPaths.AppPath & "\Databases\MFME\MFME.xml", "MFME", "MFME", False, "", "MFME\MFME")
                    ReDim Preserve Databases(UBound(Databases) + 1)
                    SysId = UBound(Databases)
                    Databases(SysId).systemname = "MFME"
                    Databases(SysId).systemsectionname = LCase("MFME")
                    If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                    If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                    ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                        Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                    End If
                End If
            End If

            'Custom systems
            For slot_number As Integer = 1 To 60
                ' Each custom slot System_1 to System_60 is loaded when its Enabled value parses
                ' true, its Name is non-empty and Databases\<Name>\<Name>.xml exists. Name is read
                ' from the config again at each use rather than held in a variable. Gaps between
                ' enabled slots are allowed, since every slot number is tested.
                If ParseBoolean(ConfigReader.ReadValue("System_" & slot_number.ToString, "Enabled")) Then
                    If ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "") <> "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Databases\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff") & "\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff") & ".xml") Then
                            LogMessage("Loading Database: " & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", ""))
                            ' Custom slots pass True as the fourth argument, where every built-in
                            ' system passes False. The third argument is the slot's Name, read
                            ' with ReadValue. The last argument is the folder-and-file pair
                            ' <Name>\<Name>.
                            LoadDatabaseFile(AppPaths.AppPath & "\Databases\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "") & "\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "") & ".xml", "System_" & slot_number.ToString, ConfigReader.ReadValue("System_" & slot_number.ToString, "Name"), True, "", ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "") & "\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", ""))
                            ReDim Preserve Databases(UBound(Databases) + 1)
                            SysId = UBound(Databases)
                            Databases(SysId).systemname = ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "")
                            ' For custom slots, systemsectionname is the lower-cased section name,
                            ' such as "system_5", not the system's display name.
                            Databases(SysId).systemsectionname = LCase("System_" & slot_number.ToString)
                            If FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".gif") Then
                                Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".gif"
                            ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".apng") Then
                                Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".apng"
                            ElseIf FileExistsAt(Underlay_Folder & Databases(SysId).systemname & ".png") Then
                                Databases(SysId).systemunderlay = Underlay_Folder & Databases(SysId).systemname & ".png"
                            End If
                            If FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".gif") Then
                                Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".gif"
                            ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".apng") Then
                                Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".apng"
                            ElseIf FileExistsAt(Overlay_Folder & Databases(SysId).systemname & ".png") Then
                                Databases(SysId).systemoverlay = Overlay_Folder & Databases(SysId).systemname & ".png"
                            End If
                        End If
                    End If
                End If
            Next

            ' Every Databases entry with a system name gets default media paths, looked up under
            ' Media\<systemname>\Default Videos with Default Images as the fallback. These
            ' defaults are stored on the Databases entry, not on individual games.
            For database_index As Integer = 0 To UBound(Databases)
                If Databases(database_index).systemname <> "" Then
                    ' VB precedence groups this test as DesktopMode Or ((Not (RotateLeft Or
                    ' RotateRight)) And Rotation = 0). So the horizontal 'No Table_Horiz' art is
                    ' used in desktop mode, or when no rotation flag or angle is set. Any rotation
                    ' outside desktop mode selects 'No Table'.
                    If DesktopMode Or Not (AppArgs.RotateLeft Or AppArgs.RotateRight) And AppArgs.Rotation = 0 Then
                        Databases(database_index).sysdefaultvideotable = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No Table_Horiz", "No Table_Horiz", ".mp4;.f4v", True)
                    Else
                        Databases(database_index).sysdefaultvideotable = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No Table", "No Table", ".mp4;.f4v", True)
                    End If
                    ' When no default table video exists, the same name is searched among .apng
                    ' and .png files in Default Images. In that case sysdefaultvideotable ends up
                    ' holding an image path.
                    If Databases(database_index).sysdefaultvideotable = "" Then
                        If DesktopMode Or Not (AppArgs.RotateLeft Or AppArgs.RotateRight) And AppArgs.Rotation = 0 Then
                            Databases(database_index).sysdefaultvideotable = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images", "No Table_Horiz", "No Table_Horiz", ".apng;.png", True)
                        Else
                            Databases(database_index).sysdefaultvideotable = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images", "No Table", "No Table", ".apng;.png", True)
                        End If
                    End If

                    ' The backglass, topper and DMD defaults all follow one pattern. The field
                    ' takes a .mp4 or .f4v from Default Videos, else an .apng, else a .png from
                    ' Default Images.
                    Databases(database_index).sysdefaultvideobg = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No Back Glass", "No Back Glass", ".mp4;.f4v", True)
                    If Databases(database_index).sysdefaultvideobg = "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.apng") Then
                            Databases(database_index).sysdefaultvideobg = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.apng"
                        ElseIf FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.png") Then
                            Databases(database_index).sysdefaultvideobg = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.png"
                        End If
                    End If
                    ' The separate image field is filled only from the .png file. It is set even
                    ' when the video field above already holds a video or the .apng.
                    If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.png") Then Databases(database_index).sysdefaultimagebg = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Back Glass.png"

                    Databases(database_index).sysdefaultvideotopper = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No Topper", "No Topper", ".mp4;.f4v", True)
                    If Databases(database_index).sysdefaultvideotopper = "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.apng") Then
                            Databases(database_index).sysdefaultvideotopper = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.apng"
                        ElseIf FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.png") Then
                            Databases(database_index).sysdefaultvideotopper = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.png"
                        End If
                    End If
                    If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.png") Then Databases(database_index).sysdefaultimagetopper = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No Topper.png"

                    Databases(database_index).sysdefaultvideodmd = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No DMD", "No DMD", ".mp4;.f4v", True)
                    If Databases(database_index).sysdefaultvideodmd = "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.apng") Then
                            Databases(database_index).sysdefaultvideodmd = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.apng"
                        ElseIf FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.png") Then
                            Databases(database_index).sysdefaultvideodmd = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.png"
                        End If
                    End If
                    If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.png") Then Databases(database_index).sysdefaultimagedmd = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No DMD.png"

                    ' The two real DMD defaults also accept .avi videos. They have no separate
                    ' image field, so only their single field is filled.
                    Databases(database_index).sysdefaultvideodmdreal = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No real dmd", "No real dmd", ".mp4;.f4v;.avi", True)
                    If Databases(database_index).sysdefaultvideodmdreal = "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd.apng") Then
                            Databases(database_index).sysdefaultvideodmdreal = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd.apng"
                        ElseIf FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd.png") Then
                            Databases(database_index).sysdefaultvideodmdreal = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd.png"
                        End If
                    End If

                    Databases(database_index).sysdefaultvideodmdrealc = FindMediaItem(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Videos", "No real dmd color", "No real dmd color", ".mp4;.f4v;.avi", True)
                    If Databases(database_index).sysdefaultvideodmdrealc = "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd color.apng") Then
                            Databases(database_index).sysdefaultvideodmdrealc = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd color.apng"
                        ElseIf FileExistsAt(AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd color.png") Then
                            Databases(database_index).sysdefaultvideodmdrealc = AppPaths.AppPath & "\Media\" & Databases(database_index).systemname & "\Default Images\No real dmd color.png"
                        End If
                    End If

                End If
            Next

            ' w is one running counter shared by custom XML databases and filter INIs across every
            ' folder scanned below. Items are taken only while w is below 700, so w ends at most
            ' at 700. CustomDatabaseNames is written at index w and trimmed to w once scanning
            ' ends. CustomFilterFiles starts empty here and grows by one per accepted INI.
            Dim w As Integer = -1
            Dim custom_item_limit As Integer = 700
            ReDim CustomFilterFiles(-1)

            'INI files - custom filter files
            Dim tmp_db_folder As String = AppPaths.AppPath & "\Databases\All Systems"
            ' Databases\All Systems holds only filter INIs. An INI counts as a filter only when
            ' its Filter section has a non-empty System value. Other INIs are opened, released and
            ' skipped without advancing w.
            If IsAccessibleDirectory(tmp_db_folder) Then
                Dim ini_files() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\All Systems", "*.ini")
                For Each ini_file As String In ini_files
                    Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                    If w < custom_item_limit Then
                        Dim Sett As New IniFile(ini_file)
                        If Sett.ReadString("Filter", "System", "") <> "" Then
                            w = w + 1
                            ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                            LogMessage("Loading Custom Filter Database: " & filter_name)
                            CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                        End If
                        Sett.Release()
                    End If
                Next
            End If

            ' Each built-in system folder is also scanned for extra XML databases beside the main
            ' one. The file named like the system itself, compared case-insensitively, is skipped
            ' because it was already loaded above. The MFME scan runs only when the folder exists
            ' and MFME is enabled.
            tmp_db_folder = AppPaths.AppPath & "\Databases\MFME"
            If IsAccessibleDirectory(tmp_db_folder) Then
                If ParseBoolean(ConfigReader.ReadString("MFME", "Enabled", "true")) Then
                    Dim MFMEdatabases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\MFME", "*.xml")
                    For Each xml_file As String In MFMEdatabases
                        Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                        If LCase(database_name) <> LCase("MFME") AndAlso w < custom_item_limit Then
                            w = w + 1
                            CustomDatabaseNames(w) = database_name
                            LogMessage("Loading Custom Database: " & database_name)
                            LoadGamesFromXml(xml_file, "MFME", "MFME", False, database_name, "MFME\" & database_name, True, True)
                        End If
                    Next

                    'INI files - custom filter files
                    Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\MFME", "*.ini")
                    ' The filter INIs in the same folder are screened exactly as in All Systems: a
                    ' non-empty Filter/System is required, and w must still be below 700.
                    For Each ini_file As String In inis
                        Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                        If w < custom_item_limit Then
                            Dim Sett As New IniFile(ini_file)
                            If Sett.ReadString("Filter", "System", "") <> "" Then
                                w = w + 1
                                ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                LogMessage("Loading Custom Filter Database: " & filter_name)
                                CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                            End If
                            Sett.Release()
                        End If
                    Next
                End If
            End If

            tmp_db_folder = AppPaths.AppPath & "\Databases\Zaccaria"
            If IsAccessibleDirectory(tmp_db_folder) Then
                If ParseBoolean(ConfigReader.ReadString("Zaccaria", "Enabled", "false")) Then
                    Dim zaccariadatabases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Zaccaria", "*.xml")
                    For Each xml_file As String In zaccariadatabases
                        Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                        If LCase(database_name) <> LCase("Zaccaria") AndAlso w < custom_item_limit Then
                            w = w + 1
                            CustomDatabaseNames(w) = database_name
                            LogMessage("Loading Custom Database: " & database_name)
                            LoadGamesFromXml(xml_file, "Zaccaria", "Zaccaria", False, database_name, "Zaccaria\" & database_name, True, True)
                        End If
                    Next

                    'INI files - custom filter files
                    Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Zaccaria", "*.ini")
                    For Each ini_file As String In inis
                        Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                        If w < custom_item_limit Then
                            Dim Sett As New IniFile(ini_file)
                            If Sett.ReadString("Filter", "System", "") <> "" Then
                                w = w + 1
                                ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                LogMessage("Loading Custom Filter Database: " & filter_name)
                                CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                            End If
                            Sett.Release()
                        End If
                    Next
                End If
            End If

            tmp_db_folder = AppPaths.AppPath & "\Databases\Pinball FX2"
            If IsAccessibleDirectory(tmp_db_folder) Then
                If ParseBoolean(ConfigReader.ReadString("PinballFX2", "Enabled", "false")) Then
                    Dim PinballFX2databases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball FX2", "*.xml")
                    For Each xml_file As String In PinballFX2databases
                        Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                        If LCase(database_name) <> LCase("Pinball FX2") AndAlso w < custom_item_limit Then
                            w = w + 1
                            CustomDatabaseNames(w) = database_name
                            LogMessage("Loading Custom Database: " & database_name)
                            LoadGamesFromXml(xml_file, "Pinball FX2", "Pinball FX2", False, database_name, "Pinball FX2\" & database_name, True, True)
                        End If
                    Next
                    'INI files - custom filter files
                    Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball FX2", "*.ini")
                    For Each ini_file As String In inis
                        Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                        If w < custom_item_limit Then
                            Dim Sett As New IniFile(ini_file)
                            If Sett.ReadString("Filter", "System", "") <> "" Then
                                w = w + 1
                                ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                LogMessage("Loading Custom Filter Database: " & filter_name)
                                CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                            End If
                            Sett.Release()
                        End If
                    Next
                End If
            End If

            tmp_db_folder = AppPaths.AppPath & "\Databases\Pinball FX3"
            If IsAccessibleDirectory(tmp_db_folder) Then
                If ParseBoolean(ConfigReader.ReadString("PinballFX3", "Enabled", "false")) Then
                    Dim PinballFX3databases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball FX3", "*.xml")
                    For Each xml_file As String In PinballFX3databases
                        Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                        If LCase(database_name) <> LCase("Pinball FX3") AndAlso w < custom_item_limit Then
                            w = w + 1
                            CustomDatabaseNames(w) = database_name
                            LogMessage("Loading Custom Database: " & database_name)
                            LoadGamesFromXml(xml_file, "Pinball FX3", "Pinball FX3", False, database_name, "Pinball FX3\" & database_name, True, True)
                        End If
                    Next
                    'INI files - custom filter files
                    Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball FX3", "*.ini")
                    For Each ini_file As String In inis
                        Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                        If w < custom_item_limit Then
                            Dim Sett As New IniFile(ini_file)
                            If Sett.ReadString("Filter", "System", "") <> "" Then
                                w = w + 1
                                ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                LogMessage("Loading Custom Filter Database: " & filter_name)
                                CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                            End If
                            Sett.Release()
                        End If
                    Next
                End If
            End If

            ' For Pinball Arcade the Enabled test comes before the folder test, the reverse of the
            ' blocks above; the result is the same.
            If ParseBoolean(ConfigReader.ReadString("PinballArcade", "Enabled", "False")) Then
                tmp_db_folder = AppPaths.AppPath & "\Databases\Pinball Arcade"
                If IsAccessibleDirectory(tmp_db_folder) Then
                    Dim PinballArcadedatabases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball Arcade", "*.xml")
                    For Each xml_file As String In PinballArcadedatabases
                        Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                        If LCase(database_name) <> LCase("Pinball Arcade") AndAlso w < custom_item_limit Then
                            w = w + 1
                            CustomDatabaseNames(w) = database_name
                            LogMessage("Loading Custom Database: " & database_name)
                            LoadGamesFromXml(xml_file, "Pinball Arcade", "Pinball Arcade", False, database_name, "Pinball Arcade\" & database_name, True, True)
                        End If
                    Next
                    'INI files - custom filter files
                    Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Pinball Arcade", "*.ini")
                    For Each ini_file As String In inis
                        Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                        If w < custom_item_limit Then
                            Dim Sett As New IniFile(ini_file)
                            If Sett.ReadString("Filter", "System", "") <> "" Then
                                w = w + 1
                                ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                LogMessage("Loading Custom Filter Database: " & filter_name)
                                CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                            End If
                            Sett.Release()
                        End If
                    Next
                End If
            End If

            ' The Future Pinball and Visual Pinball folders are scanned without reading their
            ' Enabled setting. Their extra XML files and filter INIs are therefore loaded even
            ' when the main database was switched off.
            tmp_db_folder = AppPaths.AppPath & "\Databases\Future Pinball"
            If IsAccessibleDirectory(tmp_db_folder) Then
                Dim fpdatabases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Future Pinball", "*.xml")
                For Each xml_file As String In fpdatabases
                    Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                    If LCase(database_name) <> LCase("Future Pinball") AndAlso w < custom_item_limit Then
                        w = w + 1
                        CustomDatabaseNames(w) = database_name
                        LogMessage("Loading Custom Database: " & database_name)
                        LoadGamesFromXml(xml_file, "FuturePinball", "Future Pinball", False, database_name, "Future Pinball\" & database_name, True, True)
                    End If
                Next
                'INI files - custom filter files
                Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Future Pinball", "*.ini")
                For Each ini_file As String In inis
                    Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                    If w < custom_item_limit Then
                        Dim Sett As New IniFile(ini_file)
                        If Sett.ReadString("Filter", "System", "") <> "" Then
                            w = w + 1
                            ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                            LogMessage("Loading Custom Filter Database: " & filter_name)
                            CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                        End If
                        Sett.Release()
                    End If
                Next
            End If

            tmp_db_folder = AppPaths.AppPath & "\Databases\Visual Pinball"
            If IsAccessibleDirectory(tmp_db_folder) Then
                Dim vpdatabases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Visual Pinball", "*.xml")
                For Each xml_file As String In vpdatabases
                    Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                    If LCase(database_name) <> LCase("Visual Pinball") AndAlso w < custom_item_limit Then
                        w = w + 1
                        CustomDatabaseNames(w) = database_name
                        LogMessage("Loading Custom Database: " & database_name)
                        LoadGamesFromXml(xml_file, "VisualPinball", "Visual Pinball", False, database_name, "Visual Pinball\" & database_name, True, True)
                    End If
                Next
                'INI files - custom filter files
                Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\Visual Pinball", "*.ini")
                For Each ini_file As String In inis
                    Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                    If w < custom_item_limit Then
                        Dim Sett As New IniFile(ini_file)
                        If Sett.ReadString("Filter", "System", "") <> "" Then
                            w = w + 1
                            ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                            LogMessage("Loading Custom Filter Database: " & filter_name)
                            CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                        End If
                        Sett.Release()
                    End If
                Next
            End If

            'Custom systems
            For slot_number As Integer = 1 To 60
                ' This second pass over the custom slots repeats the Enabled, Name and main-XML
                ' checks. It then loads every other XML in the slot's folder as an extra database,
                ' plus that folder's filter INIs.
                If ParseBoolean(ConfigReader.ReadValue("System_" & slot_number.ToString, "Enabled")) Then
                    If ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "") <> "" Then
                        If FileExistsAt(AppPaths.AppPath & "\Databases\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff") & "\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff") & ".xml") Then
                            Dim custom_system_databases() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff"), "*.xml")
                            For Each xml_file As String In custom_system_databases
                                Dim database_name As String = IO.Path.GetFileNameWithoutExtension(xml_file)
                                If LCase(database_name) <> LCase(ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff")) AndAlso w < custom_item_limit Then
                                    w = w + 1
                                    CustomDatabaseNames(w) = database_name
                                    LogMessage("Loading Custom Database: " & database_name)
                                    Dim is_visual_pinball_type As Boolean = False
                                    Dim is_future_pinball_type As Boolean = False
                                    Select Case ConfigReader.ReadInt("System_" & slot_number.ToString, "SystemType", 0)
                                        Case 1
                                            is_visual_pinball_type = True
                                        Case 2
                                            is_future_pinball_type = True
                                    End Select
                                    Dim config_section As String = "System_" & slot_number.ToString
                                    If is_future_pinball_type Then
                                        config_section = "FuturePinball"
                                    End If
                                    If is_visual_pinball_type Then
                                        config_section = "VisualPinball"
                                    End If
                                    LoadGamesFromXml(xml_file, config_section, ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff"), True, database_name, ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff") & "\" & database_name, True, True)
                                End If
                            Next

                            'INI files - custom filter files
                            Dim inis() As String = GetFilesMatching(AppPaths.AppPath & "\Databases\" & ConfigReader.ReadString("System_" & slot_number.ToString, "Name", "Dufff"), "*.ini")
                            For Each ini_file As String In inis
                                Dim filter_name As String = IO.Path.GetFileNameWithoutExtension(ini_file)
                                If w < custom_item_limit Then
                                    Dim Sett As New IniFile(ini_file)
                                    If Sett.ReadString("Filter", "System", "") <> "" Then
                                        w = w + 1
                                        ReDim Preserve CustomFilterFiles(UBound(CustomFilterFiles) + 1)
                                        LogMessage("Loading Custom Filter Database: " & filter_name)
                                        CustomFilterFiles(UBound(CustomFilterFiles)) = ini_file
                                    End If
                                    Sett.Release()
                                End If
                            Next

                        End If
                    End If
                End If
            Next

            ' The logged time covers every main, extra and custom database load. It does not cover
            ' the default media lookups' successors further down, such as statistics or artwork
            ' matching.
            LogMessage("Initial load gamelist took: " & (Environment.TickCount - load_start_tick).ToString & "ms")

            ' CustomDatabaseNames is cut to index w and sorted alphabetically.
            ' WriteListOfXMLforWatcher is called only after all folders have been scanned.
            ReDim Preserve CustomDatabaseNames(w)
            Array.Sort(CustomDatabaseNames)
            WriteListOfXMLforWatcher()
        Else
            ' Later calls size GameList to the master list and copy every entry into it. The
            ' filters below then rebuild GameList, and MasterGameList keeps its own array.
            ReDim GameList(UBound(MasterGameList))
            Array.Copy(MasterGameList, GameList, UBound(MasterGameList) + 1)
        End If

        ' The INI filter runs only when the INI supplied a System value. Every filter block from
        ' here on has the same shape. It copies GameList aside, reallocates GameList at the same
        ' size and copies the kept entries forward in their original order. It then trims GameList
        ' to the kept count, or empties it when nothing matched.
        If filt_system <> "" AndAlso UBound(GameList) > 0 Then

            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim new_count As Integer = -1

            ReDim GameList(UBound(GameList))

            For source_index As Integer = 0 To UBound(unfiltered_games)
                Dim year_number As Integer = 0
                ' Year is parsed only when IsNumeric accepts it. A value that IsNumeric accepts
                ' but Integer.Parse rejects, such as '1987.5', is caught and leaves 0. A game with
                ' year 0 passes the year test only when Year_From is 0 or both bounds are 0.
                If IsNumeric(unfiltered_games(source_index).Year) Then
                    Try
                        year_number = Integer.Parse(unfiltered_games(source_index).Year)
                    Catch
                    End Try
                End If

                ' A game must match the system, either by its lower-cased SystemName or because
                ' the INI names 'all systems'. It must also pass every other test. The year passes
                ' inside the inclusive From to To range, or always when both bounds are 0. Each
                ' text field passes on a MatchesSearchExpression hit, or when its pattern is '*'
                ' or empty. Example: System=visual pinball, Year_From=1980, Year_To=1989, other
                ' keys absent keeps only 1980s Visual Pinball games.
                If filt_system = LCase(unfiltered_games(source_index).SystemName) OrElse filt_system = "all systems" Then
                    If (year_number >= filt_year_from And year_number <= filt_year_to) OrElse (filt_year_from = 0 And filt_year_to = 0) Then
                        If MatchesSearchExpression(LCase(unfiltered_games(source_index).TableName), filt_file) OrElse filt_file = "*" OrElse filt_file = "" Then
                            If MatchesSearchExpression(LCase(unfiltered_games(source_index).Description), filt_desc) OrElse filt_desc = "*" OrElse filt_desc = "" Then
                                If MatchesSearchExpression(LCase(unfiltered_games(source_index).classification), filt_cat) OrElse filt_cat = "*" OrElse filt_cat = "" Then
                                    If MatchesSearchExpression(LCase(unfiltered_games(source_index).Manufacturer), filt_manu) OrElse filt_manu = "*" OrElse filt_manu = "" Then
                                        If MatchesSearchExpression(LCase(unfiltered_games(source_index).GameComment), filt_comment) OrElse filt_comment = "*" OrElse filt_comment = "" Then
                                            If MatchesSearchExpression(LCase(unfiltered_games(source_index).Author), filt_author) OrElse filt_author = "*" OrElse filt_author = "" Then
                                                If MatchesSearchExpression(LCase(unfiltered_games(source_index).Theme), filt_theme) OrElse filt_theme = "*" OrElse filt_theme = "" Then
                                                    new_count += 1
                                                    GameList(new_count) = unfiltered_games(source_index)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            If new_count >= 0 Then
                ReDim Preserve GameList(new_count)
            Else
                ReDim GameList(-1)
            End If

        End If

        ' year_prefix is compared with the start of the Year text, not with the game name. For
        ' example, "198" keeps 1980s tables. The comparison is case-sensitive, and Year must not
        ' be Nothing on any entry.
        If year_prefix <> "" AndAlso UBound(GameList) > 0 Then

            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim new_count As Integer = -1

            ReDim GameList(UBound(GameList))

            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).Year.StartsWith(year_prefix) Then
                    new_count += 1
                    GameList(new_count) = unfiltered_games(source_index)
                End If
            Next

            If new_count >= 0 Then
                ReDim Preserve GameList(new_count)
            Else
                ReDim GameList(-1)
            End If

        End If

        ' The marker '||ALLSYS||' replaces the game list with one synthetic entry per named system
        ' in Databases. Each entry is marked IsSystem and takes Description and SystemName from
        ' systemname, and SystemSection from systemsectionname. GameList is sized to Databases and
        ' trimmed to the count of named systems at the end.
        If system_filter = "||ALLSYS||" Then
            If UBound(GameList) > 0 Then
                ReDim GameList(UBound(Databases))
                Dim sys_count As Integer = -1
                For sys As Integer = 0 To UBound(Databases)
                    If Databases(sys).systemname <> "" Then
                        sys_count += 1
                        GameList(sys_count).Description = Databases(sys).systemname
                        GameList(sys_count).SystemSection = Databases(sys).systemsectionname
                        GameList(sys_count).SystemName = Databases(sys).systemname
                        GameList(sys_count).IsSystem = True
                        GameList(sys_count).WheelBitmap = Nothing
                        GameList(sys_count).ShortName = GameList(sys_count).Description
                        ' ShortName drops anything from the first '(' or '[' on, but only when
                        ' that bracket is past the second character. Example: 'Visual Pinball
                        ' (VPX)' has '(' at position 16, so Mid takes characters 1 to 15 and Trim
                        ' leaves 'Visual Pinball'.
                        If InStr(GameList(sys_count).ShortName, "(") > 2 Then
                            GameList(sys_count).ShortName = Trim(Mid(GameList(sys_count).ShortName, 1, InStr(GameList(sys_count).ShortName, "(") - 1))
                        End If
                        If InStr(GameList(sys_count).ShortName, "[") > 2 Then
                            GameList(sys_count).ShortName = Trim(Mid(GameList(sys_count).ShortName, 1, InStr(GameList(sys_count).ShortName, "[") - 1))
                        End If
                        ' The system wheel logo is looked up in System Logos under the cleaned
                        ' description, trying .gif, then .apng, then .png. The first file that
                        ' TryLoadDirectoryIndex accepts wins.
                        If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".gif") Then
                            GameList(sys_count).WheelFile = AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".gif"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".apng") Then
                            GameList(sys_count).WheelFile = AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".apng"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".png") Then
                            GameList(sys_count).WheelFile = AppPaths.AppPath & "\Media\System Logos\" & AppPaths.CleanFileName(GameList(sys).Description) & ".png"
                        End If

                        ' The backglass, DMD, topper, real DMD and table media all look for a file
                        ' named '- system -'. Each tries .mp4, .f4v, .avi and .apng in the Videos
                        ' folder, then .png in the matching Images folder. When nothing is found,
                        ' the field keeps its empty value.
                        If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.mp4") Then
                            GameList(sys_count).BackglassVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.mp4"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.f4v") Then
                            GameList(sys_count).BackglassVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.f4v"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.avi") Then
                            GameList(sys_count).BackglassVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.avi"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.apng") Then
                            GameList(sys_count).BackglassVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Videos\- system -.apng"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Images\- system -.png") Then
                            GameList(sys_count).BackglassVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Backglass Images\- system -.png"
                        End If

                        If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.mp4") Then
                            GameList(sys_count).DmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.mp4"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.f4v") Then
                            GameList(sys_count).DmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.f4v"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.avi") Then
                            GameList(sys_count).DmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.avi"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.apng") Then
                            GameList(sys_count).DmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Videos\- system -.apng"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Images\- system -.png") Then
                            GameList(sys_count).DmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\DMD Images\- system -.png"
                        End If

                        If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.mp4") Then
                            GameList(sys_count).TopperVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.mp4"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.f4v") Then
                            GameList(sys_count).TopperVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.f4v"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.avi") Then
                            GameList(sys_count).TopperVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.avi"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.apng") Then
                            GameList(sys_count).TopperVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Videos\- system -.apng"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Images\- system -.png") Then
                            GameList(sys_count).TopperVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Topper Images\- system -.png"
                        End If

                        ' RealDmdColor switches the lookup to the Real DMD Color folders instead
                        ' of the Real DMD folders. Both use the same extension order.
                        If RealDmdColor Then
                            If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.mp4") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.mp4"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.f4v") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.f4v"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.avi") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.avi"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.apng") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Videos\- system -.apng"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Images\- system -.png") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Color Images\- system -.png"
                            End If
                        Else
                            If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.mp4") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.mp4"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.f4v") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.f4v"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.avi") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.avi"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.apng") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Videos\- system -.apng"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Images\- system -.png") Then
                                GameList(sys_count).RealDmdVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Real DMD Images\- system -.png"
                            End If
                        End If

                        ' Table audio is tried as .mp3, then .ogg, then .wav. Audio has no image
                        ' fallback.
                        If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.mp3") Then
                            GameList(sys_count).TableAudio = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.mp3"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.ogg") Then
                            GameList(sys_count).TableAudio = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.ogg"
                        ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.wav") Then
                            GameList(sys_count).TableAudio = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Audio\- system -.wav"
                        End If

                        ' Outside desktop mode the Table Videos and Table Images folders are used.
                        ' In desktop mode their ' Desktop' variants are used instead.
                        If Not DesktopMode Then
                            If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.mp4") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.mp4"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.f4v") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.f4v"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.avi") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.avi"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.apng") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos\- system -.apng"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Images\- system -.png") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Images\- system -.png"
                            End If
                        Else
                            If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.mp4") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.mp4"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.f4v") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.f4v"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.avi") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.avi"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.apng") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Videos Desktop\- system -.apng"
                            ElseIf TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Images Desktop\- system -.png") Then
                                GameList(sys_count).TableVideo = AppPaths.AppPath & "\Media\" & AppPaths.CleanFileName(GameList(sys_count).Description) & "\Table Images Desktop\- system -.png"
                            End If
                        End If
                    End If
                    ' The media paths of each system entry are stored lower-cased once every
                    ' lookup is done.
                    GameList(sys_count).TableVideo = LCase(GameList(sys_count).TableVideo)
                    GameList(sys_count).BackglassVideo = LCase(GameList(sys_count).BackglassVideo)
                    GameList(sys_count).DmdVideo = LCase(GameList(sys_count).DmdVideo)
                    GameList(sys_count).TopperVideo = LCase(GameList(sys_count).TopperVideo)
                    GameList(sys_count).TableAudio = LCase(GameList(sys_count).TableAudio)
                    GameList(sys_count).RealDmdVideo = LCase(GameList(sys_count).RealDmdVideo)
                Next
                ReDim Preserve GameList(sys_count)
            End If
        ElseIf system_filter <> "" AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).SystemName = system_filter Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' only_added keeps games flagged IsFavorite, in their current order.
        If only_added AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).IsFavorite Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' rating_filter 0 switches this filter off. Otherwise a game is kept when its Rating
        ' equals the filter value. A filter of -2 additionally keeps unrated games, whose Rating
        ' is 0.
        If rating_filter <> 0 AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).Rating = rating_filter Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                ElseIf rating_filter = -2 AndAlso unfiltered_games(source_index).Rating = 0 Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' Most played keeps up to 20 games with a positive TimesPlayed, highest count first. Each
        ' sort key is the count padded to 10 digits, three spaces, then the entry's index, so
        ' string order follows numeric order. Example: 42 plays at index 7 gives '0000000042   7'.
        ' After sorting, the keys are reversed, split on the three spaces, and the index picks the
        ' entry to copy.
        If only_played AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Dim sort_keys(UBound(GameList)) As String
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).TimesPlayed > 0L Then
                    TempCount += 1
                    sort_keys(TempCount) = Strings.Right("000000000000000000" & unfiltered_games(source_index).TimesPlayed.ToString, 10) & "   " & source_index.ToString
                End If
            Next
            If TempCount >= 0 Then
                ReDim Preserve sort_keys(TempCount)
                Array.Sort(sort_keys)
                Array.Reverse(sort_keys)
                ' TempCount is the last index kept, so capping it at 19 keeps 20 games. The source
                ' list is copied into a new array of exactly that size.
                If TempCount > 19 Then TempCount = 19
                ReDim GameList(TempCount)
                For sorted_position As Integer = 0 To TempCount
                    Dim key_parts() As String = Regex.Split(sort_keys(sorted_position), "   ")
                    Array.Copy(unfiltered_games, Integer.Parse(key_parts(1)), GameList, sorted_position, 1)
                Next
            Else
                ReDim GameList(-1)
            End If
        End If

        ' Recently played orders games by LastPlayed, newest first, and keeps up to 20. The key is
        ' the four-digit year followed by two digits each for month, day, hour, minute and second.
        ' Because every part has a fixed width, string order equals time order.
        If recently_played AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Dim sort_keys(UBound(GameList)) As String
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                ' A LastPlayed equal to Date.MinValue means the game was never played, so it gets
                ' no key and is dropped.
                If Date.Compare(unfiltered_games(source_index).LastPlayed, Date.MinValue) <> 0 Then
                    Dim TempPlayTime As Date = unfiltered_games(source_index).LastPlayed
                    Dim time_key As String = TempPlayTime.Year.ToString & Strings.Right("0" & TempPlayTime.Month.ToString, 2) & Strings.Right("0" & TempPlayTime.Day.ToString, 2) & Strings.Right("0" & TempPlayTime.Hour.ToString, 2) & Strings.Right("0" & TempPlayTime.Minute.ToString, 2) & Strings.Right("0" & TempPlayTime.Second.ToString, 2)
                    TempCount += 1
                    sort_keys(TempCount) = time_key & "   " & source_index.ToString
                End If
            Next
            If TempCount >= 0 Then
                ReDim Preserve sort_keys(TempCount)
                Array.Sort(sort_keys)
                Array.Reverse(sort_keys)
                If TempCount > 19 Then TempCount = 19
                ReDim GameList(TempCount)
                For sorted_position As Integer = 0 To TempCount
                    Dim key_parts() As String = Regex.Split(sort_keys(sorted_position), "   ")
                    Array.Copy(unfiltered_games, Integer.Parse(key_parts(1)), GameList, sorted_position, 1)
                Next
            Else
                ReDim GameList(-1)
            End If
        End If

        ' Recently modified keeps up to 25 ungrouped games with a set DateModified, newest first,
        ' using the same key format as recently played. DateDiff by month counts calendar-month
        ' boundaries, and its whole-number result passes the 1.1 limit only at 0 or 1. So changes
        ' from this month or the previous month qualify, and changes from two months back do not.
        If recently_modified AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Dim sort_keys(UBound(GameList)) As String
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If (Date.Compare(unfiltered_games(source_index).DateModified, Date.MinValue) <> 0 And unfiltered_games(source_index).Group = "") AndAlso Math.Abs(DateDiff(DateInterval.Month, unfiltered_games(source_index).DateModified, Now)) < 1.1 Then
                    Dim TempModTime As Date = unfiltered_games(source_index).DateModified
                    Dim time_key As String = TempModTime.Year.ToString & Strings.Right("0" & TempModTime.Month.ToString, 2) & Strings.Right("0" & TempModTime.Day.ToString, 2) & Strings.Right("0" & TempModTime.Hour.ToString, 2) & Strings.Right("0" & TempModTime.Minute.ToString, 2) & Strings.Right("0" & TempModTime.Second.ToString, 2)
                    TempCount += 1
                    sort_keys(TempCount) = time_key & "   " & source_index.ToString
                End If
            Next
            If TempCount >= 0 Then
                ReDim Preserve sort_keys(TempCount)
                Array.Sort(sort_keys)
                Array.Reverse(sort_keys)
                If TempCount > 24 Then TempCount = 24
                ReDim GameList(TempCount)
                For sorted_position As Integer = 0 To TempCount
                    Dim key_parts() As String = Regex.Split(sort_keys(sorted_position), "   ")
                    Array.Copy(unfiltered_games, Integer.Parse(key_parts(1)), GameList, sorted_position, 1)
                Next
            Else
                ReDim GameList(-1)
            End If
        End If

        ' The manufacturer filter is a case-insensitive prefix match. Example: 'will' keeps games
        ' whose manufacturer starts with 'Williams'.
        If manufacturer <> "" AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            Dim manuStr As String = LCase(manufacturer)
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If LCase(unfiltered_games(source_index).Manufacturer).StartsWith(manuStr) Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' The category filter keeps games whose Group equals the category, or whose Name is listed
        ' under the first Categories entry of that name. Member names are joined as '||name||'
        ' blocks, so a single InStr checks membership without partial hits. 'abc' matches
        ' '||abc||' but not '||abcd||'. Both sides are lower-cased.
        If category <> "" AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            category = LCase(category)
            Dim category_games As String = ""
            For cat As Integer = 0 To UBound(Categories)
                If LCase(Categories(cat).Name) = category Then
                    For entry As Integer = 0 To UBound(Categories(cat).Games)
                        category_games = category_games & "||" & LCase(Categories(cat).Games(entry).Name) & "||"
                    Next
                    Exit For
                End If
            Next
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If LCase(unfiltered_games(source_index).Group) = category OrElse InStr(category_games, LCase("||" & unfiltered_games(source_index).Name) & "||") > 0 Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' These steps run only on the full load. Each manufacturer flag is set when any
        ' non-excluded game's lower-cased manufacturer contains the given text. 'william' also
        ' covers 'Williams'. Each loop stops at its first hit.
        If UBound(MasterGameList) < 0 Then
            HasBally = False
            HasGottlieb = False
            HasWilliams = False
            HasStern = False
            For game_index As Integer = 0 To UBound(GameList)
                If InStr(LCase(GameList(game_index).Manufacturer), "bally") > 0 AndAlso Not GameList(game_index).Excluded Then
                    HasBally = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If InStr(LCase(GameList(game_index).Manufacturer), "gottlieb") > 0 AndAlso Not GameList(game_index).Excluded Then
                    HasGottlieb = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If InStr(LCase(GameList(game_index).Manufacturer), "william") > 0 AndAlso Not GameList(game_index).Excluded Then
                    HasWilliams = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If InStr(LCase(GameList(game_index).Manufacturer), "stern") > 0 AndAlso Not GameList(game_index).Excluded Then
                    HasStern = True
                    Exit For
                End If
            Next
            ' Unlike the manufacturer flags, the decade flags below also count excluded games.
            HasSeventiesGame = False
            HasEightiesGame = False
            HasNinetiesGame = False
            HasTwoThousandsGame = False
            For game_index As Integer = 0 To UBound(GameList)
                ' The decade flags look only at four-character years. The third character picks
                ' the 1970s, 1980s or 1990s, and a "20" prefix marks the 2000s. For example,
                ' "1987" sets HasEightiesGame.
                If Len(GameList(game_index).Year) = 4 AndAlso Mid(GameList(game_index).Year, 3, 1) = "7" Then
                    HasSeventiesGame = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If Len(GameList(game_index).Year) = 4 AndAlso Mid(GameList(game_index).Year, 3, 1) = "8" Then
                    HasEightiesGame = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If Len(GameList(game_index).Year) = 4 AndAlso Mid(GameList(game_index).Year, 3, 1) = "9" Then
                    HasNinetiesGame = True
                    Exit For
                End If
            Next
            For game_index As Integer = 0 To UBound(GameList)
                If Len(GameList(game_index).Year) = 4 AndAlso Mid(GameList(game_index).Year, 1, 2) = "20" Then
                    HasTwoThousandsGame = True
                    Exit For
                End If
            Next

            ' SystemNames and OverlayImages share the Databases indexes. Only in OverlayMode 1 or
            ' 3 are the lower-cased names stored and each logo loaded from System Overlay
            ' Logos\<name>.png; otherwise overlay_size stays 0. At most indexes 0 to 50 are kept:
            ' reaching index 51 trims both arrays to 50 and ends the loop.
            ReDim SystemNames(UBound(Databases))
            ReDim OverlayImages(UBound(Databases))
            Dim overlay_size As Long = 0L
            If OverlayMode = 1 Or OverlayMode = 3 Then
                For sys As Integer = 0 To UBound(Databases)
                    Dim sys_name As String = LCase(Databases(sys).systemname)
                    SystemNames(sys) = sys_name
                    If sys > 50 Then
                        ReDim Preserve SystemNames(50)
                        ReDim Preserve OverlayImages(50)
                        Exit For
                    End If
                    If TryLoadDirectoryIndex(AppPaths.AppPath & "\Media\System Overlay Logos\" & sys_name & ".png") Then
                        OverlayImages(sys) = LoadBitmapFile(AppPaths.AppPath & "\Media\System Overlay Logos\" & sys_name & ".png")
                        Dim logo_info As New IO.FileInfo(AppPaths.AppPath & "\Media\System Overlay Logos\" & sys_name & ".png")
                        ' overlay_size adds up the byte lengths of the logos actually loaded. It
                        ' serves as the fingerprint that decides whether the wheel cache is still
                        ' valid.
                        overlay_size += logo_info.Length
                    Else
                        OverlayImages(sys) = Nothing
                    End If
                Next
            End If

            ' When the summed size differs from the value saved under
            ' Internal/LastWheelCacheMatchSize2, every file in WheelCacheFolder is deleted and the
            ' new sum is saved. Files that cannot be deleted are skipped. Example: replacing a
            ' 10,000-byte logo with a 12,000-byte one changes the sum and clears the cache. A swap
            ' that keeps the total size leaves the cache in place.
            If overlay_size <> ConfigReader.ReadLong("Internal", "LastWheelCacheMatchSize2", 0L) Then
                Dim cache_files() As String = GetAllFiles(WheelCacheFolder)
                For Each cache_file As String In cache_files
                    Try
                        IO.File.Delete(cache_file)
                    Catch
                    End Try
                Next
                ConfigReader.WriteLong("Internal", "LastWheelCacheMatchSize2", overlay_size)
            End If

            ' Artwork matching runs while the overlay bitmaps are still loaded. The bitmaps are
            ' disposed immediately after this call.
            If match_artwork Then
                MatchTableArtwork(False)
            End If

            ' Each loaded overlay bitmap is disposed and its slot cleared. The array is then
            ' emptied, so overlays live only for the duration of this block.
            If OverlayImages IsNot Nothing Then
                For img As Integer = 0 To UBound(OverlayImages)
                    If OverlayImages(img) IsNot Nothing Then
                        OverlayImages(img).Dispose()
                        OverlayImages(img) = Nothing
                    End If
                Next
            End If
            ReDim OverlayImages(-1)

            ' Statistics are loaded only when the filtered list is not empty. StatsFileVersion is
            ' read first, defaulting to 1 when the key is absent.
            If UBound(GameList) >= 0 Then
                ReDim MasterGameList(UBound(GameList))
                LogMessage("Loading Game Statistics and Scores")
                StatsFileVersion = StatsStore.ReadInt("General", "Version", 1)
                ' StatsFileDate defaults to two years before now. It is replaced by the stats file's
                ' last write time when that file exists.
                StatsFileDate = DateAdd(DateInterval.Year, -2, Now)
                If FileExistsAt(StatsStore.FilePath) Then
                    Dim stats_info As New IO.FileInfo(StatsStore.FilePath)
                    If Date.Compare(stats_info.LastWriteTime, Date.MinValue) <> 0 Then
                        StatsFileDate = stats_info.LastWriteTime
                    End If
                End If
                ' LoadGameStats is called for every index of GameList before GameList is copied
                ' into MasterGameList.
                For game_index As Integer = 0 To UBound(GameList)
                    LoadGameStats(game_index, False, True)
                Next
                ' A stats file older than version 2 is stamped as version 2 and saved. It is then
                ' reloaded, marked dirty and saved again, and the field is set to 2 so the upgrade
                ' runs once. A file already at version 2 or later is saved a single time.
                If StatsFileVersion < 2 Then
                    StatsStore.WriteInt("General", "Version", 2)
                    StatsStore.SaveToFile()
                    StatsStore.Load()
                    StatsStore.IsDirty = True
                    StatsStore.SaveToFile()
                    StatsFileVersion = 2
                Else
                    StatsStore.SaveToFile()
                End If
                ' The master copy is taken from GameList as it stands here: after the filters
                ' above and before the group and table-video filters below. IsSystem is then
                ' cleared on every master entry.
                Array.Copy(GameList, MasterGameList, UBound(GameList) + 1)
                For game_index As Integer = 0 To UBound(GameList)
                    MasterGameList(game_index).IsSystem = False
                Next
            End If
        End If

        ' With no category selected, games that belong to a Group are hidden, leaving only
        ' ungrouped entries. With a category selected, this step is skipped, because the category
        ' filter above already chose the group members.
        If category = "" AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).Group = "" Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next

            If TempCount1 >= 0 Then
                ReDim Preserve GameList(TempCount1)
            Else
                ReDim GameList(-1)
            End If
        End If

        ' When RequireTableVideo is set, only entries with a non-empty TableVideo path remain. If
        ' none has one, ReDim Preserve to -1 leaves the list empty.
        If RequireTableVideo AndAlso UBound(GameList) > 0 Then
            Dim unfiltered_games(UBound(GameList)) As GameEntry
            Array.Copy(GameList, unfiltered_games, UBound(GameList) + 1)
            Dim TempCount1 As Integer = -1
            ReDim GameList(UBound(GameList))
            For source_index As Integer = 0 To UBound(unfiltered_games)
                If unfiltered_games(source_index).TableVideo <> "" Then
                    TempCount1 += 1
                    GameList(TempCount1) = unfiltered_games(source_index)
                End If
            Next
            ReDim Preserve GameList(TempCount1)
        End If

        ' GameCount is the real number of entries, taken before the list is sorted and repeated
        ' below. With exactly one entry, ProgressValue advances by one ProgressStep.
        GameCount = UBound(GameList) + 1
        If GameCount = 1 Then
            ProgressValue += ProgressStep
        End If

        ' The list is sorted once, then doubled by appending a copy of itself until UBound reaches
        ' 180. Example: 5 entries grow through UBounds 9, 19, 39, 79, 159 and 319.
        If UBound(GameList) >= 0 Then
            Dim last_index As Integer = UBound(GameList)
            SortListEntries()
            Do While UBound(GameList) < 180
                last_index = UBound(GameList)
                ReDim Preserve GameList(UBound(GameList) + 1 + UBound(GameList))
                For game_index As Integer = 0 To last_index
                    GameList(last_index + game_index + 1) = GameList(game_index)
                Next
            Loop
            ' This single pass doubles the list once more. Continuing the example, UBound 319
            ' becomes 639, which is 640 entries, or 128 copies of the 5 games.
            For pass As Integer = 1 To 1
                last_index = UBound(GameList)
                ReDim Preserve GameList(UBound(GameList) + 1 + UBound(GameList))
                For game_index As Integer = 0 To last_index
                    GameList(last_index + game_index + 1) = GameList(game_index)
                Next
            Next
            ' Every entry, original or repeated, has its WheelBitmap cleared, so the wheel starts
            ' with no bitmaps attached to any position.
            For game_index As Integer = 0 To UBound(GameList)
                GameList(game_index).WheelBitmap = Nothing
            Next
        End If

        ' DisplayList is sized to the repeated list, not to GameCount, so both arrays have the
        ' same bounds. With no games, both end up empty.
        ReDim DisplayList(UBound(GameList))

    End Sub

End Class
