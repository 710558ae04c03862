' Builds the form's shared GameList array from a game database file and, if configured, the
' system's table folder. It also provides the overloaded entry points into LoadGames and a
' search-expression matcher. LoadGamesFromXml reads the database line by line: each game line
' starts a new entry, and the tag lines after it fill that entry in. Next, when folder scanning is
' on, it adds table files that no existing entry names. Entries whose enabled tag reads false are
' removed last, and GameList is cut back to its filled entries. GameList, MenusLoaded and
' RatingsFound are form state that this method adds to rather than resets, so repeated calls
' append one database after another.
Imports System.IO
Imports System.Text

Partial Public Class MainForm
    Inherits Form

#Region "Game List Procedure"

    'read gamelist 
    Private Sub LoadGamesFromXml(ByVal databaseFile As String, ByVal systemConfigSection As String, ByVal systemDisplayName As String, ByVal isCustomSystem As Boolean, ByVal extraListName As String, ByVal menuPath As String, ByVal skipFolderScan As Boolean, ByVal isExtraList As Boolean)

        ' Drops a trailing ".xml" in any case from the menu path, so "Visual.XML" becomes
        ' "Visual"; a path of four characters or fewer, such as ".xml" itself, is left as it is.
        If Len(menuPath) > 4 AndAlso LCase(Strings.Right(menuPath, 4)) = ".xml" Then menuPath = Mid(menuPath, 1, Len(menuPath) - 4)

        Dim fileLines() As String
        Dim strArr_count As Integer
        Dim lastEntryIndex As Integer
        Dim startUpperBound As Integer

        Dim databaseReader As StreamReader
        databaseReader = AppConstants.MainForm.OpenTextFile(databaseFile)
        ' Removing every carriage return before splitting on line feeds gives the same lines for
        ' CRLF and LF files; blank lines become empty strings, which the loop skips.
        fileLines = Split(Replace(databaseReader.ReadToEnd, vbCr, ""), vbLf)
        databaseReader.Close()
        databaseReader.Dispose()

        strArr_count = 0
        ' Entries already in GameList from earlier calls are kept, and this call appends after
        ' them.
        startUpperBound = UBound(GameList)
        ' An empty array has upper bound -1, so it becomes 30000 slots (0 to 29999); otherwise
        ' Preserve keeps the existing entries and adds 30000 spare slots. Everything this call
        ' adds, from the file and the folder scan together, has to fit in those spare slots, and
        ' the unused surplus is cut off at the end.
        If UBound(GameList) < 0 Then
            ReDim GameList(startUpperBound + 30000)
        Else
            ReDim Preserve GameList(startUpperBound + 30000)
        End If
        ' lastEntryIndex always points at the last filled entry, and each new entry goes at
        ' lastEntryIndex + 1.
        lastEntryIndex = startUpperBound
        Dim x As Integer = 0
        Dim valueStart As Integer = 0
        Dim lineLower As String = ""

        ' The database is recorded as loaded before any of its lines is parsed.
        MenusLoaded.Add(databaseFile)

        ' Collects ";index;" markers for entries to drop once parsing and scanning are done.
        Dim DisabledGames As New StringBuilder

        For Each xmlLine As String In fileLines
            If xmlLine <> "" Then
                ' Only lines containing both angle brackets are parsed, and each value must sit on
                ' the same line as its opening tag.
                If xmlLine.Contains("<") AndAlso xmlLine.Contains(">") Then

                    ' Tags are searched for in the lowercased copy so that they match in any case,
                    ' while values are cut from the original line so that they keep their case;
                    ' positions found in the copy are used to search the original.
                    lineLower = xmlLine.ToLower

                    valueStart = FindMatchIndexWithFilter(lineLower, "<game name=""", "")
                    'name=
                    If valueStart > 0 Then
                        ' A game line opens a new entry, and every tag line after it, up to the
                        ' next game line, fills this entry.
                        strArr_count += 1
                        lastEntryIndex += 1
                        ' The name is the text between the first quote at or after the match and
                        ' the next quote, so <game name="Space Race (Acme 1980)"> gives Space Race
                        ' (Acme 1980).
                        valueStart = InStr(valueStart, xmlLine, """") + 1
                        x = InStr(valueStart, xmlLine, """")
                        GameList(lastEntryIndex).FromCustomDatabase = isExtraList
                        ' This is the menu path after any ".xml" suffix has been removed.
                        GameList(lastEntryIndex).m_menuoption = menuPath ' menuname

                        ' Backslashes are swapped for a placeholder around convertslashes and
                        ' restored afterwards, so the name keeps its backslashes whatever
                        ' convertslashes does to them.
                        Dim temp As String = Replace(Mid(xmlLine, valueStart, x - valueStart), "\", "isslashstripped")
                        GameList(lastEntryIndex).tablename = Replace(convertslashes(temp), "isslashstripped", "\")

                        ' A name containing a backslash is treated as a path: the full text goes
                        ' to m_manualtablename and tablename keeps only the part after the last
                        ' separator. If Path.GetFileName throws, for example on characters that
                        ' are invalid in a path, tablename stays the full text.
                        If InStr(GameList(lastEntryIndex).tablename, "\") > 0 Then
                            GameList(lastEntryIndex).m_manualtablename = GameList(lastEntryIndex).tablename
                            Try
                                GameList(lastEntryIndex).tablename = Path.GetFileName(GameList(lastEntryIndex).tablename)
                            Catch ex As Exception

                            End Try

                        End If

                        'we assume all global parameters are alike.
                        GameList(lastEntryIndex).SystemSection = systemConfigSection
                        GameList(lastEntryIndex).SystemName = systemDisplayName
                        GameList(lastEntryIndex).boolAddTable = isCustomSystem
                        GameList(lastEntryIndex).AltTableName = GameList(lastEntryIndex).tablename
                        GameList(lastEntryIndex).CustomDatabaseName = extraListName
                        GameList(lastEntryIndex).MatchedTableName = Nothing
                        ' Each new entry starts with all three hide flags True; a later hide tag
                        ' changes a flag only when it has a non-empty value.
                        GameList(lastEntryIndex).HideDMD = True
                        GameList(lastEntryIndex).HideBackglass = True
                        GameList(lastEntryIndex).HideTopperScreen = True

                        ' AltTableName drops a trailing "(...)" part when "(" has at least two
                        ' characters before it. In "Space Race (Acme 1980)" the "(" is at 12, so
                        ' Mid(...,1,11) trimmed gives "Space Race"; "(X) Race" keeps its bracket
                        ' because "(" is at 1.
                        If InStr(GameList(lastEntryIndex).AltTableName, "(") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "(") - 1))
                        ' The "[" cut runs on the result of the "(" cut, so "Race [v2] (1980)"
                        ' first becomes "Race [v2]" and then "Race".
                        If InStr(GameList(lastEntryIndex).AltTableName, "[") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "[") - 1))

                        ' Every new entry starts with an empty ImageFlyers array rather than
                        ' Nothing.
                        ReDim GameList(lastEntryIndex).ImageFlyers(-1)

                    End If

                    'description => description
                    If lastEntryIndex >= 0 Then
                        ' The guard skips tag lines only while lastEntryIndex is still -1, that
                        ' is, when GameList was empty and no game line has been read yet. This
                        ' search and the other text-field searches pass the field's current value
                        ' to FindMatchIndexWithFilter; the rom, hide, rating, key, exe and enabled
                        ' searches use FindMatchIndex without it.
                        valueStart = FindMatchIndexWithFilter(lineLower, "<description>", GameList(lastEntryIndex).Description)
                        If valueStart > 0 Then
                            ' Each value is the text between the first ">" at or after the match
                            ' and the next "<", so "<description>Space Race</description>" gives
                            ' "Space Race"; the closing tag has to be on the same line.
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).Description = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                            ' AltGameName is the description with a trailing "(...)" or "[...]"
                            ' part cut off, by the same two-character rule used for AltTableName.
                            GameList(lastEntryIndex).AltGameName = GameList(lastEntryIndex).Description
                            If InStr(GameList(lastEntryIndex).AltGameName, "(") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "(") - 1))
                            If InStr(GameList(lastEntryIndex).AltGameName, "[") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "[") - 1))
                        End If

                        'manufacturer => Manufacturer
                        valueStart = FindMatchIndexWithFilter(lineLower, "<manufacturer>", GameList(lastEntryIndex).Manufacturer)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).Manufacturer = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'comment => comment
                        valueStart = FindMatchIndexWithFilter(lineLower, "<comment>", GameList(lastEntryIndex).GameComment)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).GameComment = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'author => Author
                        valueStart = FindMatchIndexWithFilter(lineLower, "<author>", GameList(lastEntryIndex).author)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).author = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'theme => theme
                        valueStart = FindMatchIndexWithFilter(lineLower, "<theme>", GameList(lastEntryIndex).theme)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).theme = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'gridposition => GridPosition
                        valueStart = FindMatchIndexWithFilter(lineLower, "<gridposition>", GameList(lastEntryIndex).GridPosition)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            ' Grid positions are lowercased and have every space removed, so "Top
                            ' Left" is stored as "topleft".
                            GameList(lastEntryIndex).GridPosition = Replace(LCase(convertslashes(Mid(xmlLine, valueStart, x - valueStart))), " ", "")
                        End If

                        'type => classification
                        valueStart = FindMatchIndexWithFilter(lineLower, "<type>", GameList(lastEntryIndex).classification)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).classification = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'rom => Rom
                        valueStart = FindMatchIndex(lineLower, "<rom>")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).rom = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'year => year
                        valueStart = FindMatchIndexWithFilter(lineLower, "<year>", GameList(lastEntryIndex).Year)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            ' The year is trimmed, so "<year> 1980 </year>" stores "1980".
                            GameList(lastEntryIndex).Year = Trim(convertslashes(Mid(xmlLine, valueStart, x - valueStart)))
                        End If

                        'hidedmd => Hide Dmd
                        valueStart = FindMatchIndex(lineLower, "<hidedmd>")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            ' An empty element such as <hidedmd></hidedmd> leaves x equal to
                            ' valueStart, and the flag is then set True rather than parsed.
                            If x = valueStart Then
                                GameList(lastEntryIndex).HideDMD = True
                            Else
                                GameList(lastEntryIndex).HideDMD = ParseBoolean(convertslashes(Mid(xmlLine, valueStart, x - valueStart)))
                            End If
                        End If

                        'hidetopper => hide Topper
                        valueStart = FindMatchIndex(lineLower, "<hidetopper>")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            ' The same empty-element rule as hidedmd applies here.
                            If x = valueStart Then
                                GameList(lastEntryIndex).HideTopperScreen = True
                            Else
                                GameList(lastEntryIndex).HideTopperScreen = ParseBoolean(convertslashes(Mid(xmlLine, valueStart, x - valueStart)))
                            End If
                        End If

                        'hidebackglass => hide backglass
                        valueStart = FindMatchIndex(lineLower, "<hidebackglass>")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            ' The same empty-element rule as hidedmd applies here.
                            If x = valueStart Then
                                GameList(lastEntryIndex).HideBackglass = True
                            Else
                                GameList(lastEntryIndex).HideBackglass = ParseBoolean(convertslashes(Mid(xmlLine, valueStart, x - valueStart)))
                            End If
                        End If

                        'rating => Rating
                        valueStart = FindMatchIndex(lineLower, "<rating>")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            Dim ratingText As String = Mid(xmlLine, valueStart, x - valueStart)
                            Dim ratingValue As Integer = 0

                            ' IsNumeric accepts text that Integer.Parse rejects, such as "3.5", so
                            ' the parse is wrapped and a failure leaves the rating at 0.
                            If IsNumeric(ratingText) Then
                                Try
                                    ratingValue = Integer.Parse(ratingText)
                                Catch ex As Exception

                                End Try
                            End If

                            ' Only -1 through 5 are kept; "7" or "-3" become 0.
                            If ratingValue < -1 OrElse ratingValue > 5 Then ratingValue = 0

                            ' Any nonzero rating in a file loaded with isExtraList False sets
                            ' RatingsFound. Nothing in this method clears it again.
                            If ratingValue <> 0 AndAlso Not isExtraList Then
                                RatingsFound = True
                            End If

                            GameList(lastEntryIndex).rating = ratingValue
                        End If

                        'sendkeysonstart => Startup Keys
                        valueStart = FindMatchIndex(lineLower, "SendKeysOnStart".ToLower)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).SendKeys_StartCommand = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'sendkeysonexit => Exit Keys
                        valueStart = FindMatchIndex(lineLower, "SendKeysOnExit".ToLower)
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).SendKeys_ExitCommand = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                        End If

                        'AlternateEXE => Alternate EXE
                        valueStart = FindMatchIndex(lineLower, "alternateexe")
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")
                            GameList(lastEntryIndex).AlternateEXE = convertslashes(Mid(xmlLine, valueStart, x - valueStart))
                            ' An alternate executable is kept only when ".exe", in any case,
                            ' appears at position 2 or later: "VPinball.EXE" is kept, while ".exe"
                            ' alone or a value without it is cleared.
                            If InStr(LCase(GameList(lastEntryIndex).AlternateEXE), ".exe") <= 1 Then
                                GameList(lastEntryIndex).AlternateEXE = ""
                            End If

                        End If

                        'enabled => list of disabled games
                        valueStart = FindMatchIndex(lineLower, "<enabled>")
                        ' An enabled value that ParseBoolean reads as false marks the entry for
                        ' removal; an entry with no enabled tag stays.
                        If valueStart > 0 Then
                            valueStart = InStr(valueStart, xmlLine, ">") + 1
                            x = InStr(valueStart, xmlLine, "<")

                            If Not ParseBoolean(Mid(xmlLine, valueStart, x - valueStart)) Then
                                ' Markers are framed by semicolons so that index 1 is not found
                                ' inside ";12;". The index is the entry's absolute position in
                                ' GameList, not its position in this file.
                                DisabledGames.Append(";" & lastEntryIndex.ToString & ";")
                            End If
                        End If

                    End If
                End If
            End If
        Next

        ' The folder scan runs only when AutoAddTablesFrontEnd is true and skipFolderScan is False.
        If ParseBoolean(ConfigReader.GetString("GameManager", "AutoAddTablesFrontEnd", "false")) And Not skipFolderScan Then
            ' The scan reads the system's tablepath setting; when that folder is not accessible
            ' nothing is scanned and only the database entries remain.
            Dim tableFolder As String = ConfigReader.GetSystemValue(systemConfigSection, "tablepath")
            If IsAccessibleDirectory(tableFolder) Then

                Dim storedName As String
                Dim lastDot As Integer
                Dim nameWithoutSuffix As String
                ' Top-level files are listed here but compared only after every subfolder has been
                ' scanned, so a table found in a subfolder is added in place of a same-named
                ' top-level file.
                Dim topLevelFiles As String() = GetFilteredFiles(ConfigReader.GetSystemValue(systemConfigSection, "tablepath"))
                Dim tableSubfolders As String()
                Dim subfolderFiles As String()
                ' Any exception during the subfolder scan ends it without notice. Entries already
                ' added stay, and the top-level files are still processed afterwards.
                Try
                    tableSubfolders = Directory.GetDirectories(ConfigReader.GetSystemValue(systemConfigSection, "tablepath"))
                    For Each tableSubfolder As String In tableSubfolders
                        subfolderFiles = GetFilteredFiles(tableSubfolder)
                        For Each candidateFile As String In subfolderFiles
                            ' The extension is lowercased and has its dot removed, so "Space
                            ' Race.VPX" gives "vpx".
                            Dim fileExtension As String = Trim(LCase(Replace(Path.GetExtension(candidateFile), ".", "")))
                            Dim baseNameLower As String = Trim(LCase(Path.GetFileNameWithoutExtension(candidateFile)))
                            Dim nameFromFile As String = Trim(Path.GetFileNameWithoutExtension(candidateFile))
                            ' fileNameLower holds the lowercased file name with its extension.
                            ' baseNameLower holds the same without the extension.
                            Dim fileNameLower As String = Trim(LCase(Path.GetFileName(candidateFile)))

                            Dim HadTable As Boolean = False
                            ' Only vpt, vpx and fpt files are candidates; any other file is marked
                            ' as already present so that it is never added.
                            If fileExtension = "vpt" OrElse fileExtension = "vpx" OrElse fileExtension = "fpt" Then

                                ' Each candidate is compared with every entry filled so far,
                                ' including entries from earlier calls and ones this scan has just
                                ' added, so the same table name found in two subfolders is added
                                ' only once.
                                For i As Integer = 0 To lastEntryIndex
                                    storedName = LCase(Trim(GameList(i).tablename))
                                    ' nameWithoutSuffix drops the last dot suffix when the dot is neither
                                    ' the first nor the last character, e.g. "space race.vpx"
                                    ' gives "space race".
                                    lastDot = InStrRev(fileNameLower, ".")
                                    nameWithoutSuffix = fileNameLower

                                    If lastDot > 1 And lastDot < Len(fileNameLower) Then
                                        nameWithoutSuffix = Mid(nameWithoutSuffix, 1, lastDot - 1)
                                    End If

                                    ' The stored name is lowercased and trimmed, and it matches if
                                    ' it equals the file name with or without its extension. The
                                    ' second branch repeats the test with each form passed through
                                    ' convertslashes, which covers database names that went
                                    ' through that conversion.
                                    If (storedName = fileNameLower _
                                            OrElse storedName = baseNameLower _
                                            OrElse (storedName = nameWithoutSuffix)) Then
                                        HadTable = True
                                        Exit For

                                    ElseIf (storedName = convertslashes(fileNameLower) _
                                            OrElse storedName = convertslashes(baseNameLower) _
                                            OrElse (storedName = convertslashes(nameWithoutSuffix))) Then
                                        HadTable = True
                                        Exit For

                                    End If
                                Next
                            Else
                                HadTable = True

                            End If

                            If HadTable = False Then
                                ' An unmatched table file becomes a new entry named after its file
                                ' name without the extension, with the full path kept in
                                ' m_manualtablename.
                                lastEntryIndex = lastEntryIndex + 1
                                GameList(lastEntryIndex).Description = nameFromFile
                                GameList(lastEntryIndex).tablename = nameFromFile
                                GameList(lastEntryIndex).m_manualtablename = candidateFile

                                ' NotInDatabase is set on every entry the folder scan creates.
                                GameList(lastEntryIndex).NotInDatabase = True

                                ' The new entry takes the same menu, system and custom-list values
                                ' as the database entries; FromCustomDatabase, rating and the
                                ' other tag fields are not set here.
                                GameList(lastEntryIndex).m_menuoption = menuPath
                                GameList(lastEntryIndex).SystemSection = systemConfigSection
                                GameList(lastEntryIndex).SystemName = systemDisplayName
                                GameList(lastEntryIndex).boolAddTable = isCustomSystem
                                GameList(lastEntryIndex).CustomDatabaseName = extraListName
                                GameList(lastEntryIndex).MatchedTableName = Nothing

                                GameList(lastEntryIndex).HideBackglass = True
                                GameList(lastEntryIndex).HideDMD = True
                                GameList(lastEntryIndex).HideTopperScreen = True

                                ReDim GameList(lastEntryIndex).ImageFlyers(-1)

                                GameList(lastEntryIndex).AltTableName = GameList(lastEntryIndex).tablename
                                If InStr(GameList(lastEntryIndex).AltTableName, "(") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "(") - 1))
                                If InStr(GameList(lastEntryIndex).AltTableName, "[") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "[") - 1))

                                GameList(lastEntryIndex).AltGameName = GameList(lastEntryIndex).Description
                                If InStr(GameList(lastEntryIndex).AltGameName, "(") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "(") - 1))
                                If InStr(GameList(lastEntryIndex).AltGameName, "[") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "[") - 1))

                                ' A file name ending in "(Maker Year)" supplies the manufacturer
                                ' and year. For "Space Race (Acme 1980)", "(" is at 12 so the
                                ' maker starts at 13. The last space is at 17, and the text after
                                ' it, "1980)", loses its ")". Mid(nameFromFile, 13, 4) then gives "Acme".
                                If Strings.Right(nameFromFile, 1) = ")" Then
                                    Dim makerStart As Integer = InStr(nameFromFile, "(")
                                    If makerStart > 1 Then
                                        makerStart += 1
                                        Dim lastSpace As Integer = InStrRev(nameFromFile, " ", Len(nameFromFile))
                                        If lastSpace <= makerStart Then
                                            ' With no usable space, the last underscore is used
                                            ' instead: in "Space_Race_(Acme_1980)" the "_" at 17
                                            ' gives "1980)" and the manufacturer "Acme".
                                            lastSpace = InStrRev(nameFromFile, "_", Len(nameFromFile))
                                        End If
                                        If lastSpace > makerStart Then
                                            Dim yearText As String = Mid(nameFromFile, lastSpace + 1)
                                            If Len(yearText) > 2 Then
                                                yearText = Mid(yearText, 1, Len(yearText) - 1)
                                                ' After its last character is dropped the year must
                                                ' be exactly four characters long; "(Acme 80)" gives
                                                ' "80", so no manufacturer or year is set.
                                                If lastSpace > makerStart AndAlso Len(yearText) = 4 Then
                                                    GameList(lastEntryIndex).Manufacturer = Mid(nameFromFile, makerStart, lastSpace - makerStart)
                                                    GameList(lastEntryIndex).Year = yearText
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    Next
                Catch ex As Exception
                End Try

                ' Top-level files go through the same match and add steps as subfolder files,
                ' except that m_manualtablename is not set, so these entries carry only the bare
                ' name.
                For Each candidateFile As String In topLevelFiles
                    Dim fileExtension As String = Trim(LCase(Replace(Path.GetExtension(candidateFile), ".", "")))
                    Dim baseNameLower As String = Trim(LCase(Path.GetFileNameWithoutExtension(candidateFile)))
                    Dim nameFromFile As String = Trim(Path.GetFileNameWithoutExtension(candidateFile))
                    Dim fileNameLower As String = Trim(LCase(Path.GetFileName(candidateFile)))

                    Dim HadTable As Boolean = False
                    If fileExtension = "vpt" OrElse fileExtension = "vpx" OrElse fileExtension = "fpt" Then

                        For i As Integer = 0 To lastEntryIndex
                            storedName = LCase(Trim(GameList(i).tablename))
                            lastDot = InStrRev(fileNameLower, ".")
                            nameWithoutSuffix = fileNameLower

                            If lastDot > 1 And lastDot < Len(fileNameLower) Then
                                nameWithoutSuffix = Mid(nameWithoutSuffix, 1, lastDot - 1)
                            End If

                            If (storedName = fileNameLower _
                                    OrElse storedName = baseNameLower _
                                    OrElse (storedName = nameWithoutSuffix)) Then
                                HadTable = True
                                Exit For

                            ElseIf (storedName = convertslashes(fileNameLower) _
                                    OrElse storedName = convertslashes(baseNameLower) _
                                    OrElse (storedName = convertslashes(nameWithoutSuffix))) Then
                                HadTable = True
                                Exit For

                            End If
                        Next
                    Else
                        HadTable = True

                    End If

                    If HadTable = False Then
                        lastEntryIndex = lastEntryIndex + 1
                        GameList(lastEntryIndex).Description = nameFromFile
                        GameList(lastEntryIndex).tablename = nameFromFile

                        GameList(lastEntryIndex).NotInDatabase = True

                        GameList(lastEntryIndex).m_menuoption = menuPath
                        GameList(lastEntryIndex).SystemSection = systemConfigSection
                        GameList(lastEntryIndex).SystemName = systemDisplayName
                        GameList(lastEntryIndex).boolAddTable = isCustomSystem
                        GameList(lastEntryIndex).CustomDatabaseName = extraListName
                        GameList(lastEntryIndex).MatchedTableName = Nothing

                        GameList(lastEntryIndex).HideBackglass = True
                        GameList(lastEntryIndex).HideDMD = True
                        GameList(lastEntryIndex).HideTopperScreen = True

                        ReDim GameList(lastEntryIndex).ImageFlyers(-1)

                        GameList(lastEntryIndex).AltTableName = GameList(lastEntryIndex).tablename
                        If InStr(GameList(lastEntryIndex).AltTableName, "(") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "(") - 1))
                        If InStr(GameList(lastEntryIndex).AltTableName, "[") > 2 Then GameList(lastEntryIndex).AltTableName = Trim(Mid(GameList(lastEntryIndex).AltTableName, 1, InStr(GameList(lastEntryIndex).AltTableName, "[") - 1))

                        GameList(lastEntryIndex).AltGameName = GameList(lastEntryIndex).Description
                        If InStr(GameList(lastEntryIndex).AltGameName, "(") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "(") - 1))
                        If InStr(GameList(lastEntryIndex).AltGameName, "[") > 2 Then GameList(lastEntryIndex).AltGameName = Trim(Mid(GameList(lastEntryIndex).AltGameName, 1, InStr(GameList(lastEntryIndex).AltGameName, "[") - 1))

                        If Strings.Right(nameFromFile, 1) = ")" Then
                            Dim makerStart As Integer = InStr(nameFromFile, "(")
                            If makerStart > 1 Then
                                makerStart += 1
                                Dim lastSpace As Integer = InStrRev(nameFromFile, " ", Len(nameFromFile))
                                If lastSpace <= makerStart Then
                                    lastSpace = InStrRev(nameFromFile, "_", Len(nameFromFile))
                                End If
                                If lastSpace > makerStart Then
                                    Dim yearText As String = Mid(nameFromFile, lastSpace + 1)
                                    If Len(yearText) > 2 Then
                                        yearText = Mid(yearText, 1, Len(yearText) - 1)
                                        If lastSpace > makerStart AndAlso Len(yearText) = 4 Then
                                            GameList(lastEntryIndex).Manufacturer = Mid(nameFromFile, makerStart, lastSpace - makerStart)
                                            GameList(lastEntryIndex).Year = yearText
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                Next
            End If
        End If

        'remove the disabled games.

        Dim disabledstr As String = DisabledGames.ToString
        ' Removal runs only when some entry was disabled, and it runs after the folder scan, which
        ' only appends; the stored indexes therefore still point at the right entries, and scanned
        ' entries are never removed.
        If disabledstr <> "" Then

            Dim OldTables() As GameEntry
            ' OldTables receives a copy of entries 0 to lastEntryIndex. GameList is then recreated
            ' at that size, which drops the spare slots, and refilled in order with the entries
            ' whose index has no marker.
            ReDim OldTables(lastEntryIndex)
            Array.Copy(GameList, OldTables, lastEntryIndex + 1)
            ReDim GameList(lastEntryIndex)
            Dim written As Integer = -1
            ' lastEntryIndex is reused as the loop index over the old positions and is then set to
            ' the new last index.
            For lastEntryIndex = 0 To UBound(GameList)
                ' For example, markers ";3;;7;" over entries 0 to 9 copy the other eight entries
                ' to positions 0 to 7, and written ends at 7.
                If InStr(disabledstr, ";" & lastEntryIndex.ToString & ";") <= 0 Then
                    written += 1
                    GameList(written) = OldTables(lastEntryIndex)
                End If
            Next
            ' Entries from earlier calls are checked as well, but disabledstr holds only the
            ' indexes recorded during this call.
            lastEntryIndex = written

        End If
        ' Trims GameList to its filled entries; if nothing was ever added, lastEntryIndex is -1
        ' and GameList becomes an empty array again, which the next call's UBound check expects.
        ReDim Preserve GameList(lastEntryIndex)

    End Sub

    ''' <summary>
    ''' The shortest form sets onlyFavorites, onlyMostPlayed and onlyRecentlyPlayed to False, ratingFilter to 0, no menu
    ''' option, matchArtwork to True and onlyRecentlyAdded to False.
    ''' </summary>
    Private Sub LoadGamesFiltered(ByVal yearPrefix As String, ByVal manufacturerPrefix As String, ByVal categoryName As String)
        LoadGamesWithOptions(yearPrefix, manufacturerPrefix, categoryName, False, False, False, 0, "", True, False)
    End Sub

    ''' <summary>
    ''' Works like LoadGamesFiltered but with caller-chosen favourite, most-played, recently-played
    ''' and rating filters; the system is still empty, matchArtwork is True and onlyRecentlyAdded is
    ''' False.
    ''' </summary>
    Private Sub LoadGamesWithFlags(ByVal yearPrefix As String, ByVal manufacturerPrefix As String, ByVal categoryName As String, ByVal onlyFavorites As Boolean, ByVal onlyMostPlayed As Boolean, ByVal onlyRecentlyPlayed As Boolean, ByVal ratingFilter As Integer)
        LoadGamesWithOptions(yearPrefix, manufacturerPrefix, categoryName, onlyFavorites, onlyMostPlayed, onlyRecentlyPlayed, ratingFilter, "", True, False)
    End Sub

    ''' <summary>
    ''' Adds systemToShow to the filters of LoadGamesWithFlags.
    ''' </summary>
    Private Sub LoadGamesForSystem(ByVal yearPrefix As String, ByVal manufacturerPrefix As String, ByVal categoryName As String, ByVal onlyFavorites As Boolean, ByVal onlyMostPlayed As Boolean, ByVal onlyRecentlyPlayed As Boolean, ByVal ratingFilter As Integer, ByVal systemToShow As String)
        LoadGamesWithOptions(yearPrefix, manufacturerPrefix, categoryName, onlyFavorites, onlyMostPlayed, onlyRecentlyPlayed, ratingFilter, systemToShow, True, False)
    End Sub

    Private Sub LoadGamesWithOptions(ByVal yearPrefix As String, ByVal manufacturerPrefix As String, ByVal categoryName As String, ByVal onlyFavorites As Boolean, ByVal onlyMostPlayed As Boolean, ByVal onlyRecentlyPlayed As Boolean, ByVal ratingFilter As Integer, ByVal systemToShow As String, ByVal matchArtwork As Boolean, ByVal onlyRecentlyAdded As Boolean)
        ' Every overload ends here, and LoadGames receives an empty string as its final argument.
        LoadGames(yearPrefix, manufacturerPrefix, categoryName, onlyFavorites, onlyMostPlayed, onlyRecentlyPlayed, ratingFilter, systemToShow, matchArtwork, onlyRecentlyAdded, "")
    End Sub

    ''' <summary>
    ''' Tests text against a search expression made of terms joined by "|" (any one term) or "&amp;"
    ''' (every term), where a "!" in a term negates it. Each term is tested with
    ''' StringHelper.MatchesTerm.
    ''' </summary>
    Private Function MatchesSearchExpression(ByVal text As String, ByVal expression As String) As Boolean
        ' A "|" or "&" counts only at position 2 or later, so "|abc" is tested as the single term
        ' "|abc". Every "!" is removed, not only a leading one, so "!wizard" returns True when
        ' "wizard" does not match.
        If InStr(expression, "|") <= 1 And InStr(expression, "&") <= 1 Then
            If InStr(expression, "!") > 0 Then
                expression = Trim(Replace(expression, "!", ""))
                Return Not StringHelper.MatchesTerm(text, expression)
            Else
                Return StringHelper.MatchesTerm(text, expression)
            End If
        Else
            ' "|" is split first, and an "&" inside a "|" piece is not split again: "a|b&c" tests
            ' "a" and then "b&c" as one whole term.
            Dim terms As String() = Split(expression, "|")
            Dim matched As Integer
            If UBound(terms) > 0 Then
                ' Terms are trimmed only when they are negated, so in "a | b" the terms "a " and "
                ' b" reach MatchesTerm with their spaces.
                For Each term As String In terms
                    If InStr(term, "!") > 0 Then
                        term = Trim(Replace(term, "!", ""))
                        If Not StringHelper.MatchesTerm(text, term) Then
                            ' A negated term satisfies the any-term test as soon as its text does
                            ' not match.
                            Return True
                        End If
                    ElseIf StringHelper.MatchesTerm(text, term) Then
                        Return True
                    End If
                Next
                Return False
            Else
                terms = Split(expression, "&")
                ' matched starts at -1 and rises once per satisfied term, so it equals
                ' UBound(terms) only when every term is satisfied: "a&b&!c" has upper bound 2 and
                ' needs all three terms to reach 2.
                matched = -1
                If UBound(terms) > 0 Then
                    For Each term As String In terms
                        If InStr(term, "!") > 0 Then
                            term = Trim(Replace(term, "!", ""))
                            If Not StringHelper.MatchesTerm(text, term) Then
                                matched += 1
                            End If
                        ElseIf StringHelper.MatchesTerm(text, term) Then
                            matched += 1
                        End If
                    Next
                    If matched = UBound(terms) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        End If
    End Function

#End Region

End Class
