' Finds, for each table, the media files (table video or image, launch and table audio, wheel,
' instruction cards, gameplay, tutorial and promo videos, backglass, DMD, full DMD, topper, real
' DMD and flyers) by searching folders named after the table's system, first under the primary
' names and then under the alternate names. A `tableVideosOnly` call refreshes only `TableVideo`
' on `MasterGameList`, reloads the filtered list and returns before the full pass. The full pass
' works on `GameList`: it picks a manufacturer wheel, builds cached wheel PNGs with logo overlays,
' and fills fields that are still empty from the per-system defaults in `Databases`. The cached
' wheel files are reused only while their write time equals the source wheel's write time.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Fills every table's media paths from the per-system folders under Media. With tableVideosOnly
    ''' True it only refreshes TableVideo on MasterGameList and returns early. Otherwise it runs the
    ''' full search on GameList, including manufacturer wheel matching and the wheel image cache.
    ''' </summary>
    Private Sub MatchTableArtwork(tableVideosOnly As Boolean)

        ' Caches the `tablepath` read for the most recent system in the `.directb2s` search, so
        ' the config is read again only when `SystemName` differs from the table before it; the
        ' empty start value makes the first table always read it.
        Dim lsLastSystem As String = ""
        Dim lsTablePath As String = ""
        Dim lsSearchFolder As String = ""
        ' Base media folder with every backslash of `BaseDirectory & "\Media\"` replaced by
        ' `AppConstants.PathSeparator`; each search below appends the system name and a sub-folder
        ' to it.
        Dim lsMediaFolder As String = Replace(AppPaths.BaseDirectory & "\Media\", "\", AppConstants.PathSeparator)
        ' File name only (no folder) of the `WheelNoImageList` entry whose `LogoName` is exactly
        ' "no image"; it becomes `ImageManufacturerLogo` for any table no wheel entry matches.
        Dim sDefaultWheel As String
        Dim lsSavedMessage As String

        'If we are only refreshing the table videos of the master list
        If tableVideosOnly = True Then
            ' Each entry goes through up to eight lookups into the single `TableVideo` field,
            ' stopping at the first non-empty result: strict video, strict image, loose video,
            ' loose image, with the primary names tried before the alternate names at each step.
            For lnIndex As Integer = 0 To UBound(MasterGameList)
                If DesktopMode = True Then
                    lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Videos Desktop\"
                Else
                    lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Videos\"
                End If
                ' `TableName` and `Description` are tried first, and `AltTableName` and
                ' `AltGameName` only when this returns an empty string, so a primary-name match
                ' always wins over an alternate-name match in the same pass.
                MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).TableName, MasterGameList(lnIndex).Description, ".mp4;.f4v", True)
                If MasterGameList(lnIndex).TableVideo = "" Then
                    MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).AltTableName, MasterGameList(lnIndex).AltGameName, ".mp4;.f4v", True)
                End If
                ' Images go into `TableVideo` as well, so that field can end up holding a `.apng`,
                ' `.png` or `.jpg` path rather than a video.
                If MasterGameList(lnIndex).TableVideo = "" Then
                    If DesktopMode = True Then
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Images Desktop\"
                    Else
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Images\"
                    End If
                    If MasterGameList(lnIndex).TableVideo = "" Then
                        MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).TableName, MasterGameList(lnIndex).Description, ".apng;.png;.jpg", True)
                    End If
                    If MasterGameList(lnIndex).TableVideo = "" Then
                        MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).AltTableName, MasterGameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                    End If
                End If
                'less strict search for videos
                If MasterGameList(lnIndex).TableVideo = "" Then
                    If DesktopMode = True Then
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Videos Desktop\"
                    Else
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Videos\"
                    End If
                    ' Same folder choice as the strict video pass, rebuilt here because the image
                    ' pass above changed `lsSearchFolder`.
                    MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).TableName, MasterGameList(lnIndex).Description, ".mp4;.f4v", False)
                    If MasterGameList(lnIndex).TableVideo = "" Then
                        MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).AltTableName, MasterGameList(lnIndex).AltGameName, ".mp4;.f4v", False)
                    End If
                End If
                'less strict search for images
                If MasterGameList(lnIndex).TableVideo = "" Then
                    If DesktopMode = True Then
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Images Desktop\"
                    Else
                        lsSearchFolder = lsMediaFolder & MasterGameList(lnIndex).SystemName & "\Table Images\"
                    End If
                    If MasterGameList(lnIndex).TableVideo = "" Then
                        MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).TableName, MasterGameList(lnIndex).Description, ".apng;.png;.jpg", False)
                    End If
                    If MasterGameList(lnIndex).TableVideo = "" Then
                        MasterGameList(lnIndex).TableVideo = GetFile(lsSearchFolder, MasterGameList(lnIndex).AltTableName, MasterGameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                    End If
                End If
            Next
            ' Whatever LoadGamesFiltered leaves in LastMessage is replaced by the message from before the
            ' refresh.
            lsSavedMessage = LastMessage
            ' Runs only after every `MasterGameList` entry has its new `TableVideo`, with the
            ' current year, manufacturer and category filters.
            LoadGamesFiltered(YearPrefixFilter, ManufacturerFilter, CategoryFilter)
            ' Restores the message saved before the reload, so whatever the reload wrote to
            ' `LastMessage` is discarded.
            LastMessage = lsSavedMessage
            ' List position and progress are reset to zero before `FindMatchPosition` is called.
            ListPosition = 0
            ProgressValue = 0
            FindMatchPosition()

            ' Leaving here means the refresh touches only `TableVideo`: no wheels, other media or
            ' `Databases` defaults are set for the master list on this path.
            Exit Sub
        End If

        'Set up to search everything 
        Dim lsFlyerImage As String = ""
        ' Makes sure the "Also Creating and Caching Wheels" message is logged at most once per
        ' run, whichever of the three cache-writing branches reaches it first.
        Dim bCacheMessageLogged As Boolean = False
        Dim lnSearchStartTime As Integer

        If tableVideosOnly = False Then
            Call LogMessage("Finding and matching artwork and Videos")
        End If

        ' Millisecond tick count taken before the per-table loop; the difference is logged as
        ' "Took: …ms" at the end of the method.
        lnSearchStartTime = Environment.TickCount

        ' create a list of flyer folders that we check every table against
        Dim alFlyerFolders As New ArrayList
        ' Eight folders, searched in this order for every table, so a table's `ImageFlyers` list
        ' keeps the order Front, Inside1 to Inside6, Back, with at most one file from each folder.
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Front\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside1\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside2\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside3\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside4\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside5\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Inside6\")
        alFlyerFolders.Add(AppPaths.BaseDirectory & "\Media\Flyer Images\Back\")

        'establish a default for a 'no image' wheel for cases where no manufacturer wheel matches
        For lnIndex As Integer = 0 To UBound(WheelNoImageList)
            ' Only the first entry named exactly "no image" is used, and `Path.GetFileName` strips
            ' its folder, so the default is stored as a bare file name.
            If WheelNoImageList(lnIndex).LogoName = "no image" Then
                sDefaultWheel = Path.GetFileName(WheelNoImageList(lnIndex).ImageFile)
                Exit For
            End If
        Next

        ' match games to images and videos
        For lnIndex As Integer = 0 To UBound(GameList)

            ' Set when either the year-range search or the name search assigns a wheel; it decides
            ' whether the name search and then the default wheel are needed.
            Dim lbMatchMade As Boolean
            lbMatchMade = False

            'get simplified manufacturer name for matching
            Dim lsBareManufacturer As String
            ' Lower-cases the manufacturer and removes hyphens, spaces and dots, for example "Data
            ' East" becomes "dataeast" and "Gottlieb-Premier" becomes "gottliebpremier", so
            ' spacing and punctuation differences do not block the name match below.
            lsBareManufacturer = Replace(Replace(Replace(LCase(GameList(lnIndex).Manufacturer), "-", ""), " ", ""), ".", "")

            ' match the manufacturer wheel by manufacturer and year range
            If bUseYearMatching AndAlso Len(GameList(lnIndex).Year) = 4 AndAlso IsNumeric(GameList(lnIndex).Year) Then
                Dim lsManufacturer As String
                Dim lnYear As Integer
                ' Year matching applies only when `bUseYearMatching` is set and `Year` is exactly
                ' four characters and numeric; "1992" qualifies, while "199x" or "92" skip
                ' straight to the name search. The manufacturer here is only lower-cased and
                ' trimmed, so hyphens, spaces and dots still count.
                lsManufacturer = Trim(LCase(GameList(lnIndex).Manufacturer))
                lnYear = Integer.Parse(GameList(lnIndex).Year)
                For lnIndexB As Integer = 0 To UBound(WheelNoImageList)
                    ' Entries whose range is exactly 0 to 9999999 are skipped here and left to the
                    ' name search. Otherwise a year inside the inclusive range and an exact match
                    ' on the stored `Manufacturer` are needed. For example, "williams" with
                    ' 1990–1999 takes a 1992 "Williams" table. The stored value must already be
                    ' lower case with no surrounding spaces to compare equal.
                    If Not (WheelNoImageList(lnIndexB).FirstYear = 0 And WheelNoImageList(lnIndexB).LastYear = 9999999) AndAlso lnYear >= WheelNoImageList(lnIndexB).FirstYear AndAlso lnYear <= WheelNoImageList(lnIndexB).LastYear AndAlso WheelNoImageList(lnIndexB).Manufacturer = lsManufacturer Then
                        lbMatchMade = True
                        GameList(lnIndex).ImageManufacturerLogo = WheelNoImageList(lnIndexB).ImageFile
                        Exit For
                    End If
                Next
            End If

            'check if no match is made
            If lbMatchMade = False Then
                For lnIndexB As Integer = 0 To UBound(WheelNoImageList)
                    ' Matches when the logo name, with hyphens, spaces and dots removed, occurs
                    ' anywhere inside the bare manufacturer. For example, a `LogoName` of "data
                    ' east" becomes "dataeast" and matches "Data East Pinball". The list is
                    ' scanned in order and the first hit wins, so a shorter logo name placed
                    ' earlier can take a table meant for a longer one.
                    If InStr(lsBareManufacturer, Replace(Replace(Replace(WheelNoImageList(lnIndexB).LogoName, "-", ""), " ", ""), ".", "")) > 0 Then
                        lbMatchMade = True
                        GameList(lnIndex).ImageManufacturerLogo = WheelNoImageList(lnIndexB).ImageFile
                        Exit For
                    End If
                Next
                'default to the 'no image' wheel
                If lbMatchMade = False Then
                    ' Reached only when neither the year search nor the name search matched, so
                    ' every table leaves this block with some `ImageManufacturerLogo` value.
                    GameList(lnIndex).ImageManufacturerLogo = sDefaultWheel
                End If
            End If

            'check for table video files first
            If DesktopMode = True Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Videos Desktop\"
            Else
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Videos\"
            End If
            ' `DesktopMode` picks the "Desktop" variants of the table folders. For example, a
            ' table with only a loosely matching `.mp4` and a strictly matching `.png` ends up
            ' with the `.png`, because both strict passes run before either loose pass.
            GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.f4v", True)
            If GameList(lnIndex).TableVideo = "" Then
                GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.f4v", True)
            End If
            'if nothing is found then check for images of the same name
            If GameList(lnIndex).TableVideo = "" Then
                ' Still inside the "nothing found" branch, so the image folder is searched only
                ' when both strict video lookups returned an empty string.
                If DesktopMode = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Images Desktop\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Images\"
                End If
                If GameList(lnIndex).TableVideo = "" Then
                    GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                End If
                If GameList(lnIndex).TableVideo = "" Then
                    GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            'if nothing is found, check for videos that are less strict with matching
            If GameList(lnIndex).TableVideo = "" Then
                If DesktopMode = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Videos Desktop\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Videos\"
                End If
                ' Lookups from here on pass False, the less strict mode, and use the same
                ' primary-then-alternate name order.
                GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.f4v", False)
                If GameList(lnIndex).TableVideo = "" Then
                    GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.f4v", False)
                End If
            End If
            'check for less strict version of looking for images
            If GameList(lnIndex).TableVideo = "" Then
                If DesktopMode = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Images Desktop\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Images\"
                End If
                If GameList(lnIndex).TableVideo = "" Then
                    GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                End If
                If GameList(lnIndex).TableVideo = "" Then
                    GameList(lnIndex).TableVideo = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for launch audio 
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Launch Audio\"
            ' `GetFileLoose` is a single lookup per name pair with no strict pass, and the result
            ' overwrites `TableAudioLaunch` every run, so a stale value is replaced by an empty
            ' string when no file is found.
            GameList(lnIndex).TableAudioLaunch = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp3;.ogg;.wav")
            If GameList(lnIndex).TableAudioLaunch = "" Then
                GameList(lnIndex).TableAudioLaunch = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp3;.ogg;.wav")
            End If

            ' check for a wheel image
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Wheel Images\"
            ' Animated `.gif` and `.apng` wheels are accepted here, but the caching block below
            ' skips them, so they keep their source path.
            GameList(lnIndex).ImageWheel = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".gif;.apng;.png")
            If GameList(lnIndex).ImageWheel = "" Then
                GameList(lnIndex).ImageWheel = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".gif;.apng;.png")
            End If

            ' create cached wheel images with logo overlays (not for animated wheels)
            If GameList(lnIndex).ImageWheel <> "" AndAlso (LCase(Path.GetExtension(GameList(lnIndex).ImageWheel)) <> ".gif" And LCase(Path.GetExtension(GameList(lnIndex).ImageWheel)) <> ".apng") Then

                ' A cached copy is built only when resizing is on or an overlay mode is set; with
                ' both off, `ImageWheel` keeps pointing at the source file found above.
                If bResizeWheelImages OrElse OverlayMode > 0 Then

                    Dim bNewWheelImageNeeded As Boolean

                    ' see if the cached wheel image is already there with a matching time stamp 
                    bNewWheelImageNeeded = False
                    ' The cache name is `GifsPathFolder`, then `SafeFileName(SystemSection &
                    ' Manufacturer)`, then the wheel's base name and the overlay mode digit, then
                    ' ".png". For example, wheel "Attack.png" with mode 2 ends in "Attack2.png".
                    ' Because the mode and the manufacturer are both in the name, each mode and
                    ' each manufacturer logo gets its own cache file.
                    If FileExistsCached(GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png") Then
                        Dim cacheFileInfo As New FileInfo(GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png")
                        Dim sourceFileInfo As FileInfo
                        sourceFileInfo = New FileInfo(GameList(lnIndex).ImageWheel)
                        ' if the timestamps are the same then use the already generated wheel
                        If cacheFileInfo.LastWriteTime = sourceFileInfo.LastWriteTime Then
                            ' An equal write time means the source wheel has not been touched
                            ' since the cache was written, because every cache write below copies
                            ' the source's `LastWriteTime` onto the cache file.
                            GameList(lnIndex).ImageWheel = GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png"
                        Else
                            bNewWheelImageNeeded = True
                        End If
                    Else
                        ' No cache file yet, so one is built below; a changed timestamp takes the
                        ' same route and overwrites the old file.
                        bNewWheelImageNeeded = True
                    End If

                    If bNewWheelImageNeeded = True Then

                        ' Any exception while building this table's cached wheel is caught and
                        ' ignored. The loop goes on with the table's remaining media, and
                        ' `ImageWheel` keeps whatever path it held when the exception was raised.
                        Try
                            ' Mode 0 gets here only when `bResizeWheelImages` is set, because of
                            ' the check above, so it always writes a resized copy with no logos.
                            If OverlayMode = 0 Then

                                ' resize image and save to the wheel cache folder
                                If bCacheMessageLogged = False Then
                                    LogMessage("Also Creating and Caching Wheels for Overlays")
                                    bCacheMessageLogged = True
                                End If
                                Dim platformWheelImage As Bitmap
                                ' The bitmap is disposed right after saving, before the timestamp
                                ' is copied. The `FileInfo` objects below work only on the saved
                                ' file on disk.
                                platformWheelImage = ResizeImageBmp(GameList(lnIndex).ImageWheel)
                                SaveBitmapFile(platformWheelImage, GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png", ImageFormat.Png)
                                platformWheelImage.Dispose()
                                platformWheelImage = Nothing

                                Dim cacheFileInfo As New FileInfo(GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png")
                                Dim sourceFileInfo As FileInfo
                                sourceFileInfo = New FileInfo(GameList(lnIndex).ImageWheel)
                                ' Stamps the cache file with the source's write time; the equality
                                ' test above depends on this step to reuse the file on the next
                                ' run.
                                cacheFileInfo.LastWriteTime = sourceFileInfo.LastWriteTime

                                ' `ImageWheel` is switched to the cache path last, because the
                                ' lines before it still need the source path for the base name and
                                ' the timestamp.
                                GameList(lnIndex).ImageWheel = GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png"

                            Else

                                ' Lower-cased so it compares equal to entries in `SystemNames`,
                                ' which must therefore be stored in lower case; the matching index
                                ' selects the parallel `OverlayImages` bitmap.
                                Dim platformName As String = LCase(GameList(lnIndex).SystemName)

                                Dim rightLogo As Bitmap = Nothing
                                Dim leftLogo As Bitmap = Nothing

                                ' system logo overlay
                                If OverlayMode = 1 Then
                                    ' Mode 1 puts the system's overlay image in the right-hand
                                    ' logo slot; if no system name matches, `rightLogo` stays
                                    ' Nothing and only the resize path below can apply.
                                    For lnIndexB As Integer = 0 To UBound(SystemNames)
                                        If SystemNames(lnIndexB) = platformName Then
                                            ' The `OverlayImages` entry itself is assigned, not a
                                            ' copy, so the same `Bitmap` object is used again for
                                            ' every table of that system.
                                            rightLogo = OverlayImages(lnIndexB)
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' manufacturer logo overlay
                                If OverlayMode = 2 Or OverlayMode = 3 Then
                                    ' Modes 2 and 3 load the manufacturer logo from the Company
                                    ' Logos folder by the file name stored in
                                    ' `ImageManufacturerLogo`, then resize it with
                                    ' `ResizeCompanyImageBmp`.
                                    If GameList(lnIndex).ImageManufacturerLogo <> "" Then
                                        If rightLogo IsNot Nothing Then
                                            rightLogo.Dispose()
                                            rightLogo = Nothing
                                        End If
                                        If LCase(Path.GetExtension(GameList(lnIndex).ImageManufacturerLogo)) = ".gif" Or LCase(Path.GetExtension(GameList(lnIndex).ImageManufacturerLogo)) = ".apng" Then
                                            ' for animated logos use a png of the same name if there is one
                                            If TryLoadDirectoryIndex(AppPaths.BaseDirectory & "\Media\Company Logos\" & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageManufacturerLogo) & ".png") Then
                                                ' For a `.gif` or `.apng` logo, when
                                                ' `TryLoadDirectoryIndex` returns True for the
                                                ' `.png` path with the same base name, that still
                                                ' image is drawn instead of the animated file.
                                                rightLogo = ResizeCompanyImageBmp(LoadBitmapFile(AppPaths.BaseDirectory & "\Media\Company Logos\" & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageManufacturerLogo) & ".png"))
                                            Else
                                                rightLogo = ResizeCompanyImageBmp(LoadBitmapFile(AppPaths.BaseDirectory & "\Media\Company Logos\" & GameList(lnIndex).ImageManufacturerLogo))
                                            End If
                                        Else
                                            rightLogo = ResizeCompanyImageBmp(LoadBitmapFile(AppPaths.BaseDirectory & "\Media\Company Logos\" & GameList(lnIndex).ImageManufacturerLogo))
                                        End If
                                    End If

                                    ' manufacturer and system logo together
                                    If OverlayMode = 3 Then
                                        ' Mode 3 with no manufacturer logo falls back to the
                                        ' system logo alone on the right. With a manufacturer
                                        ' logo, the system logo goes on the left and the
                                        ' manufacturer logo stays on the right.
                                        If rightLogo Is Nothing Then
                                            For lnIndexB As Integer = 0 To UBound(SystemNames)
                                                If SystemNames(lnIndexB) = platformName Then
                                                    rightLogo = OverlayImages(lnIndexB)
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            For lnIndexB As Integer = 0 To UBound(SystemNames)
                                                If SystemNames(lnIndexB) = platformName Then
                                                    leftLogo = OverlayImages(lnIndexB)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                ' No logo could be found, for example mode 2 with an empty
                                ' `ImageManufacturerLogo` or any mode above 3. The wheel is then
                                ' cached only as a resized copy, and only if resizing is on;
                                ' otherwise `ImageWheel` keeps its source path.
                                If rightLogo Is Nothing Then
                                    ' no logo found, so only cache the resized wheel
                                    If bResizeWheelImages Then
                                        If bCacheMessageLogged = False Then
                                            LogMessage("Also Creating and Caching Wheels for Overlays")
                                            bCacheMessageLogged = True
                                        End If
                                        Dim platformWheelImage As Bitmap
                                        platformWheelImage = ResizeImageBmp(GameList(lnIndex).ImageWheel)
                                        SaveBitmapFile(platformWheelImage, GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png", ImageFormat.Png)
                                        platformWheelImage.Dispose()
                                        platformWheelImage = Nothing

                                        Dim cacheFileInfo As New FileInfo(GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png")
                                        Dim sourceFileInfo As FileInfo
                                        sourceFileInfo = New FileInfo(GameList(lnIndex).ImageWheel)
                                        cacheFileInfo.LastWriteTime = sourceFileInfo.LastWriteTime

                                        GameList(lnIndex).ImageWheel = GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png"
                                    End If
                                Else

                                    If bCacheMessageLogged = False Then
                                        LogMessage("Also Creating and Caching Wheels for Overlays")
                                        bCacheMessageLogged = True
                                    End If

                                    ' Everything below needs `rightLogo`. `leftLogo` is set only
                                    ' in mode 3 when both the manufacturer logo and a system logo
                                    ' were found.
                                    Dim platformWheelImage As Bitmap

                                    ' load the background wheel image
                                    If bResizeWheelImages Then
                                        platformWheelImage = ResizeImageBmp(GameList(lnIndex).ImageWheel)
                                    Else
                                        platformWheelImage = LoadBitmapFile(GameList(lnIndex).ImageWheel)
                                    End If

                                    ' scale the logo to 1/4 of the wheel width
                                    Dim rightLogoScale As Double
                                    ' The base scale makes the right logo a quarter of the wheel
                                    ' width. For example, a 400-wide wheel and a 200-wide logo
                                    ' give 0.5, so the logo is drawn 100 wide.
                                    rightLogoScale = platformWheelImage.Width / 4 / rightLogo.Width
                                    Dim heightMatchFactor As Double
                                    heightMatchFactor = 1

                                    If leftLogo IsNot Nothing Then
                                        Dim leftLogoScale As Double
                                        leftLogoScale = platformWheelImage.Width / 4 / leftLogo.Width
                                        ' Runs only when the left logo is proportionally narrower
                                        ' (taller) than the right one. The right logo's scale is
                                        ' then raised or lowered until its height equals the left
                                        ' logo's height, and both are shrunk to fit. In every
                                        ' other case only the right logo's tall-logo limit
                                        ' applies.
                                        If leftLogo.Width / leftLogo.Height < rightLogo.Width / rightLogo.Height Then
                                            ' if the logo is taller than it is wide, limit it by its height
                                            If leftLogo.Height * 1.1 > leftLogo.Width Then
                                                ' Tall-logo limit. If the height times 1.1 exceeds
                                                ' the width, the quarter width is divided by 1.2
                                                ' times the height instead. For example, a 100×100
                                                ' logo on a 400-wide wheel gets 100/120 ≈ 0.833
                                                ' instead of 1.0.
                                                leftLogoScale = platformWheelImage.Width / 4 / (leftLogo.Height * 1.2)
                                            End If
                                            Dim leftLogoHeight As Double = leftLogoScale * leftLogo.Height
                                            Dim rightLogoHeight As Double
                                            rightLogoHeight = rightLogoScale * rightLogo.Height
                                            ' Ratio that would make the right logo as tall as the
                                            ' left one. For example, a right logo of 200×50 at 0.5
                                            ' is 25 high and a left logo of 100×100 at 0.833 is
                                            ' 83.3 high, giving a factor of 3.33 and an adjusted
                                            ' right scale of 1.667.
                                            heightMatchFactor = leftLogoHeight / rightLogoHeight
                                            Dim adjustedRightLogoScale As Double
                                            adjustedRightLogoScale = rightLogoScale * heightMatchFactor
                                            ' shrink both logos until they fit next to each other
                                            While (rightLogo.Width * adjustedRightLogoScale + leftLogo.Width * adjustedRightLogoScale) * 1.08 > platformWheelImage.Width
                                                ' Each pass divides the factor by 1.05 until both
                                                ' widths at the adjusted right scale, plus 8%, fit
                                                ' the wheel width. In the example, 300 × 1.667 ×
                                                ' 1.08 = 540 exceeds 400. Seven passes bring the
                                                ' factor to about 2.37 and the scale to about 1.18,
                                                ' so the right logo is drawn about 237×59.
                                                heightMatchFactor = heightMatchFactor / 1.05
                                                adjustedRightLogoScale = rightLogoScale * heightMatchFactor
                                            End While
                                            rightLogoScale = adjustedRightLogoScale
                                        ElseIf rightLogo.Height * 1.1 > rightLogo.Width Then
                                            ' The left logo is wider in proportion here, so only
                                            ' the right logo gets the tall-logo limit. The left
                                            ' logo is sized later from the ribbon height alone.
                                            rightLogoScale = platformWheelImage.Width / 4 / (rightLogo.Height * 1.2)
                                        End If
                                    ElseIf rightLogo.Height * 1.1 > rightLogo.Width Then
                                        ' if the logo is taller than it is wide, limit it by its height
                                        rightLogoScale = platformWheelImage.Width / 4 / (rightLogo.Height * 1.2)
                                    End If

                                    ' create new bitmap object to hold the new combined image with room for the logo above the wheel
                                    Dim wid As Integer
                                    Dim hgt As Integer
                                    wid = platformWheelImage.Width
                                    ' The canvas keeps the wheel width and grows by the drawn logo
                                    ' height divided by 0.75, which leaves a third of the logo
                                    ' height as a gap. For example, a 400×200 wheel with a 59-high
                                    ' logo gives 200 + 78.7, rounded by `Convert.ToInt32` to 279.
                                    hgt = Convert.ToInt32(platformWheelImage.Height + rightLogo.Height * rightLogoScale / 0.75)
                                    Dim bm As Bitmap
                                    ' A new `Bitmap(width, height)` is 32-bit ARGB and starts
                                    ' fully transparent, so the logo strip and the gap stay
                                    ' transparent wherever nothing is drawn.
                                    bm = New Bitmap(wid, hgt)
                                    Dim G As Graphics
                                    G = Graphics.FromImage(bm)
                                    ' draw the wheel at the bottom
                                    G.DrawImage(platformWheelImage, 0, hgt - platformWheelImage.Height, platformWheelImage.Width, platformWheelImage.Height)
                                    ' These quality settings are applied after the wheel has
                                    ' already been drawn, so they affect only the logo draws
                                    ' below, not the wheel.
                                    G.CompositingQuality = CompositingQuality.HighQuality
                                    G.InterpolationMode = InterpolationMode.HighQualityBicubic
                                    G.PixelOffsetMode = PixelOffsetMode.HighQuality
                                    Dim ribbonHeight As Integer
                                    ' Drawn height of the right logo; the left logo is scaled to
                                    ' exactly this height, so the two sit on one line at the top
                                    ' of the canvas.
                                    ribbonHeight = Convert.ToInt32(rightLogo.Height * rightLogoScale)

                                    ' draw the logo at the top right
                                    G.DrawImage(rightLogo, platformWheelImage.Width - Convert.ToInt32(rightLogo.Width * rightLogoScale), 0, Convert.ToInt32(rightLogo.Width * rightLogoScale), Convert.ToInt32(rightLogo.Height * rightLogoScale))

                                    ' draw the system logo at the top left with the same height
                                    If leftLogo IsNot Nothing Then
                                        Dim leftLogoDrawScale As Double
                                        leftLogoDrawScale = ribbonHeight / leftLogo.Height
                                        ' The scale comes only from the ribbon height, so the left
                                        ' logo keeps its aspect ratio and is drawn from the
                                        ' top-left corner. Continuing the example, 59/100 draws a
                                        ' 59×59 system logo.
                                        G.DrawImage(leftLogo, 0, 0, Convert.ToInt32(leftLogo.Width * leftLogoDrawScale), Convert.ToInt32(leftLogo.Height * leftLogoDrawScale))
                                    End If

                                    ' Written under the same name the reuse check builds, then
                                    ' stamped with the source's write time, so an unchanged wheel
                                    ' is found again on the next run.
                                    SaveBitmapFile(bm, GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png", ImageFormat.Png)

                                    Dim cacheFileInfo As New FileInfo(GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png")
                                    Dim sourceFileInfo As FileInfo
                                    sourceFileInfo = New FileInfo(GameList(lnIndex).ImageWheel)
                                    cacheFileInfo.LastWriteTime = sourceFileInfo.LastWriteTime
                                    GameList(lnIndex).ImageWheel = GifsPathFolder & AppPaths.SafeFileName(GameList(lnIndex).SystemSection & GameList(lnIndex).Manufacturer) & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageWheel) & OverlayMode.ToString & ".png"

                                    ' clean up
                                    G.Dispose()
                                    ' Only the graphics object, the canvas and the wheel bitmap
                                    ' are disposed. `rightLogo` and `leftLogo` may be the shared
                                    ' `OverlayImages` bitmaps, which later tables of the same
                                    ' system still draw from.
                                    bm.Dispose()
                                    platformWheelImage.Dispose()
                                    G = Nothing
                                    bm = Nothing
                                    platformWheelImage = Nothing

                                End If

                            End If

                        Catch ex As Exception

                        End Try
                    End If

                End If
            End If

            ' check for table audio
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Table Audio"
            ' Unlike the other fields, `TableAudio` is searched only while it is still empty, so a
            ' value set before this method runs is kept.
            If GameList(lnIndex).TableAudio = "" Then
                GameList(lnIndex).TableAudio = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp3;.ogg;.wav")
            End If
            If GameList(lnIndex).TableAudio = "" Then
                GameList(lnIndex).TableAudio = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp3;.ogg;.wav")
            End If

            ' check for instruction cards
            lsSearchFolder = AppPaths.BaseDirectory & "\Media\Instruction Cards\"
            ' Instruction cards come from one shared folder under Media, not a per-system folder,
            ' so tables with the same name in different systems resolve to the same file.
            GameList(lnIndex).ImageInstructionCards = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".swf;.png")
            If GameList(lnIndex).ImageInstructionCards = "" Then
                GameList(lnIndex).ImageInstructionCards = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".swf;.png")
            End If

            ' Both instruction fields always end up holding the same path, even when it is empty.
            GameList(lnIndex).ImageInstructions = GameList(lnIndex).ImageInstructionCards

            ' get Gameplay video option
            lsSearchFolder = AppPaths.BaseDirectory & "\Media\Gameplay Videos\"
            ' Gameplay, tutorial and promo lookups accept `.url` files next to `.mp4` and `.m4v`,
            ' and all three search shared folders rather than per-system ones.
            GameList(lnIndex).VideoGameplay = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.url")
            If GameList(lnIndex).VideoGameplay = "" Then
                GameList(lnIndex).VideoGameplay = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.url")
            End If

            ' get Tutorial video option 
            lsSearchFolder = AppPaths.BaseDirectory & "\Media\Tutorial Videos\"
            GameList(lnIndex).VideoTutorial = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.url")
            If GameList(lnIndex).VideoTutorial = "" Then
                GameList(lnIndex).VideoTutorial = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.url")
            End If

            ' get Promo video option
            lsSearchFolder = AppPaths.BaseDirectory & "\Media\Promo Videos\"
            GameList(lnIndex).VideoPromo = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.url")
            If GameList(lnIndex).VideoPromo = "" Then
                GameList(lnIndex).VideoPromo = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.url")
            End If

            ' check for directb2s files in the table path of the system
            If bSearchTablePathForB2S Then
                ' read the table path only when the system changes
                If GameList(lnIndex).SystemName <> lsLastSystem Then
                    ' Reads `tablepath` from the table's `SystemSection` only when `SystemName`
                    ' changes from the previous table. A list grouped by system therefore reads
                    ' the config once per group.
                    lsTablePath = ConfigReader.ReadString(GameList(lnIndex).SystemSection, "tablepath", "")
                    lsLastSystem = GameList(lnIndex).SystemName
                End If
                lsSearchFolder = lsTablePath
                GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".directb2s", False)
                If GameList(lnIndex).ImageBackglass = "" Then
                    GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".directb2s", False)
                End If
                ' save the path with the "---FF---" delimiter
                If GameList(lnIndex).ImageBackglass <> "" Then
                    ' Saves the folder and the file name joined by "---FF---" instead of as a full
                    ' path. For example, table path "Tables\" and a match "Attack.directb2s" give
                    ' "Tables\---FF---Attack.directb2s".
                    GameList(lnIndex).ImageBackglass = lsTablePath & "---FF---" & Path.GetFileNameWithoutExtension(GameList(lnIndex).ImageBackglass) & ".directb2s"
                End If
            End If

            ' get Backglass (videos first, then images)
            If GameList(lnIndex).ImageBackglass = "" Then
                ' `ImageBackglass` is not cleared before this point, so any value it already
                ' holds, such as a `.directb2s` entry from above, skips all four folder searches.
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Backglass Videos\"
                GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", True)
                If GameList(lnIndex).ImageBackglass = "" Then
                    GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", True)
                End If
            End If
            If GameList(lnIndex).ImageBackglass = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Backglass Images\"
                GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                If GameList(lnIndex).ImageBackglass = "" Then
                    GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            If GameList(lnIndex).ImageBackglass = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Backglass Videos\"
                GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", False)
                If GameList(lnIndex).ImageBackglass = "" Then
                    GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", False)
                End If
            End If
            If GameList(lnIndex).ImageBackglass = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Backglass Images\"
                GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                If GameList(lnIndex).ImageBackglass = "" Then
                    GameList(lnIndex).ImageBackglass = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for default backglass image
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Backglass Images\"
            ' Filled independently of `ImageBackglass` with a loose search of the backglass image
            ' folder, so a table can have both a backglass video and a fallback image.
            GameList(lnIndex).ImageDefaultBackglassPossible = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg")
            If GameList(lnIndex).ImageDefaultBackglassPossible = "" Then
                GameList(lnIndex).ImageDefaultBackglassPossible = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg")
            End If

            ' check for DMD (videos first, then images)
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\DMD Videos\"
            ' DMD, full DMD and topper each use the same four-step order as the backglass (strict
            ' video, strict image, loose video, loose image) over their own folder pair.
            GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", True)
            If GameList(lnIndex).ImageDMD = "" Then
                GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", True)
            End If
            If GameList(lnIndex).ImageDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\DMD Images\"
                GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                If GameList(lnIndex).ImageDMD = "" Then
                    GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            If GameList(lnIndex).ImageDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\DMD Videos\"
                GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", False)
                If GameList(lnIndex).ImageDMD = "" Then
                    GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", False)
                End If
            End If
            If GameList(lnIndex).ImageDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\DMD Images\"
                GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                If GameList(lnIndex).ImageDMD = "" Then
                    GameList(lnIndex).ImageDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for default DMD image
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\DMD Images\"
            ' Loose image-only search kept apart from `ImageDMD`, so a still image is available
            ' even when the DMD above resolved to a video.
            GameList(lnIndex).ImageDefaultDMD = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg")
            If GameList(lnIndex).ImageDefaultDMD = "" Then
                GameList(lnIndex).ImageDefaultDMD = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg")
            End If

            ' check for full DMD (videos first, then images)
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\FullDMD Videos\"
            ' Full DMD follows the DMD order exactly, but with its own "FullDMD" folders and no
            ' matching default-image field.
            GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", True)
            If GameList(lnIndex).ImageFullDMD = "" Then
                GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", True)
            End If
            If GameList(lnIndex).ImageFullDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\FullDMD Images\"
                GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                If GameList(lnIndex).ImageFullDMD = "" Then
                    GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            If GameList(lnIndex).ImageFullDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\FullDMD Videos\"
                GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", False)
                If GameList(lnIndex).ImageFullDMD = "" Then
                    GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", False)
                End If
            End If
            If GameList(lnIndex).ImageFullDMD = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\FullDMD Images\"
                GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                If GameList(lnIndex).ImageFullDMD = "" Then
                    GameList(lnIndex).ImageFullDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for topper (videos first, then images)
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Topper Videos\"
            ' Topper media: videos are accepted in `.mp4`, `.m4v`, `.f4v` and `.flv`, images in
            ' `.apng`, `.png` and `.jpg`.
            GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", True)
            If GameList(lnIndex).ImageTopper = "" Then
                GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", True)
            End If
            If GameList(lnIndex).ImageTopper = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Topper Images\"
                GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                If GameList(lnIndex).ImageTopper = "" Then
                    GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            If GameList(lnIndex).ImageTopper = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Topper Videos\"
                GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv", False)
                If GameList(lnIndex).ImageTopper = "" Then
                    GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv", False)
                End If
            End If
            If GameList(lnIndex).ImageTopper = "" Then
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Topper Images\"
                GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                If GameList(lnIndex).ImageTopper = "" Then
                    GameList(lnIndex).ImageTopper = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for default topper image
            lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Topper Images\"
            ' Loose image-only topper search stored apart from `ImageTopper`, in the same way as
            ' the default backglass and DMD images.
            GameList(lnIndex).ImageDefaultTopper = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg")
            If GameList(lnIndex).ImageDefaultTopper = "" Then
                GameList(lnIndex).ImageDefaultTopper = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg")
            End If

            ' check for real DMD (videos first, then images)
            If RealDmdColor = True Then
                ' `RealDmdColor` chooses between the color and the plain real-DMD folders, for
                ' both the video and the image passes.
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Color Videos\"
            Else
                lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Videos\"
            End If
            ' Real DMD is the only media type that also accepts `.avi` videos.
            GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv;.avi", True)
            If GameList(lnIndex).ImageRealDMD = "" Then
                GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv;.avi", True)
            End If
            If GameList(lnIndex).ImageRealDMD = "" Then
                If RealDmdColor = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Color Images\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Images\"
                End If
                GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", True)
                If GameList(lnIndex).ImageRealDMD = "" Then
                    GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", True)
                End If
            End If
            If GameList(lnIndex).ImageRealDMD = "" Then
                If RealDmdColor = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Color Videos\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Videos\"
                End If
                GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".mp4;.m4v;.f4v;.flv;.avi", False)
                If GameList(lnIndex).ImageRealDMD = "" Then
                    GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".mp4;.m4v;.f4v;.flv;.avi", False)
                End If
            End If
            If GameList(lnIndex).ImageRealDMD = "" Then
                If RealDmdColor = True Then
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Color Images\"
                Else
                    lsSearchFolder = lsMediaFolder & GameList(lnIndex).SystemName & "\Real DMD Images\"
                End If
                GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg", False)
                If GameList(lnIndex).ImageRealDMD = "" Then
                    GameList(lnIndex).ImageRealDMD = GetFile(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg", False)
                End If
            End If

            ' check for flyer images in all flyer folders
            For Each lsSearchFolder In alFlyerFolders
                ' Each folder gives at most one file, from the primary names or else the alternate
                ' names; folders with no match add nothing to the list.
                lsFlyerImage = GetFileLoose(lsSearchFolder, GameList(lnIndex).TableName, GameList(lnIndex).Description, ".apng;.png;.jpg")
                If lsFlyerImage = "" Then
                    lsFlyerImage = GetFileLoose(lsSearchFolder, GameList(lnIndex).AltTableName, GameList(lnIndex).AltGameName, ".apng;.png;.jpg")
                End If
                If lsFlyerImage <> "" Then
                    ' Grows the array by one and writes into the new last slot. `ImageFlyers` must
                    ' already be an array (an empty one has `UBound` -1), because `UBound` of
                    ' Nothing raises an exception.
                    ReDim Preserve GameList(lnIndex).ImageFlyers(UBound(GameList(lnIndex).ImageFlyers) + 1)
                    GameList(lnIndex).ImageFlyers(UBound(GameList(lnIndex).ImageFlyers)) = lsFlyerImage
                End If
            Next

        Next

        ' fill missing media from the database defaults of the matching system
        For lnIndex As Integer = 0 To UBound(GameList)
            ' Runs as a second pass after every table has been searched. System names are compared
            ' case-insensitively, and only fields that are still empty are filled.
            For lnIndexB As Integer = 0 To UBound(Databases)
                If LCase(Databases(lnIndexB).systemname) = LCase(GameList(lnIndex).SystemName) Then
                    If GameList(lnIndex).TableVideo = "" Then GameList(lnIndex).TableVideo = Databases(lnIndexB).sysdefaultvideotable
                    If GameList(lnIndex).ImageBackglass = "" Then GameList(lnIndex).ImageBackglass = Databases(lnIndexB).sysdefaultimagebg
                    If GameList(lnIndex).ImageTopper = "" Then GameList(lnIndex).ImageTopper = Databases(lnIndexB).sysdefaultimagetopper
                    If GameList(lnIndex).ImageDMD = "" Then GameList(lnIndex).ImageDMD = Databases(lnIndexB).sysdefaultimagedmd
                    If GameList(lnIndex).ImageRealDMD = "" Then
                        If RealDmdColor = True Then
                            ' The color or plain real-DMD default is picked by the same
                            ' `RealDmdColor` switch used for the folder search.
                            GameList(lnIndex).ImageRealDMD = Databases(lnIndexB).sysdefaultvideodmdrealc
                        Else
                            GameList(lnIndex).ImageRealDMD = Databases(lnIndexB).sysdefaultvideodmdreal
                        End If
                    End If

                    ' The first database with a matching system name supplies the defaults; later
                    ' databases for the same system are never consulted.
                    Exit For
                End If
            Next
        Next

        If tableVideosOnly = True Then Array.Copy(GameList, MasterGameList, UBound(GameList) + 1)

        ' Logs the elapsed milliseconds of the full pass, from the tick count taken before the
        ' per-table loop.
        Call LogMessage("Took: " & (Environment.TickCount - lnSearchStartTime).ToString & "ms")

    End Sub

End Class
