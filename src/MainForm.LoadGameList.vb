' Builds the form's game list. On the first call it reads every enabled system database, plus the
' custom list XMLs and filter INIs stored beside them, and records each loaded system in alSystem
' with its default media. Later calls skip all file reading and start from a copy of the cached
' alSysGameList. The working array gameList then passes through a fixed chain of filters driven by
' the arguments and an optional filter INI, and each filter compacts its survivors to the front.
' Only during the initial load are the manufacturer and decade flags set, overlay logos measured
' to decide whether the wheel cache folder is emptied, game statistics loaded and the cache
' filled. Finally the list is sorted, repeated until it is long enough, and DisplayList is sized
' to its padded length.
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds gameList on every call and leaves it filtered, sorted and padded. Empty strings,
    ''' False and 0 switch their filters off. sSystemSelection "||ALLSYS||" replaces the tables with
    ''' one entry per system. sFilterFile names an INI whose [Filter] section drives the first
    ''' filter. matchArtwork is acted on only during the initial load. The order of the filter
    ''' blocks matters, because the cache is filled partway through, after some filters have already
    ''' run and before others.
    ''' </summary>
    Private Sub LoadGameList(ByVal sYearFilter As String, ByVal sManufacturerFilter As String, ByVal sCategoryFilter As String, ByVal bFavoritesOnly As Boolean, ByVal bMostPlayed As Boolean, ByVal bRecentlyPlayed As Boolean, ByVal iRatingFilter As Integer, ByVal sSystemSelection As String, ByVal matchArtwork As Boolean, ByVal bRecentlyAdded As Boolean, ByVal sFilterFile As String)

        ' CurrentFilterText and CurrentSortKey are cleared before the arguments are copied into
        ' form fields, which keep the values of the most recent call.
        CurrentFilterText = ""
        CurrentSortKey = ""

        ' CategoryFilter receives the caller's spelling here. The parameter sCategoryFilter is
        ' later replaced by its ToLowerCase form, but only when the category filter branch runs.
        YearPrefixFilter = sYearFilter
        ManufacturerFilter = sManufacturerFilter
        CategoryFilter = sCategoryFilter
        FavoritesOnly = bFavoritesOnly
        MostPlayedOnly = bMostPlayed
        RecentlyPlayedOnly = bRecentlyPlayed
        RecentlyAddedOnly = bRecentlyAdded
        SelectedRating = iRatingFilter
        SystemFilter = sSystemSelection
        FilterFilePath = sFilterFile
        ' ListLoaded is set before any loading or filtering happens, so it is already True while
        ' the rest of this method runs.
        ListLoaded = True
        ' Defaults for when no filter INI is given or a key is missing: a year range of 0 to 50000
        ' and "*" for the four patterns, which the INI filter treats as match-all.
        Dim iYearFrom As Integer = 0
        Dim iYearTo As Integer = 50000
        Dim lpszFile As String = "*"
        Dim lpszDescription As String = "*"
        Dim lpszCategory As String = "*"
        Dim lpszManufacturer As String = "*"
        Dim sFilterSystem As String = ""
        Dim sFilterPlayer As String = ""
        Dim sFilterRating As String = ""
        Dim sFilterDateAdded As String = ""
        ' The INI is read only when a path is given and the file exists. Otherwise sFilterSystem
        ' stays empty, the whole INI filter block further down is skipped, and the year and
        ' pattern defaults have no effect.
        If TextCompare.Compare(sFilterFile, "", False) <> 0 Then
            If FileExistsAt(sFilterFile) Then
                Dim ini As New IniFile(sFilterFile)
                ' System and the four patterns are passed through ToLowerCase because the filter
                ' compares them with lowered entry fields. The literal "all systems" test below
                ' relies on this, so an INI value written in any case matches it.
                sFilterSystem = StringHelper2.ToLowerCase(ini.GetString("Filter", "System", ""))
                iYearFrom = ini.GetInt("Filter", "Year_From", 0)
                iYearTo = ini.GetInt("Filter", "Year_To", 5000)
                lpszFile = StringHelper2.ToLowerCase(ini.GetString("Filter", "File", "*"))
                lpszDescription = StringHelper2.ToLowerCase(ini.GetString("Filter", "Description", "*"))
                lpszManufacturer = StringHelper2.ToLowerCase(ini.GetString("Filter", "Manufacturer", "*"))
                lpszCategory = StringHelper2.ToLowerCase(ini.GetString("Filter", "category", "*"))
                ' The IniFile is released as soon as its values are copied into locals; nothing
                ' below reads it again.
                ini.Release()
                ini = Nothing
            End If
        End If
        LastMessage = ""

        ' Before gameList is emptied, each entry's WheelBitmap, padded copies included, is passed
        ' to DisposeAndClear. Bitmaps held by the previous list are released here rather than
        ' simply dropped along with the array.
        Dim lastGameIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(gameList)
        For i As Integer = 0 To lastGameIndex
            DisposeAndClear(gameList(i).WheelBitmap)
        Next
        ReDim gameList(-1)

        ' Folders for per-system underlay and overlay art. The file name inside is the system's
        ' display name plus an extension.
        Dim lpszSystemUnderlayDir As String = AppPaths.BasePath & "\Media\System Underlays\"
        Dim lpszSystemOverlayDir As String = AppPaths.BasePath & "\Media\System Overlays\"

        ' An empty alSysGameList means no full load has produced a cached list, so every database
        ' is read from disk. Otherwise the Else branch copies the cache and no file loading
        ' happens. The cache is filled further down only when the loaded list is non-empty, so a
        ' load that ends with no entries repeats this branch on the next call.
        If StringHelper2.BackwardsCompatibleArrayBound(alSysGameList) < 0 Then

            ' Start time for the load duration reported once every database, custom list and
            ' filter INI has been read.
            Dim tickcount1 As Integer = Environment.TickCount
            ' alSystem is rebuilt from nothing on each full load. Entries are appended in a fixed
            ' order: first the four systems whose Enabled flag defaults to false, then the three
            ' that default to true, then System_1 to System_60. Each is appended only if its flag
            ' is true and its main XML at Databases\<name>\<name>.xml exists.
            ReDim alSystem(-1)

            'check database enabl flags and load
            If ToBool(ConfigStore.GetString("Zaccaria", "Enabled", "false")) Then
                ' The first four systems are read through ReadGamelistFromXML with eight
                ' arguments. Their display name and folder name are the same string, and
                ' sSectionName is that string lowered.
                If FileExistsAt(AppPaths.BasePath & "\Databases\Zaccaria\Zaccaria.xml") Then
                    ShowStatus("Loading Database: Zaccaria")
                    ' For a main database the fifth argument is empty and the last is False. The
                    ' custom-list reads further down pass the XML's base name in the fifth slot,
                    ' end the sixth argument with that name instead of the system name, and pass
                    ' True last.
                    ReadGamelistFromXML(AppPaths.BasePath & "\Databases\Zaccaria\Zaccaria.xml", "Zaccaria", "Zaccaria", False, "", "Zaccaria\Zaccaria", True, False)
                    ' Grows alSystem by one slot and fills the new last slot. The code treats a
                    ' bound below 0 as empty, so after the ReDim to -1 above the first system
                    ' lands at index 0 and each later one at the next index.
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Zaccaria"
                    ' Every assignment to sSectionName in this method goes through ToLowerCase, so
                    ' lookups against it must use lowered text.
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("Zaccaria")

                    ' The underlay is searched as .gif, then .apng, then .png, and the first file
                    ' found wins. When none exists, underlay_image is left unset. The overlay below
                    ' follows the same order.
                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' Same steps as the block above for the second system that defaults to disabled. Its
            ' section name is the lowered display name, space included.
            If ToBool(ConfigStore.GetString("PinballFX2", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\Pinball FX2\Pinball FX2.xml") Then
                    ShowStatus("Loading Database: Pinball FX2")
                    ReadGamelistFromXML(AppPaths.BasePath & "\Databases\Pinball FX2\Pinball FX2.xml", "Pinball FX2", "Pinball FX2", False, "", "Pinball FX2\Pinball FX2", True, False)
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Pinball FX2"
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("Pinball FX2")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' Third system that defaults to disabled, handled exactly like the two before it.
            If ToBool(ConfigStore.GetString("PinballFX3", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\Pinball FX3\Pinball FX3.xml") Then
                    ShowStatus("Loading Database: Pinball FX3")
                    ReadGamelistFromXML(AppPaths.BasePath & "\Databases\Pinball FX3\Pinball FX3.xml", "Pinball FX3", "Pinball FX3", False, "", "Pinball FX3\Pinball FX3", True, False)
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Pinball FX3"
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("Pinball FX3")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' Fourth system that defaults to disabled, handled the same way.
            If ToBool(ConfigStore.GetString("PinballArcade", "Enabled", "false")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\Pinball Arcade\Pinball Arcade.xml") Then
                    ShowStatus("Loading Database: Pinball Arcade")
                    ReadGamelistFromXML(AppPaths.BasePath & "\Databases\Pinball Arcade\Pinball Arcade.xml", "Pinball Arcade", "Pinball Arcade", False, "", "Pinball Arcade\Pinball Arcade", True, False)
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Pinball Arcade"
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("Pinball Arcade")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' The next three systems default to enabled and go through LoadDatabaseFile, which
            ' takes six arguments. The second argument is the section-style name without a space,
            ' and the third is the display name that names the folders.
            If ToBool(ConfigStore.GetString("FuturePinball", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\Future Pinball\Future Pinball.xml") Then
                    ShowStatus("Loading Database: Future Pinball")
                    LoadDatabaseFile(AppPaths.BasePath & "\Databases\Future Pinball\Future Pinball.xml", "FuturePinball", "Future Pinball", False, "", "Future Pinball\Future Pinball")
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Future Pinball"
                    ' sSystemDisplayName holds the folder and media name, with a space. sSectionName holds the
                    ' config section name, without a space. Both are kept on every system entry
                    ' because later code looks things up by each of them.
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("FuturePinball")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' Second system that defaults to enabled. Its section-style name and display name
            ' differ only by the space, as in the block above.
            If ToBool(ConfigStore.GetString("VisualPinball", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\Visual Pinball\Visual Pinball.xml") Then
                    ShowStatus("Loading Database: Visual Pinball")
                    LoadDatabaseFile(AppPaths.BasePath & "\Databases\Visual Pinball\Visual Pinball.xml", "VisualPinball", "Visual Pinball", False, "", "Visual Pinball\Visual Pinball")
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "Visual Pinball"
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("VisualPinball")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If
            ' Third system that defaults to enabled. Here the section-style name and the display
            ' name are the same string.
            If ToBool(ConfigStore.GetString("MFME", "Enabled", "true")) Then
                If FileExistsAt(AppPaths.BasePath & "\Databases\MFME\MFME.xml") Then
                    ShowStatus("Loading Database: MFME")
                    LoadDatabaseFile(AppPaths.BasePath & "\Databases\MFME\MFME.xml", "MFME", "MFME", False, "", "MFME\MFME")
                    ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)
                    Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    alSystem(newSystemIndex).sSystemDisplayName = "MFME"
                    alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("MFME")

                    If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If

                    If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                    ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                        alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                    End If
                End If
            End If

            '20021006 cycle thru the systems in gamelist.ini
            For systemNumber As Integer = 1 To 60 'MaxDBCount
                ' Numbered systems come from config sections System_1 to System_60. A section is
                ' used only when Enabled is true, Name is non-empty and
                ' Databases\<Name>\<Name>.xml exists. Gaps are allowed: a disabled System_3 does
                ' not stop System_4 from loading.
                If ToBool(ConfigStore.GetValue("System_" & systemNumber.ToString, "Enabled")) Then
                    If TextCompare.Compare(ConfigStore.GetString("System_" & systemNumber.ToString, "Name", ""), "", False) <> 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Databases\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo") & "\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo") & ".xml") Then
                            ShowStatus("Loading Database: " & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", ""))
                            ' Unlike the named systems, the system name passed is the section name
                            ' "System_" & N, the display name is the configured Name, and the
                            ' fourth argument is True. For Name "Gamma" in System_5, the file read
                            ' is Databases\Gamma\Gamma.xml and the media path is "Gamma\Gamma".
                            LoadDatabaseFile(AppPaths.BasePath & "\Databases\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "") & "\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "") & ".xml", "System_" & systemNumber.ToString, ConfigStore.GetValue("System_" & systemNumber.ToString, "Name"), True, "", ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "") & "\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", ""))
                            ReDim Preserve alSystem(StringHelper2.BackwardsCompatibleArrayBound(alSystem) + 1)

                            Dim newSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                            ' The configured Name becomes the display name, which also names the
                            ' underlay, overlay and default media files looked up below.
                            alSystem(newSystemIndex).sSystemDisplayName = ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "")
                            ' For numbered systems sSectionName is the section name "System_" & N,
                            ' matching the system name passed to the reader above.
                            alSystem(newSystemIndex).sSectionName = StringHelper2.ToLowerCase("System_" & systemNumber.ToString)

                            If FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                                alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                            ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                                alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                            ElseIf FileExistsAt(lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                                alSystem(newSystemIndex).underlay_image = lpszSystemUnderlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                            End If

                            If FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif") Then
                                alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".gif"
                            ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng") Then
                                alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".apng"
                            ElseIf FileExistsAt(lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png") Then
                                alSystem(newSystemIndex).overlay_image = lpszSystemOverlayDir & alSystem(newSystemIndex).sSystemDisplayName & ".png"
                            End If
                        End If
                    End If
                End If
            Next systemNumber

            ' Default media is resolved once per system, and only systems with a non-empty sSystemDisplayName
            ' get it.
            Dim lastSystemIndex As Integer = StringHelper2.BackwardsCompatibleArrayBound(alSystem)
            ' Walks every system appended above.
            For databaseIndex As Integer = 0 To lastSystemIndex
                If TextCompare.Compare(alSystem(databaseIndex).sSystemDisplayName, "", False) <> 0 Then

                    ' In Visual Basic, Not binds tighter than And, which binds tighter than Or.
                    ' The horizontal video is used when DesktopMode is set, or when neither
                    ' desktop mode is on and the first display orientation is 0.
                    If DesktopMode Or Not (DisplayConfig.DesktopMode Or DisplayConfig.ForceDesktop) And DisplayConfig.FirstDisplayOrientation = 0 Then
                        ' CheckForMedia looks for "No Table_Horiz" or "No Table" in the system's
                        ' Default Videos folder with .mp4 or .f4v. The result is stored even when
                        ' empty, and the next step tests for that.
                        alSystem(databaseIndex).sTableVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No Table_Horiz", "No Table_Horiz", ".mp4;.f4v", True)
                    Else
                        alSystem(databaseIndex).sTableVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No Table", "No Table", ".mp4;.f4v", True)
                    End If


                    ' An empty result falls back to a still image of the same name in Default
                    ' Images, .apng or .png, chosen by the same orientation test. The image path
                    ' also goes into sTableVideo, so that field can hold either a video or an
                    ' image.
                    If TextCompare.Compare(alSystem(databaseIndex).sTableVideo, "", False) = 0 Then
                        If DesktopMode Or Not (DisplayConfig.DesktopMode Or DisplayConfig.ForceDesktop) And DisplayConfig.FirstDisplayOrientation = 0 Then
                            alSystem(databaseIndex).sTableVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images", "No Table_Horiz", "No Table_Horiz", ".apng;.png", True)
                        Else
                            alSystem(databaseIndex).sTableVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images", "No Table", "No Table", ".apng;.png", True)
                        End If
                    End If

                    ' Back glass tries a video first, then No Back Glass.apng, then No Back
                    ' Glass.png. Each fallback runs only while the field is still empty, so the
                    ' first existing file wins. Example: with no video and no .apng but a .png
                    ' present, sBackGlassVideo ends up holding the .png path.
                    alSystem(databaseIndex).sBackGlassVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No Back Glass", "No Back Glass", ".mp4;.f4v", True)
                    If TextCompare.Compare(alSystem(databaseIndex).sBackGlassVideo, "", False) = 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.apng") Then
                            alSystem(databaseIndex).sBackGlassVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.apng"
                        Else
                            If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.png") Then
                                alSystem(databaseIndex).sBackGlassVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.png"
                            End If
                        End If
                    End If

                    ' sBackGlassImage is set independently of the video search and only from the
                    ' .png. In the example above, both fields therefore hold the same .png path.
                    ' If the .png is missing, the field is not assigned here.
                    If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.png") Then
                        alSystem(databaseIndex).sBackGlassImage = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Back Glass.png"
                    End If

                    ' Topper media uses the same order as the back glass: video, then No
                    ' Topper.apng, then No Topper.png.
                    alSystem(databaseIndex).sTopperVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No Topper", "No Topper", ".mp4;.f4v", True)
                    If TextCompare.Compare(alSystem(databaseIndex).sTopperVideo, "", False) = 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.apng") Then
                            alSystem(databaseIndex).sTopperVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.apng"
                        Else
                            If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.png") Then
                                alSystem(databaseIndex).sTopperVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.png"
                            End If
                        End If
                    End If

                    ' sTopperImage likewise comes only from the .png and is set whether or not a
                    ' topper video was found.
                    If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.png") Then
                        alSystem(databaseIndex).sTopperImage = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No Topper.png"
                    End If

                    ' DMD media follows the same video, .apng, .png order with the No DMD files.
                    alSystem(databaseIndex).sDMDVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No DMD", "No DMD", ".mp4;.f4v", True)
                    If TextCompare.Compare(alSystem(databaseIndex).sDMDVideo, "", False) = 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.apng") Then
                            alSystem(databaseIndex).sDMDVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.apng"
                        Else
                            If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.png") Then
                                alSystem(databaseIndex).sDMDVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.png"
                            End If
                        End If
                    End If

                    ' sDMDImage is the .png only, independent of what sDMDVideo received.
                    If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.png") Then
                        alSystem(databaseIndex).sDMDImage = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No DMD.png"
                    End If

                    ' The real DMD search also accepts .avi. Unlike the fields above it has no
                    ' separate image field, so an image fallback is stored in sRealDMDVideo
                    ' itself.
                    alSystem(databaseIndex).sRealDMDVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No real dmd", "No real dmd", ".mp4;.f4v;.avi", True)
                    If TextCompare.Compare(alSystem(databaseIndex).sRealDMDVideo, "", False) = 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd.apng") Then
                            alSystem(databaseIndex).sRealDMDVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd.apng"
                        Else
                            If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd.png") Then
                                alSystem(databaseIndex).sRealDMDVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd.png"
                            End If
                        End If
                    End If

                    ' The colour variant is searched exactly like the real DMD, but under the name
                    ' No real dmd color.
                    alSystem(databaseIndex).sRealDMDColorVideo = CheckForMedia(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Videos", "No real dmd color", "No real dmd color", ".mp4;.f4v;.avi", True)
                    If TextCompare.Compare(alSystem(databaseIndex).sRealDMDColorVideo, "", False) = 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd color.apng") Then
                            alSystem(databaseIndex).sRealDMDColorVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd color.apng"
                        Else
                            If FileExistsAt(AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd color.png") Then
                                alSystem(databaseIndex).sRealDMDColorVideo = AppPaths.BasePath & "\Media\" & alSystem(databaseIndex).sSystemDisplayName & "\Default Images\No real dmd color.png"
                            End If
                        End If
                    End If
                End If
            Next

            ' filtered db
            Dim lastCustomListIndex As Integer = -1
            Dim maxFilterDatabases As Integer = 4
            maxFilterDatabases = 700
            ' lpszCustomFilterGameList collects the full paths of filter INIs whose [Filter]
            ' System is non-empty, across every folder scanned below. It is emptied first so a
            ' reload does not keep paths from an earlier load.
            ReDim lpszCustomFilterGameList(-1)
            ' Databases\All Systems is scanned for filter INIs only. Its XML files are not loaded,
            ' and no Enabled flag gates this folder.
            Dim sAllSystemsINIPath As String = AppPaths.BasePath & "\Databases\All Systems"
            If DirExists(sAllSystemsINIPath) Then
                Dim aCustomFilterFilesAllSystems() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\All Systems", "*.ini")
                For Each sCustomFilterFile As String In aCustomFilterFilesAllSystems
                    ' get the ini file name
                    Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                    ' lastCustomListIndex is a single counter shared by custom XMLs and filter
                    ' INIs in every folder. A file is considered only while the counter is below
                    ' maxFilterDatabases. With 700, a file found at 699 passes and moves the
                    ' counter to 700, and every later file in any folder is skipped without a
                    ' message.
                    If lastCustomListIndex < maxFilterDatabases Then
                        Dim iniFilterFile As New IniFile(sCustomFilterFile)

                        ' An INI counts as a filter only when its [Filter] System value is
                        ' non-empty. Other INIs are opened, released and ignored without using a
                        ' counter slot.
                        If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                            lastCustomListIndex += 1
                            ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                            ShowStatus("Loading Custom Filter Database: " & fileName)
                            ' The new last slot receives the INI's full path; none of its values
                            ' are kept at this point.
                            lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                        End If
                        ' Release runs whether or not the INI was accepted, so no reader stays
                        ' open across iterations.
                        iniFilterFile.Release()
                        iniFilterFile = Nothing
                    End If
                Next

            End If

            Dim sMFMEDBPath As String = AppPaths.BasePath & "\Databases\MFME"
            ' Custom lists for the third enabled-by-default system: the folder must exist and the
            ' flag must be true. Every other XML in the folder is loaded as an extra list for that
            ' system, and no alSystem entry is added for it. The folder's filter INIs are
            ' collected afterwards.
            If DirExists(sMFMEDBPath) Then
                If ToBool(ConfigStore.GetString("MFME", "Enabled", "true")) Then
                    Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\MFME", "*.xml")
                    For Each sCustomLoadFile As String In aCustomLoadFiles
                        ' load the custom gamelist like a system
                        ' get the xml file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                        ' The XML named after the system itself was already loaded as the main
                        ' database, so it is skipped here. Names are compared after ToLowerCase.
                        If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("MFME"), False) <> 0 Then
                            ' The counter advances and the name is recorded before
                            ' ReadGamelistFromXML is called, whatever the read produces.
                            If lastCustomListIndex < maxFilterDatabases Then
                                lastCustomListIndex += 1
                                ' CustomDatabaseNames is written by index with no ReDim here. It
                                ' must already have room for index maxFilterDatabases before this
                                ' runs. Filter INIs also advance the counter but never write to
                                ' this array, so their indices stay Nothing here.
                                CustomDatabaseNames(lastCustomListIndex) = fileName
                                ShowStatus("Loading Custom Database: " & fileName)
                                ' The fifth argument carries the custom list's base name, and the
                                ' media path is the system folder followed by that name.
                                ReadGamelistFromXML(sCustomLoadFile, "MFME", "MFME", False, fileName, "MFME\" & fileName, True, True)
                            End If
                        End If
                    Next

                    ' Filter INIs are scanned after the XMLs of the same folder, so they receive
                    ' later counter values.
                    Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\MFME", "*.ini")
                    For Each sCustomFilterFile As String In aCustomFilterFiles
                        ' get the ini file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                        ' Past the cap, an INI is not even opened.
                        If lastCustomListIndex < maxFilterDatabases Then
                            Dim iniFilterFile As New IniFile(sCustomFilterFile)

                            If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                lastCustomListIndex += 1
                                ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                ShowStatus("Loading Custom Filter Database: " & fileName)
                                lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                            End If
                            iniFilterFile.Release()
                            iniFilterFile = Nothing
                        End If
                    Next
                End If
            End If

            Dim sZaccariaDBPath As String = AppPaths.BasePath & "\Databases\Zaccaria"
            ' Custom lists and filter INIs for the first system that defaults to disabled. This
            ' follows the same steps, and the main XML named after the system is skipped.
            If DirExists(sZaccariaDBPath) Then
                If ToBool(ConfigStore.GetString("Zaccaria", "Enabled", "false")) Then
                    Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Zaccaria", "*.xml")
                    For Each sCustomLoadFile As String In aCustomLoadFiles
                        ' load the custom gamelist like a system
                        ' get the xml file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                        If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Zaccaria"), False) <> 0 Then
                            If lastCustomListIndex < maxFilterDatabases Then
                                lastCustomListIndex += 1
                                CustomDatabaseNames(lastCustomListIndex) = fileName
                                ShowStatus("Loading Custom Database: " & fileName)
                                ReadGamelistFromXML(sCustomLoadFile, "Zaccaria", "Zaccaria", False, fileName, "Zaccaria\" & fileName, True, True)
                            End If
                        End If
                    Next

                    Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Zaccaria", "*.ini")
                    For Each sCustomFilterFile As String In aCustomFilterFiles
                        ' get the ini file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                        If lastCustomListIndex < maxFilterDatabases Then
                            Dim iniFilterFile As New IniFile(sCustomFilterFile)
                            If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                lastCustomListIndex += 1
                                ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                ShowStatus("Loading Custom Filter Database: " & fileName)
                                lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                            End If
                            iniFilterFile.Release()
                            iniFilterFile = Nothing
                        End If
                    Next
                End If
            End If

            Dim sPinballFX2DBPath As String = AppPaths.BasePath & "\Databases\Pinball FX2"
            ' Same pattern for the second disabled-by-default system's folder.
            If DirExists(sPinballFX2DBPath) Then
                If ToBool(ConfigStore.GetString("PinballFX2", "Enabled", "false")) Then
                    Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball FX2", "*.xml")
                    For Each sCustomLoadFile As String In aCustomLoadFiles
                        ' load the custom gamelist like a system
                        ' get the xml file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                        If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Pinball FX2"), False) <> 0 Then
                            If lastCustomListIndex < maxFilterDatabases Then
                                lastCustomListIndex += 1
                                CustomDatabaseNames(lastCustomListIndex) = fileName
                                ShowStatus("Loading Custom Database: " & fileName)
                                ReadGamelistFromXML(sCustomLoadFile, "Pinball FX2", "Pinball FX2", False, fileName, "Pinball FX2\" & fileName, True, True)
                            End If
                        End If
                    Next

                    Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball FX2", "*.ini")
                    For Each sCustomFilterFile As String In aCustomFilterFiles
                        ' get the ini file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                        If lastCustomListIndex < maxFilterDatabases Then
                            Dim iniFilterFile As New IniFile(sCustomFilterFile)
                            If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                lastCustomListIndex += 1
                                ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                ShowStatus("Loading Custom Filter Database: " & fileName)
                                lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                            End If
                            iniFilterFile.Release()
                            iniFilterFile = Nothing
                        End If
                    Next
                End If
            End If

            Dim sPinballFX3DBPath As String = AppPaths.BasePath & "\Databases\Pinball FX3"
            ' Same pattern for the third disabled-by-default system's folder.
            If DirExists(sPinballFX3DBPath) Then
                If ToBool(ConfigStore.GetString("PinballFX3", "Enabled", "false")) Then
                    Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball FX3", "*.xml")
                    For Each sCustomLoadFile As String In aCustomLoadFiles
                        ' load the custom gamelist like a system
                        ' get the xml file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                        If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Pinball FX3"), False) <> 0 Then
                            If lastCustomListIndex < maxFilterDatabases Then
                                lastCustomListIndex += 1
                                CustomDatabaseNames(lastCustomListIndex) = fileName
                                ShowStatus("Loading Custom Database: " & fileName)
                                ReadGamelistFromXML(sCustomLoadFile, "Pinball FX3", "Pinball FX3", False, fileName, "Pinball FX3\" & fileName, True, True)
                            End If
                        End If
                    Next

                    Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball FX3", "*.ini")
                    For Each sCustomFilterFile As String In aCustomFilterFiles
                        ' get the ini file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                        If lastCustomListIndex < maxFilterDatabases Then
                            Dim iniFilterFile As New IniFile(sCustomFilterFile)
                            If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                lastCustomListIndex += 1
                                ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                ShowStatus("Loading Custom Filter Database: " & fileName)
                                lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                            End If
                            iniFilterFile.Release()
                            iniFilterFile = Nothing
                        End If
                    Next
                End If
            End If

            ' Here the Enabled flag is tested before the folder, the reverse of the blocks above.
            ' Only the order of the two tests differs.
            If ToBool(ConfigStore.GetString("PinballArcade", "Enabled", "False")) Then
                Dim sPinballArcadeDBPath As String = AppPaths.BasePath & "\Databases\Pinball Arcade"
                If DirExists(sPinballArcadeDBPath) Then
                    Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball Arcade", "*.xml")
                    For Each sCustomLoadFile As String In aCustomLoadFiles
                        ' load the custom gamelist like a system
                        ' get the xml file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                        If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Pinball Arcade"), False) <> 0 Then
                            If lastCustomListIndex < maxFilterDatabases Then
                                lastCustomListIndex += 1
                                CustomDatabaseNames(lastCustomListIndex) = fileName
                                ShowStatus("Loading Custom Database: " & fileName)
                                ReadGamelistFromXML(sCustomLoadFile, "Pinball Arcade", "Pinball Arcade", False, fileName, "Pinball Arcade\" & fileName, True, True)
                            End If
                        End If
                    Next

                    Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Pinball Arcade", "*.ini")
                    For Each sCustomFilterFile As String In aCustomFilterFiles
                        ' get the ini file name
                        Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                        If lastCustomListIndex < maxFilterDatabases Then
                            Dim iniFilterFile As New IniFile(sCustomFilterFile)

                            If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                lastCustomListIndex += 1
                                ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                ShowStatus("Loading Custom Filter Database: " & fileName)
                                lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                            End If
                            iniFilterFile.Release()
                            iniFilterFile = Nothing
                        End If
                    Next

                End If
            End If

            Dim sFuturePinballDBPath As String = AppPaths.BasePath & "\Databases\Future Pinball"
            ' In this block and the next, no Enabled flag is read; the folder's existence alone
            ' decides whether its custom XMLs and filter INIs are processed. The lists load under
            ' the section-style system name with the spaced display name.
            If DirExists(sFuturePinballDBPath) Then
                Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Future Pinball", "*.xml")
                For Each sCustomLoadFile As String In aCustomLoadFiles

                    ' load the custom gamelist like a system
                    ' get the xml file name
                    Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                    If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Future Pinball"), False) <> 0 Then
                        If lastCustomListIndex < maxFilterDatabases Then
                            lastCustomListIndex += 1
                            CustomDatabaseNames(lastCustomListIndex) = fileName
                            ShowStatus("Loading Custom Database: " & fileName)
                            ReadGamelistFromXML(sCustomLoadFile, "FuturePinball", "Future Pinball", False, fileName, "Future Pinball\" & fileName, True, True)
                        End If
                    End If

                Next

                Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Future Pinball", "*.ini")
                For Each sCustomFilterFile As String In aCustomFilterFiles
                    ' get the ini file name
                    Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                    If lastCustomListIndex < maxFilterDatabases Then
                        Dim iniFilterFile As New IniFile(sCustomFilterFile)

                        If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                            lastCustomListIndex += 1
                            ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                            ShowStatus("Loading Custom Filter Database: " & fileName)
                            lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                        End If
                        iniFilterFile.Release()
                        iniFilterFile = Nothing
                    End If
                Next

            End If

            Dim sVisualPinballDBPath As String = AppPaths.BasePath & "\Databases\Visual Pinball"
            ' Same as the block above, for the second enabled-by-default system, again without an
            ' Enabled test.
            If DirExists(sVisualPinballDBPath) Then
                Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Visual Pinball", "*.xml")
                For Each sCustomLoadFile As String In aCustomLoadFiles

                    ' load the custom gamelist like a system
                    ' get the xml file name
                    Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)
                    If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase("Visual Pinball"), False) <> 0 Then
                        If lastCustomListIndex < maxFilterDatabases Then
                            lastCustomListIndex += 1
                            CustomDatabaseNames(lastCustomListIndex) = fileName
                            ShowStatus("Loading Custom Database: " & fileName)
                            ReadGamelistFromXML(sCustomLoadFile, "VisualPinball", "Visual Pinball", False, fileName, "Visual Pinball\" & fileName, True, True)
                        End If
                    End If

                Next

                Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\Visual Pinball", "*.ini")
                For Each sCustomFilterFile As String In aCustomFilterFiles
                    ' get the ini file name
                    Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                    If lastCustomListIndex < maxFilterDatabases Then
                        Dim iniFilterFile As New IniFile(sCustomFilterFile)

                        If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                            lastCustomListIndex += 1
                            ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                            ShowStatus("Loading Custom Filter Database: " & fileName)
                            lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                        End If
                        iniFilterFile.Release()
                        iniFilterFile = Nothing
                    End If
                Next
            End If

            '20021006 cycle thru the systems in gamelist.ini
            For systemNumber As Integer = 1 To 60 'MaxDBCount
                ' A second pass over System_1 to System_60 loads their custom lists and filter
                ' INIs after every named system's, so numbered systems take the highest counter
                ' values. The same three conditions as the first pass apply, so a system whose
                ' main XML is missing gets no custom lists either.
                If ToBool(ConfigStore.GetValue("System_" & systemNumber.ToString, "Enabled")) Then
                    If TextCompare.Compare(ConfigStore.GetString("System_" & systemNumber.ToString, "Name", ""), "", False) <> 0 Then
                        If FileExistsAt(AppPaths.BasePath & "\Databases\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo") & "\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo") & ".xml") Then

                            ' load the custom gamelists in the system db folder
                            Dim aCustomLoadFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo"), "*.xml")
                            ' Every XML in the system's own folder is a candidate; the main one is
                            ' excluded by the name test below.
                            For Each sCustomLoadFile As String In aCustomLoadFiles
                                ' load the custom gamelist like a system
                                ' get the xml file name
                                Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomLoadFile)

                                ' The system's own Name.xml is skipped by comparing lowered names.
                                ' With Name "Gamma", gamma.xml is not reloaded, but "gamma
                                ' classics.xml" is loaded as a custom list.
                                If TextCompare.Compare(StringHelper2.ToLowerCase(fileName), StringHelper2.ToLowerCase(ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo")), False) <> 0 Then
                                    If lastCustomListIndex < maxFilterDatabases Then
                                        lastCustomListIndex += 1
                                        CustomDatabaseNames(lastCustomListIndex) = fileName
                                        ShowStatus("Loading Custom Database: " & fileName)
                                        Dim bVPOverride As Boolean = False
                                        Dim bFTOverride As Boolean = False
                                        ' SystemType of System_N: 1 makes the custom list load under
                                        ' the VisualPinball name, 2 under FuturePinball. Any other
                                        ' value keeps "System_" & N.
                                        Select Case ConfigStore.GetInt("System_" & systemNumber.ToString, "SystemType", 0)
                                            Case 1
                                                bVPOverride = True
                                            Case 2
                                                bFTOverride = True
                                        End Select

                                        ' Example: System_7 with SystemType 0 or no key loads its
                                        ' lists as "System_7". The display name and media path
                                        ' still come from the section's Name whatever the
                                        ' SystemType, so only the system name handed to the reader
                                        ' changes.
                                        Dim sSysNameForXMLRead As String = "System_" & systemNumber.ToString
                                        If bFTOverride Then sSysNameForXMLRead = "FuturePinball"
                                        If bVPOverride Then sSysNameForXMLRead = "VisualPinball"

                                        ReadGamelistFromXML(sCustomLoadFile, sSysNameForXMLRead, ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo"), True, fileName, ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo") & "\" & fileName, True, True)
                                    End If
                                End If

                            Next

                            ' Filter INIs in the numbered system's folder are collected exactly as
                            ' in the named-system folders, still under the shared cap.
                            Dim aCustomFilterFiles() As String = GetFilesMatching(AppPaths.BasePath & "\Databases\" & ConfigStore.GetString("System_" & systemNumber.ToString, "Name", "Galrivo"), "*.ini")
                            For Each sCustomFilterFile As String In aCustomFilterFiles
                                ' get the ini file name
                                Dim fileName As String = Path.GetFileNameWithoutExtension(sCustomFilterFile)
                                If lastCustomListIndex < maxFilterDatabases Then
                                    Dim iniFilterFile As New IniFile(sCustomFilterFile)

                                    If TextCompare.Compare(iniFilterFile.GetString("Filter", "System", ""), "", False) <> 0 Then
                                        lastCustomListIndex += 1
                                        ReDim Preserve lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList) + 1)
                                        ShowStatus("Loading Custom Filter Database: " & fileName)
                                        lpszCustomFilterGameList(StringHelper2.BackwardsCompatibleArrayBound(lpszCustomFilterGameList)) = sCustomFilterFile
                                    End If
                                    iniFilterFile.Release()
                                    iniFilterFile = Nothing
                                End If
                            Next
                        End If
                    End If
                End If
            Next systemNumber

            ' Reported once, after all main databases, custom lists and filter INIs have been
            ' read.
            ShowStatus("Initial load gamelist took: " & (Environment.TickCount - tickcount1).ToString & "ms")
            ' This trims CustomDatabaseNames to the shared counter. With no custom files the
            ' counter is still -1 and the array becomes empty. Slots left Nothing by filter INIs
            ' are kept, and Array.Sort places them first.
            ReDim Preserve CustomDatabaseNames(lastCustomListIndex)
            ' Sorting CustomDatabaseNames changes its order from load order to sort order, so its
            ' indices no longer line up with the counter values assigned above. This and the call
            ' that follows run only on a full load, never when the cache is reused.
            Array.Sort(CustomDatabaseNames)

            'show filtercats again, so we set the cur filter sel only once
            WriteListOfXMLforWatcher()

        Else
            ' Later calls reuse the cache: gameList becomes a full-length copy of alSysGameList.
            ' The filters below rebuild gameList as new arrays, so removing entries from gameList
            ' never shrinks the cache. Databases changed on disk are not re-read while the cache
            ' is non-empty.
            ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(alSysGameList))
            Array.Copy(alSysGameList, gameList, StringHelper2.BackwardsCompatibleArrayBound(alSysGameList) + 1)
        End If

        ' First filter, from the INI. An entry survives only if every test passes: its lowered
        ' SystemName equals the INI System, or that value is "all systems"; its year lies in
        ' Year_From..Year_To inclusive, or both bounds are 0; and the table name, description,
        ' classification and manufacturer each match their pattern.
        If TextCompare.Compare(sFilterSystem, "", False) <> 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                ' Every filter below has this shape: snapshot gameList into tmpGameList,
                ' reallocate gameList at the same size, and write survivors from index 0 upward,
                ' with lastKeptIndex as the last slot written. The array is then trimmed to
                ' lastKeptIndex + 1 entries, or emptied when nothing survived. Survivors keep
                ' their relative order.
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Dim yearNumber As Integer
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    yearNumber = 0
                    ' Year is parsed only when IsNumeric accepts it, and a parse failure is
                    ' swallowed; either way the year then counts as 0. Example: "1985" gives 1985.
                    ' "198x" fails IsNumeric, and "1985.5" passes IsNumeric but fails
                    ' Integer.Parse, so both give 0 and pass the range only when it starts at 0.
                    If IsNumeric(tmpGameList(i).Year) Then
                        Try
                            yearNumber = Integer.Parse(tmpGameList(i).Year)
                        Catch
                        End Try
                    End If
                    If TextCompare.Compare(sFilterSystem, StringHelper2.ToLowerCase(tmpGameList(i).SystemName), False) = 0 OrElse TextCompare.Compare(sFilterSystem, "all systems", False) = 0 Then
                        ' Example: Year_From 1980 and Year_To 1989 keep years 1980 through 1989
                        ' inclusive. Year_From 0 with Year_To 0 disables the year test entirely.
                        If (yearNumber >= iYearFrom And yearNumber <= iYearTo) OrElse (iYearFrom = 0 And iYearTo = 0) Then
                            ' A file, description, category or manufacturer pattern of "*" or
                            ' empty matches everything. Otherwise MatchesSearchExpression decides.
                            If MatchesSearchExpression(StringHelper2.ToLowerCase(tmpGameList(i).TableName), lpszFile) OrElse TextCompare.Compare(lpszFile, "*", False) = 0 OrElse TextCompare.Compare(lpszFile, "", False) = 0 Then
                                If MatchesSearchExpression(StringHelper2.ToLowerCase(tmpGameList(i).Description), lpszDescription) OrElse TextCompare.Compare(lpszDescription, "*", False) = 0 OrElse TextCompare.Compare(lpszDescription, "", False) = 0 Then
                                    If MatchesSearchExpression(StringHelper2.ToLowerCase(tmpGameList(i).classification), lpszCategory) OrElse TextCompare.Compare(lpszCategory, "*", False) = 0 OrElse TextCompare.Compare(lpszCategory, "", False) = 0 Then
                                        If MatchesSearchExpression(StringHelper2.ToLowerCase(tmpGameList(i).Manufacturer), lpszManufacturer) OrElse TextCompare.Compare(lpszManufacturer, "*", False) = 0 OrElse TextCompare.Compare(lpszManufacturer, "", False) = 0 Then
                                            lastKeptIndex += 1
                                            gameList(lastKeptIndex) = tmpGameList(i)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Trimming to lastKeptIndex drops the unused tail left by allocating gameList at
                ' full size.
                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' Year prefix filter on the raw Year text, with no parsing. Example: "198" keeps 1980
        ' through 1989, and "19" keeps every year written with a leading 19.
        If TextCompare.Compare(sYearFilter, "", False) <> 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If StringHelper2.StringBeginsWith(tmpGameList(i).Year, sYearFilter) Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next
                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If
        ' The literal "||ALLSYS||" selects the system view. Any other non-empty value is matched
        ' against each entry's SystemName in the Else branch.
        If TextCompare.Compare(sSystemSelection, "||ALLSYS||", False) = 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                ' For "||ALLSYS||" the table list is replaced by one entry per system that has a
                ' non-empty sSystemDisplayName. Fields are set directly on fresh elements after a ReDim
                ' without Preserve, which needs GameEntry to be a value type.
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(alSystem))
                ' lastKeptIndex counts only systems with a display name, so the list can end up
                ' shorter than alSystem.
                Dim lastKeptIndex As Integer = -1
                For n As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    If TextCompare.Compare(alSystem(n).sSystemDisplayName, "", False) <> 0 Then
                        lastKeptIndex += 1
                        ' Description carries the display name. The audio and video lookups below
                        ' build their folder paths from it through CleanFileName.
                        gameList(lastKeptIndex).Description = alSystem(n).sSystemDisplayName
                        ' sPBXSystem receives sSectionName, which holds the config section name:
                        ' "VisualPinball", or "System_" & N for numbered systems. sSystemName and
                        ' sDescription receive sSystemDisplayName, the folder and media name.
                        gameList(lastKeptIndex).SystemSection = alSystem(n).sSectionName
                        gameList(lastKeptIndex).SystemName = alSystem(n).sSystemDisplayName
                        ' IsSystem marks these synthetic entries. When the cache is filled during
                        ' the initial load, IsSystem is forced back to False on every cached copy.
                        gameList(lastKeptIndex).IsSystem = True
                        gameList(lastKeptIndex).WheelBitmap = Nothing
                        ' ShortName is the display name cut before the first "(" and then before
                        ' the first "[", each only when that bracket is at position 3 or later.
                        ' Example: "Gamma Tables (v2)" has "(" at 14, so Mid takes 13 characters
                        ' and Trim gives "Gamma Tables". "(X) Gamma" keeps its full name because
                        ' its "(" is at position 1.
                        gameList(lastKeptIndex).ShortName = gameList(lastKeptIndex).Description
                        If InStr(gameList(lastKeptIndex).ShortName, "(") > 2 Then
                            gameList(lastKeptIndex).ShortName = Trim(Mid(gameList(lastKeptIndex).ShortName, 1, InStr(gameList(lastKeptIndex).ShortName, "(") - 1))
                        End If
                        If InStr(gameList(lastKeptIndex).ShortName, "[") > 2 Then
                            gameList(lastKeptIndex).ShortName = Trim(Mid(gameList(lastKeptIndex).ShortName, 1, InStr(gameList(lastKeptIndex).ShortName, "[") - 1))
                        End If

                        ' The wheel logo is looked up in Media\System Logos by cleaned
                        ' description, trying .gif, then .apng, then .png; the first file found
                        ' wins.
                        If FileExistsCached(AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".gif") Then
                            gameList(lastKeptIndex).WheelFile = AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".gif"
                        Else
                            If FileExistsCached(AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".apng") Then
                                gameList(lastKeptIndex).WheelFile = AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".apng"
                            Else
                                If FileExistsCached(AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".png") Then
                                    gameList(lastKeptIndex).WheelFile = AppPaths.BasePath & "\Media\System Logos\" & AppPaths.CleanFileName(gameList(n).Description) & ".png"
                                End If
                            End If
                        End If

                        ' System audio is the "- system -" file in the system's Table Audio
                        ' folder, trying .mp3, then .ogg, then .wav. With none present, TableAudio
                        ' is not assigned here.
                        If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.mp3") Then
                            gameList(lastKeptIndex).TableAudio = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.mp3"
                        Else
                            If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.ogg") Then
                                gameList(lastKeptIndex).TableAudio = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.ogg"
                            Else
                                If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.wav") Then
                                    gameList(lastKeptIndex).TableAudio = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Audio\- system -.wav"
                                End If
                            End If
                        End If

                        ' Without DesktopMode, the system video is searched in "Table
                        ' Videos" in the order .mp4, .f4v, .avi, .apng, then the .png in "Table
                        ' Images". With it set, the same order is used in the Desktop folders. The
                        ' first file found wins.
                        If Not DesktopMode Then
                            If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.mp4") Then
                                gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.mp4"
                            Else
                                If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.f4v") Then
                                    gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.f4v"
                                Else
                                    If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.avi") Then
                                        gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.avi"
                                    Else
                                        If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.apng") Then
                                            gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos\- system -.apng"
                                        Else
                                            If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Images\- system -.png") Then
                                                gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Images\- system -.png"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.mp4") Then
                                gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.mp4"
                            Else
                                If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.f4v") Then
                                    gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.f4v"
                                Else
                                    If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.avi") Then
                                        gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.avi"
                                    Else
                                        If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.apng") Then
                                            gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Videos Desktop\- system -.apng"
                                        Else
                                            If FileExistsCached(AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Images Desktop\- system -.png") Then
                                                gameList(lastKeptIndex).TableVideo = AppPaths.BasePath & "\Media\" & AppPaths.CleanFileName(gameList(lastKeptIndex).Description) & "\Table Images Desktop\- system -.png"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' The media paths and the instructions text are stored through ToLowerCase.
                    gameList(lastKeptIndex).TableVideo = StringHelper2.ToLowerCase(gameList(lastKeptIndex).TableVideo)
                    gameList(lastKeptIndex).BackglassVideo = StringHelper2.ToLowerCase(gameList(lastKeptIndex).BackglassVideo)
                    gameList(lastKeptIndex).TopperVideo = StringHelper2.ToLowerCase(gameList(lastKeptIndex).TopperVideo)
                    gameList(lastKeptIndex).DmdVideo = StringHelper2.ToLowerCase(gameList(lastKeptIndex).DmdVideo)
                    gameList(lastKeptIndex).TableAudio = StringHelper2.ToLowerCase(gameList(lastKeptIndex).TableAudio)
                    gameList(lastKeptIndex).sINFO_Instructions = StringHelper2.ToLowerCase(gameList(lastKeptIndex).sINFO_Instructions)
                Next

                ' Cuts the array down to the system entries actually written, so systems without a
                ' display name leave no gap.
                ReDim Preserve gameList(lastKeptIndex)
            End If
        Else
            ' An ordinary system selection keeps entries whose SystemName equals it under
            ' TextCompare.Compare. Unlike the INI filter, neither side is passed through
            ' ToLowerCase first.
            If TextCompare.Compare(sSystemSelection, "", False) <> 0 Then
                If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                    Dim tmpGameList() As GameEntry
                    ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                    Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                    Dim lastKeptIndex As Integer = -1
                    ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                    For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                        If TextCompare.Compare(tmpGameList(i).SystemName, sSystemSelection, False) = 0 Then
                            lastKeptIndex += 1
                            gameList(lastKeptIndex) = tmpGameList(i)
                        End If
                    Next
                    If lastKeptIndex >= 0 Then
                        ReDim Preserve gameList(lastKeptIndex)
                    Else
                        ReDim gameList(-1)
                    End If
                End If
            End If
        End If

        ' Favourites filter: only entries with IsFavorite set survive.
        If bFavoritesOnly Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If tmpGameList(i).IsFavorite Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next

                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' Rating filter, where 0 turns it off. Any other value keeps entries with exactly that
        ' Rating, and -2 additionally keeps entries whose Rating is 0. Example: 3 keeps only
        ' rating-3 entries, while -2 keeps entries rated -2 or 0.
        If iRatingFilter <> 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))

                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If tmpGameList(i).Rating = iRatingFilter Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    Else
                        If iRatingFilter = -2 AndAlso tmpGameList(i).Rating = 0 Then
                            lastKeptIndex += 1
                            gameList(lastKeptIndex) = tmpGameList(i)
                        End If
                    End If
                Next

                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' Most played: only entries with TimesPlayed above 0 take part. The result is the top 20
        ' by play count, and that order replaces the earlier list order.
        If bMostPlayed Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                Dim sortKeys() As String
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                ReDim sortKeys(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If tmpGameList(i).TimesPlayed > 0 Then
                        lastKeptIndex += 1
                        ' The sort key is the play count left-padded with zeros to 10 characters,
                        ' then three spaces, then the entry's index in tmpGameList. Example: 42
                        ' plays at index 7 give "0000000042   7". Zero padding makes string order
                        ' equal numeric order, so sorting and then reversing puts the highest
                        ' counts first; equal counts are ordered by comparing the index text.
                        sortKeys(lastKeptIndex) = Strings.Right("000000000000000000" & tmpGameList(i).TimesPlayed.ToString, 10) & "   " & i.ToString
                    End If
                Next

                ' When no entry has been played, the list becomes empty rather than keeping the
                ' unfiltered entries.
                If lastKeptIndex >= 0 Then
                    ReDim Preserve sortKeys(lastKeptIndex)
                    Array.Sort(sortKeys)
                    Array.Reverse(sortKeys)
                    ' lastKeptIndex is capped at 19, so at most 20 entries are kept.
                    If lastKeptIndex > 19 Then
                        lastKeptIndex = 19
                    End If

                    ' gameList is reallocated at the capped size, and only the first keys after
                    ' the reverse are copied into it.
                    ReDim gameList(lastKeptIndex)
                    Dim sVals() As String

                    For i As Integer = 0 To lastKeptIndex
                        ' The number after the three-space separator points back into tmpGameList,
                        ' and Array.Copy moves that single entry into slot i.
                        sVals = Split(sortKeys(i), "   ") ' split the value
                        Array.Copy(tmpGameList, Integer.Parse(sVals(1)), gameList, i, 1)
                    Next

                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' Recently played: entries are kept newest first, at most 20.
        If bRecentlyPlayed Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                Dim sortKeys() As String
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                ReDim sortKeys(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    ' LastPlayed is a Date, so Nothing here means the default Date value; entries
                    ' still holding it are treated as never played and skipped.
                    If tmpGameList(i).LastPlayed <> Nothing Then
                        Dim dtPlayed As Date = tmpGameList(i).LastPlayed
                        ' Builds a key from year, month, day, hour, minute and second, with each
                        ' part after the year padded to two digits (month 3 becomes "03"). String
                        ' order therefore matches time order for four-digit years. The index
                        ' follows after three spaces, as in the most-played block.
                        Dim sPlayedKey As String = dtPlayed.Year.ToString & Strings.Right("0" & dtPlayed.Month.ToString, 2) & Strings.Right("0" & dtPlayed.Day.ToString, 2) & Strings.Right("0" & dtPlayed.Hour.ToString, 2) & Strings.Right("0" & dtPlayed.Minute.ToString, 2) & Strings.Right("0" & dtPlayed.Second.ToString, 2)
                        lastKeptIndex += 1
                        sortKeys(lastKeptIndex) = sPlayedKey & "   " & i.ToString
                    End If
                Next
                If lastKeptIndex >= 0 Then
                    ReDim Preserve sortKeys(lastKeptIndex)
                    Array.Sort(sortKeys)
                    Array.Reverse(sortKeys)
                    If lastKeptIndex > 19 Then
                        lastKeptIndex = 19
                    End If

                    ReDim gameList(lastKeptIndex)
                    Dim sVals() As String
                    For i As Integer = 0 To lastKeptIndex
                        sVals = Split(sortKeys(i), "   ") ' split the value
                        Array.Copy(tmpGameList, Integer.Parse(sVals(1)), gameList, i, 1)
                    Next

                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        If bRecentlyAdded Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                Dim sortKeys() As String
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                ReDim sortKeys(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    ' Recently added: entries with a DateModified value and an empty Group.
                    ' DateDiff counts month boundaries between DateModified and Now, so an
                    ' absolute result below 1.1 means the same calendar month or an adjacent one.
                    ' A date on the last day of the previous month therefore counts as one month
                    ' away.
                    If tmpGameList(i).DateModified <> Nothing And TextCompare.Compare(tmpGameList(i).Group, "", False) = 0 Then
                        If Math.Abs(DateDiff(DateInterval.Month, tmpGameList(i).DateModified, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) < 1.1 Then
                            Dim addedDate As Date = tmpGameList(i).DateModified
                            ' Uses the same padded date key and index suffix as the recently
                            ' played list, so the newest DateModified comes first after the
                            ' reverse.
                            Dim sAddedKey As String = addedDate.Year.ToString & Strings.Right("0" & addedDate.Month.ToString, 2) & Strings.Right("0" & addedDate.Day.ToString, 2) & Strings.Right("0" & addedDate.Hour.ToString, 2) & Strings.Right("0" & addedDate.Minute.ToString, 2) & Strings.Right("0" & addedDate.Second.ToString, 2)
                            lastKeptIndex += 1
                            sortKeys(lastKeptIndex) = sAddedKey & "   " & i.ToString
                        End If
                    End If
                Next
                If lastKeptIndex >= 0 Then
                    ReDim Preserve sortKeys(lastKeptIndex)
                    Array.Sort(sortKeys)
                    Array.Reverse(sortKeys)
                    ' At most 25 entries are kept here, compared with 20 in the two played lists.
                    If lastKeptIndex > 24 Then
                        lastKeptIndex = 24
                    End If

                    ReDim gameList(lastKeptIndex)
                    Dim sVals() As String
                    For i As Integer = 0 To lastKeptIndex
                        sVals = Split(sortKeys(i), "   ") ' split the value
                        Array.Copy(tmpGameList, Integer.Parse(sVals(1)), gameList, i, 1)
                    Next

                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        'Filter on Manufacturer
        If TextCompare.Compare(sManufacturerFilter, "", False) <> 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                ' The filter value is lowered once, outside the loop.
                Dim sLookup As String = StringHelper2.ToLowerCase(sManufacturerFilter)
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    ' Manufacturer matches by prefix after ToLowerCase on both sides, so "Will"
                    ' keeps every manufacturer that begins with it.
                    If StringHelper2.StringBeginsWith(StringHelper2.ToLowerCase(tmpGameList(i).Manufacturer), sLookup) Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next

                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        'Filter on Category
        If TextCompare.Compare(sCategoryFilter, "", False) <> 0 Then
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                ' sCategoryFilter itself is replaced by its lowered form, and the later
                ' empty-category test reads that replaced value.
                sCategoryFilter = StringHelper2.ToLowerCase(sCategoryFilter)
                Dim lpszCategoryThemeOverrideList As String = ""
                Dim lpszCategoryToFilterOn As String = ""

                ' Gathers the games listed under the first category whose lowered Name equals the
                ' filter into one string, each wrapped as "||name||". Example: games "Alpha" and
                ' "Beta" give "||alpha||||beta||". Exit For means only the first matching category
                ' is used.
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(Categories)
                    If TextCompare.Compare(StringHelper2.ToLowerCase(Categories(i).Name), sCategoryFilter, False) = 0 Then
                        For q As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(Categories(i).Games)
                            lpszCategoryThemeOverrideList &= "||" & StringHelper2.ToLowerCase(Categories(i).Games(q).Name) & "||"
                        Next
                        Exit For
                    End If
                Next

                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    ' An entry is kept when its lowered Group equals the filter, or when its Name
                    ' wrapped in "||" appears in that string. The delimiters stop "beta" from
                    ' matching inside "betamax". With no matching category the string stays empty,
                    ' and only the Group test applies.
                    If TextCompare.Compare(StringHelper2.ToLowerCase(tmpGameList(i).Group), sCategoryFilter, False) = 0 OrElse InStr(lpszCategoryThemeOverrideList, StringHelper2.ToLowerCase("||" & tmpGameList(i).Name) & "||") > 0 Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next

                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' initial load
        If StringHelper2.BackwardsCompatibleArrayBound(alSysGameList) < 0 Then

            ' These flags are set only on the initial load, from gameList after this call's
            ' filters. A flag turns on when any non-excluded entry's lowered Manufacturer contains
            ' the checked substring anywhere, and each scan stops at its first hit.
            HasBally = False
            HasGottlieb = False
            HasWilliams = False
            HasStern = False
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If InStr(StringHelper2.ToLowerCase(gameList(t).Manufacturer), "bally") > 0 AndAlso Not gameList(t).Excluded Then
                    HasBally = True
                    Exit For
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If InStr(StringHelper2.ToLowerCase(gameList(t).Manufacturer), "gottlieb") > 0 AndAlso Not gameList(t).Excluded Then
                    HasGottlieb = True
                    Exit For
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If InStr(StringHelper2.ToLowerCase(gameList(t).Manufacturer), "william") > 0 AndAlso Not gameList(t).Excluded Then
                    HasWilliams = True
                    Exit For
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If InStr(StringHelper2.ToLowerCase(gameList(t).Manufacturer), "stern") > 0 AndAlso Not gameList(t).Excluded Then
                    HasStern = True
                    Exit For
                End If
            Next


            ' Decade flags look only at four-character Year values. A third character of 7, 8 or 9
            ' marks the seventies, eighties or nineties, and a leading "20" marks the
            ' two-thousands. Example: "1985" has "8" at position 3 and sets HasEightiesGame.
            ' Unlike the manufacturer scans, these ignore Excluded.
            HasSeventiesGame = False
            HasEightiesGame = False
            HasNinetiesGame = False
            HasTwoThousandsGame = False
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If Len(gameList(t).Year) = 4 Then
                    If TextCompare.Compare(Mid(gameList(t).Year, 3, 1), "7", False) = 0 Then
                        HasSeventiesGame = True
                        Exit For
                    End If
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If Len(gameList(t).Year) = 4 Then
                    If TextCompare.Compare(Mid(gameList(t).Year, 3, 1), "8", False) = 0 Then
                        HasEightiesGame = True
                        Exit For
                    End If
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If Len(gameList(t).Year) = 4 Then
                    If TextCompare.Compare(Mid(gameList(t).Year, 3, 1), "9", False) = 0 Then
                        HasNinetiesGame = True
                        Exit For
                    End If
                End If
            Next
            For t As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                If Len(gameList(t).Year) = 4 Then
                    If TextCompare.Compare(Mid(gameList(t).Year, 1, 2), "20", False) = 0 Then
                        HasTwoThousandsGame = True
                        Exit For
                    End If
                End If
            Next


            ' SystemNames and the overlay logo array are sized to alSystem and indexed the same
            ' way. They are filled only when OverlayMode is 1 or 3; otherwise they keep empty
            ' slots and filesizeSum stays 0.
            ReDim SystemNames(StringHelper2.BackwardsCompatibleArrayBound(alSystem))
            ReDim imageSystemOverlayLogoList(StringHelper2.BackwardsCompatibleArrayBound(alSystem))
            Dim lpszSystemOverlayLogoDir As String
            ' Int64 matches FileInfo.Length and the GetLong/SetLong pair used for the stored
            ' total.
            Dim filesizeSum As Int64 = 0
            If OverlayMode = 1 Or OverlayMode = 3 Then
                For w As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(alSystem)
                    Dim strCleanName As String = StringHelper2.ToLowerCase(alSystem(w).sSystemDisplayName)
                    SystemNames(w) = strCleanName
                    ' The loop stops once w exceeds 50. SystemNames(51) has just been written when
                    ' both arrays are cut back to indices 0 through 50, so at most 51 systems get
                    ' names and logos.
                    If w > 50 Then
                        ReDim Preserve SystemNames(50)
                        ReDim Preserve imageSystemOverlayLogoList(50)
                        Exit For
                    End If

                    ' The logo path uses the lowered display name, for example Media\System
                    ' Overlay Logos\gamma.png.
                    lpszSystemOverlayLogoDir = AppPaths.BasePath & "\Media\System Overlay Logos\" & strCleanName & ".png"
                    If FileExistsCached(lpszSystemOverlayLogoDir) Then
                        ' A loaded bitmap is kept at the system's index, and a missing logo leaves
                        ' Nothing in that slot.
                        imageSystemOverlayLogoList(w) = LoadBitmapFile(lpszSystemOverlayLogoDir)

                        ' The byte sizes of all logos found are summed. That total is what the
                        ' cache check below compares.
                        Dim fileinfo1 As New IO.FileInfo(lpszSystemOverlayLogoDir)
                        filesizeSum += fileinfo1.Length
                    Else
                        imageSystemOverlayLogoList(w) = Nothing
                    End If
                Next
            End If

            ' When the logo byte total differs from the value stored under
            ' Internal/LastWheelCacheMatchSize2, every file in WheelCacheFolder is deleted,
            ' skipping files whose deletion throws, and the new total is stored. Example: a stored
            ' 0 and logos totalling 12000 bytes empty the folder once; the next load with the same
            ' logos leaves it alone. Swapping a logo for one of identical size does not trigger a
            ' clear.
            If filesizeSum <> ConfigStore.GetLong("Internal", "LastWheelCacheMatchSize2", 0L) Then
                Dim filePaths() As String = GetAllFiles(WheelCacheFolder)
                For Each file2Delete As String In filePaths
                    Try
                        File.Delete(file2Delete)
                    Catch
                    End Try
                Next
                ConfigStore.SetLong("Internal", "LastWheelCacheMatchSize2", filesizeSum)
            End If

            ' MatchTableArtwork runs while the overlay logo bitmaps are loaded. The bitmaps are
            ' disposed straight afterwards, so they exist only across this call.
            If matchArtwork Then MatchTableArtwork(False)

            ' Each loaded bitmap is disposed and its slot cleared, and then the array itself is
            ' emptied.
            If Not imageSystemOverlayLogoList Is Nothing Then
                For w As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(imageSystemOverlayLogoList)
                    If Not imageSystemOverlayLogoList(w) Is Nothing Then
                        imageSystemOverlayLogoList(w).Dispose()
                        imageSystemOverlayLogoList(w) = Nothing
                    End If
                Next
            End If
            ReDim imageSystemOverlayLogoList(-1)


            ' Stats are loaded and the cache is filled only when the list is non-empty. An empty
            ' result leaves alSysGameList empty, so the next call repeats the full load.
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) >= 0 Then
                ' alSysGameList is allocated at the final size before the stats load and filled by
                ' copy after LoadGameStats has run on every index.
                ReDim alSysGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))

                ShowStatus("Loading Game Statistics and Scores")

                ' StatsFileVersion falls back to 1 when the save data has no General/Version
                ' value.
                StatsFileVersion = SaveData.GetInt("General", "Version", 1)
                ' If the save file has no usable write time, StatsFileDate defaults to two years
                ' before now.
                StatsFileDate = DateAdd(DateInterval.Year, -2, Now)
                ' StatsFileDate takes the save file's last write time when the file exists.
                If FileExistsAt(SaveData.FilePath) Then
                    Dim statsFileInfo As New IO.FileInfo(SaveData.FilePath)
                    If statsFileInfo.LastWriteTime <> Nothing Then StatsFileDate = statsFileInfo.LastWriteTime
                End If
                For gameIndex As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                    ' LoadGameStats receives each index of gameList in turn, from 0 to the last
                    ' entry.
                    LoadGameStats(gameIndex, False, True)
                Next

                'increase version to cause all favs to removed if requested
                If StatsFileVersion < 2 Then
                    ' A save file below version 2 is stamped with version 2, saved, reloaded,
                    ' marked dirty and saved again, after which StatsFileVersion is 2. Files
                    ' already at version 2 or above get a single Save.
                    SaveData.SetInt("General", "Version", 2)
                    SaveData.Save()
                    SaveData.Load()
                    SaveData.IsDirty = True
                    SaveData.Save()
                    StatsFileVersion = 2
                Else
                    SaveData.Save()
                End If

                ' The cache is filled from gameList after this call's earlier filters have run, so
                ' it holds only what the first call kept, and later calls start from that set.
                ' IsSystem is then cleared on every cached entry.
                Array.Copy(gameList, alSysGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                    alSysGameList(i).IsSystem = False
                Next
            End If
        End If

        ' Without a category filter, only entries with an empty sCategory are kept, so entries
        ' that carry a category appear only under a category filter. sCategoryFilter was replaced
        ' with its ToLowerCase form above, but only when that branch ran.
        If TextCompare.Compare(sCategoryFilter, "", False) = 0 Then
            ' This filter runs after the cache has been filled, so entries with a Group stay
            ' cached and are available to later calls with a category filter.
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))

                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If TextCompare.Compare(tmpGameList(i).Group, "", False) = 0 Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next

                If lastKeptIndex >= 0 Then
                    ReDim Preserve gameList(lastKeptIndex)
                Else
                    ReDim gameList(-1)
                End If
            End If
        End If

        ' While RequireTableVideo is set, entries without a table video are dropped. If none
        ' remain, lastKeptIndex is -1 and the list becomes empty.
        If RequireTableVideo Then
            ' Like the category test above, this runs after the cache has been filled, so entries
            ' dropped here remain cached.
            If StringHelper2.BackwardsCompatibleArrayBound(gameList) > 0 Then
                Dim tmpGameList() As GameEntry
                ReDim tmpGameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))
                Array.Copy(gameList, tmpGameList, StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1)
                Dim lastKeptIndex As Integer = -1
                ReDim gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList))

                For i As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(tmpGameList)
                    If TextCompare.Compare(tmpGameList(i).TableVideo, "", False) <> 0 Then
                        lastKeptIndex += 1
                        gameList(lastKeptIndex) = tmpGameList(i)
                    End If
                Next
                ReDim Preserve gameList(lastKeptIndex)
            End If
        End If

        ' GameCount is taken before padding, so it is the real number of entries rather than the
        ' padded length.
        GameCount = StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1
        ' A list with exactly one entry advances ProgressValue by ProgressStep.
        If GameCount = 1 Then
            ProgressValue += ProgressStep
        End If

        ' Padding happens only for a non-empty list. An empty list leaves gameList and DisplayList
        ' empty.
        If StringHelper2.BackwardsCompatibleArrayBound(gameList) >= 0 Then
            Dim boundBeforeDoubling As Integer = StringHelper2.BackwardsCompatibleArrayBound(gameList)
            ' SortListEntries runs before any copy is made, so every repetition follows the sorted
            ' order.
            SortListEntries()
            ' Pads the wheel by doubling the list until its upper bound reaches 180, then doubles
            ' once more below. Each pass appends a copy of the whole current list, so entries
            ' repeat in their original order and index mod the real count maps back to the source
            ' entry. With 3 entries the bound goes 2, 5, 11, 23, 47, 95, 191, and the extra pass
            ' makes it 383, which is 384 entries. GameCount was set above, so it
            ' still holds the real count of 3.
            While StringHelper2.BackwardsCompatibleArrayBound(gameList) < 180
                boundBeforeDoubling = StringHelper2.BackwardsCompatibleArrayBound(gameList)
                ReDim Preserve gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1 + StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For copyIndex As Integer = 0 To boundBeforeDoubling
                    gameList(boundBeforeDoubling + copyIndex + 1) = gameList(copyIndex)
                Next
            End While
            For tr As Integer = 1 To 1
                boundBeforeDoubling = StringHelper2.BackwardsCompatibleArrayBound(gameList)
                ReDim Preserve gameList(StringHelper2.BackwardsCompatibleArrayBound(gameList) + 1 + StringHelper2.BackwardsCompatibleArrayBound(gameList))
                For copyIndex As Integer = 0 To boundBeforeDoubling
                    gameList(boundBeforeDoubling + copyIndex + 1) = gameList(copyIndex)
                Next
            Next
            ' Every slot, originals and copies alike, starts with WheelBitmap set to Nothing.
            ' Bitmaps assigned to these slots later are handed to DisposeAndClear at the start of
            ' the next call, and DisplayList is then sized to this padded length.
            For paddedIndex As Integer = 0 To StringHelper2.BackwardsCompatibleArrayBound(gameList)
                'create new empty
                gameList(paddedIndex).WheelBitmap = Nothing
            Next
        End If

        'reinit
        ReDim DisplayList(StringHelper2.BackwardsCompatibleArrayBound(gameList))

    End Sub
End Class
