Imports System.IO
Imports System.Text

Partial Public Class MainForm
    Inherits Form

#Region "Game List Procedure"

    'read gamelist 
    Private Sub LoadGamesFromXml(ByVal tmpmenu As String, ByVal vpsystem As String, ByVal romfolder As String, ByVal add As Boolean, ByVal menuoption As String, ByVal newgameentry As String, ByVal isFrontEnd As Boolean, ByVal fleep1 As Boolean)

        ' Drops a ".xml" suffix regardless of case, so "Arcade.XML" and "Arcade" are stored alike.
        ' A value of just ".xml" is left as is.
        If Len(newgameentry) > 4 AndAlso LCase(Strings.Right(newgameentry, 4)) = ".xml" Then newgameentry = Mid(newgameentry, 1, Len(newgameentry) - 4)

        Dim strArr() As String
        Dim strArr_count As Integer
        Dim intArr_count As Integer
        Dim intArr_max As Integer

        Dim myfader As StreamReader
        myfader = AppConstants.MainForm.readfilesfromphysicalfolders(tmpmenu)
        ' Carriage returns are dropped before splitting on line feeds, so CRLF and LF files both
        ' give one element per line. Parsing is line based, so every tag must open and close on
        ' the same line as its value.
        strArr = Split(Replace(myfader.ReadToEnd, vbCr, ""), vbLf)
        myfader.Close()
        myfader.Dispose()

        strArr_count = 0
        ' Each call reserves 30000 spare slots after the current last entry. Everything this call
        ' appends, from the XML and from the folder scan, has to fit in them. For an empty list
        ' the upper bound becomes 29999.
        intArr_max = UBound(GameList)
        If UBound(GameList) < 0 Then
            ReDim GameList(intArr_max + 30000)
        Else
            ReDim Preserve GameList(intArr_max + 30000)
        End If
        ' intArr_count always points at the last filled entry, and each new entry goes at
        ' intArr_count + 1.
        intArr_count = intArr_max
        Dim x As Integer = 0
        Dim tmpx As Integer = 0
        Dim xlower As String = ""

        MenusLoaded.Add(tmpmenu)

        Dim DisabledGames As New StringBuilder

        For Each varitem As String In strArr
            If varitem <> "" Then
                If varitem.Contains("<") AndAlso varitem.Contains(">") Then

                    xlower = varitem.ToLower

                    ' A "<game name=" line starts a new entry. All tag lines after it fill that
                    ' entry until the next game line.
                    tmpx = FindMatchIndexWithFilter(xlower, "<game name=""", "")
                    'name=
                    If tmpx > 0 Then
                        strArr_count += 1
                        intArr_count += 1
                        ' The name is the text between the first quote after the match and the
                        ' next quote. For example, <game name="Space Race (Acme 1980)"> gives
                        ' Space Race (Acme 1980).
                        tmpx = InStr(tmpx, varitem, """") + 1
                        x = InStr(tmpx, varitem, """")
                        GameList(intArr_count).boolRock = fleep1
                        GameList(intArr_count).m_menuoption = newgameentry ' menuname

                        ' Backslashes are hidden behind a marker while convertslashes runs and are
                        ' put back afterwards, so it does not change the path separators in the
                        ' name.
                        Dim temp As String = Replace(Mid(varitem, tmpx, x - tmpx), "\", "isslashstripped")
                        GameList(intArr_count).tablename = Replace(convertslashes(temp), "isslashstripped", "\")

                        ' A name containing a backslash is treated as a path. The full value is
                        ' kept in m_manualtablename and tablename becomes the file name alone. If
                        ' GetFileName throws, tablename keeps the full path.
                        If InStr(GameList(intArr_count).tablename, "\") > 0 Then
                            GameList(intArr_count).m_manualtablename = GameList(intArr_count).tablename
                            Try
                                GameList(intArr_count).tablename = Path.GetFileName(GameList(intArr_count).tablename)
                            Catch ex As Exception

                            End Try

                        End If

                        'we assume all global parameters are alike.
                        GameList(intArr_count).SystemSection = vpsystem
                        GameList(intArr_count).SystemName = romfolder
                        GameList(intArr_count).boolAddTable = add
                        GameList(intArr_count).AltTableName = GameList(intArr_count).tablename
                        GameList(intArr_count).m_customocmd = menuoption
                        GameList(intArr_count).MatchedTableName = Nothing
                        ' The three hide flags default to True. Only the matching hidedmd,
                        ' hidetopper or hidebackglass tag can change them.
                        GameList(intArr_count).HideDMD = True
                        GameList(intArr_count).HideBackglass = True
                        GameList(intArr_count).HideHead = True

                        ' Cuts the short name at the first "(" and then at the first "[", but only
                        ' when at least two characters come before it, then trims. "Space Race
                        ' (Acme 1980) [v2]" becomes "Space Race". A name starting with "(" is kept
                        ' whole.
                        If InStr(GameList(intArr_count).AltTableName, "(") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "(") - 1))
                        If InStr(GameList(intArr_count).AltTableName, "[") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "[") - 1))

                        ' Every new entry starts with an empty ImageFlyers array rather than
                        ' Nothing.
                        ReDim GameList(intArr_count).ImageFlyers(-1)

                    End If

                    'description => description
                    If intArr_count >= 0 Then
                        tmpx = FindMatchIndexWithFilter(xlower, "<description>", GameList(intArr_count).Description)
                        If tmpx > 0 Then
                            ' The value is the text between the first ">" after the tag and the
                            ' next "<". An empty element yields an empty string.
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).Description = convertslashes(Mid(varitem, tmpx, x - tmpx))
                            GameList(intArr_count).AltGameName = GameList(intArr_count).Description
                            ' The description gets the same "(" and "[" trimming as
                            ' tablenameshort.
                            If InStr(GameList(intArr_count).AltGameName, "(") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "(") - 1))
                            If InStr(GameList(intArr_count).AltGameName, "[") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "[") - 1))
                        End If

                        'manufacturer => Manufacturer
                        tmpx = FindMatchIndexWithFilter(xlower, "<manufacturer>", GameList(intArr_count).Manufacturer)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).Manufacturer = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'comment => comment
                        tmpx = FindMatchIndexWithFilter(xlower, "<comment>", GameList(intArr_count).GameComment)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).GameComment = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'author => Author
                        tmpx = FindMatchIndexWithFilter(xlower, "<author>", GameList(intArr_count).author)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).author = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'theme => theme
                        tmpx = FindMatchIndexWithFilter(xlower, "<theme>", GameList(intArr_count).theme)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).theme = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'gridposition => GridPosition
                        tmpx = FindMatchIndexWithFilter(xlower, "<gridposition>", GameList(intArr_count).GridPosition)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            ' Grid positions are lowercased and every space is removed, so "Row 2"
                            ' is stored as "row2".
                            GameList(intArr_count).GridPosition = Replace(LCase(convertslashes(Mid(varitem, tmpx, x - tmpx))), " ", "")
                        End If

                        'type => classification
                        tmpx = FindMatchIndexWithFilter(xlower, "<type>", GameList(intArr_count).classification)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).classification = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'rom => Rom
                        tmpx = FindMatchIndex(xlower, "<rom>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).rom = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'year => year
                        tmpx = FindMatchIndexWithFilter(xlower, "<year>", GameList(intArr_count).Year)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).Year = Trim(convertslashes(Mid(varitem, tmpx, x - tmpx)))
                        End If

                        'hidedmd => Hide Dmd
                        tmpx = FindMatchIndex(xlower, "<hidedmd>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            ' An empty element such as <hidedmd></hidedmd> counts as True, the
                            ' same as the default.
                            If x = tmpx Then
                                GameList(intArr_count).HideDMD = True
                            Else
                                GameList(intArr_count).HideDMD = ParseBoolean(convertslashes(Mid(varitem, tmpx, x - tmpx)))
                            End If
                        End If

                        'hidetopper => hide Topper
                        tmpx = FindMatchIndex(xlower, "<hidetopper>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            If x = tmpx Then
                                GameList(intArr_count).HideHead = True
                            Else
                                GameList(intArr_count).HideHead = ParseBoolean(convertslashes(Mid(varitem, tmpx, x - tmpx)))
                            End If
                        End If

                        'hidebackglass => hide backglass
                        tmpx = FindMatchIndex(xlower, "<hidebackglass>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            If x = tmpx Then
                                GameList(intArr_count).HideBackglass = True
                            Else
                                GameList(intArr_count).HideBackglass = ParseBoolean(convertslashes(Mid(varitem, tmpx, x - tmpx)))
                            End If
                        End If

                        'rating => Rating
                        tmpx = FindMatchIndex(xlower, "<rating>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            Dim myvar As String = Mid(varitem, tmpx, x - tmpx)
                            Dim myint As Integer = 0

                            ' A value that is numeric but not a whole number, such as "3.5",
                            ' leaves the rating at 0. Integer.Parse fails and the exception is
                            ' caught.
                            If IsNumeric(myvar) Then
                                Try
                                    myint = Integer.Parse(myvar)
                                Catch ex As Exception

                                End Try
                            End If

                            ' Only -1 through 5 are kept. "7" or "-3" become 0.
                            If myint < -1 OrElse myint > 5 Then myint = 0

                            ' Any nonzero rating in a file loaded with fleep1 False sets
                            ' GotFrontGlobb. Nothing in this method clears it again.
                            If myint <> 0 AndAlso Not fleep1 Then
                                GotFrontGlobb = True
                            End If

                            GameList(intArr_count).rating = myint
                        End If

                        'sendkeysonstart => Startup Keys
                        tmpx = FindMatchIndex(xlower, "SendKeysOnStart".ToLower)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).SendKeys_StartCommand = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'sendkeysonexit => Exit Keys
                        tmpx = FindMatchIndex(xlower, "SendKeysOnExit".ToLower)
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).SendKeys_ExitCommand = convertslashes(Mid(varitem, tmpx, x - tmpx))
                        End If

                        'AlternateEXE => Alternate EXE
                        tmpx = FindMatchIndex(xlower, "alternateexe")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")
                            GameList(intArr_count).AlternateEXE = convertslashes(Mid(varitem, tmpx, x - tmpx))
                            ' The alternate program is kept only if ".exe" occurs after the first
                            ' character, ignoring case. "Run.EXE" stays, while ".exe" or "run.bat"
                            ' are cleared.
                            If InStr(LCase(GameList(intArr_count).AlternateEXE), ".exe") <= 1 Then
                                GameList(intArr_count).AlternateEXE = ""
                            End If

                        End If

                        'enabled => list of disabled games
                        tmpx = FindMatchIndex(xlower, "<enabled>")
                        If tmpx > 0 Then
                            tmpx = InStr(tmpx, varitem, ">") + 1
                            x = InStr(tmpx, varitem, "<")

                            If Not ParseBoolean(Mid(varitem, tmpx, x - tmpx)) Then
                                ' Each disabled entry is stored as its GameList index wrapped in
                                ' semicolons, so a later lookup of ";1;" cannot match ";12;". The
                                ' indices are absolute GameList positions, not positions within
                                ' this file.
                                DisabledGames.Append(";" & intArr_count.ToString & ";")
                            End If
                        End If

                    End If
                End If
            End If
        Next

        ' The folder scan runs only when AutoAddTablesFrontEnd is true and isFrontEnd is False.
        If ParseBoolean(ConfigReader.GetString("GameManager", "AutoAddTablesFrontEnd", "false")) And Not isFrontEnd Then
            Dim mytemp As String = ConfigReader.GetSystemValue(vpsystem, "tablepath")
            If IsAccessibleDirectory(mytemp) Then

                Dim tempName1 As String
                Dim tmpx1 As Integer
                Dim tmpstr1 As String
                Dim fatfiles As String() = GetFilteredFiles(ConfigReader.GetSystemValue(vpsystem, "tablepath"))
                Dim fatfolders As String()
                Dim fat As String()
                Try
                    ' Directory.GetDirectories returns only the direct subfolders of tablepath.
                    ' Any exception silently ends this subfolder pass. Entries already added stay,
                    ' and the top-level files are still processed below.
                    fatfolders = Directory.GetDirectories(ConfigReader.GetSystemValue(vpsystem, "tablepath"))
                    For Each fatfolder As String In fatfolders
                        fat = GetFilteredFiles(fatfolder)
                        For Each fatvar As String In fat
                            Dim sortablename As String = Trim(LCase(Replace(Path.GetExtension(fatvar), ".", "")))
                            Dim fullname As String = Trim(LCase(Path.GetFileNameWithoutExtension(fatvar)))
                            Dim leaf As String = Trim(Path.GetFileNameWithoutExtension(fatvar))
                            ' leafFNoExt holds the lowercased file name with its extension.
                            ' fullname holds the same without the extension.
                            Dim leafFNoExt As String = Trim(LCase(Path.GetFileName(fatvar)))

                            Dim HadTable As Boolean = False
                            ' Only .vpt, .vpx and .fpt files are candidates. Any other file is
                            ' marked as already present, so it is never added.
                            If sortablename = "vpt" OrElse sortablename = "vpx" OrElse sortablename = "fpt" Then

                                ' The search covers every entry up to the current last one. That
                                ' includes earlier calls and tables added earlier in this scan, so
                                ' a file whose name is already loaded, or that is found twice, is
                                ' added at most once.
                                For i As Integer = 0 To intArr_count
                                    tempName1 = LCase(Trim(GameList(i).tablename))
                                    ' tmpstr1 drops the last dot suffix when the dot is neither
                                    ' the first nor the last character, e.g. "space race.vpx"
                                    ' gives "space race".
                                    tmpx1 = InStrRev(leafFNoExt, ".")
                                    tmpstr1 = leafFNoExt

                                    If tmpx1 > 1 And tmpx1 < Len(leafFNoExt) Then
                                        tmpstr1 = Mid(tmpstr1, 1, tmpx1 - 1)
                                    End If

                                    ' Stored names, lowercased and trimmed, are compared with the
                                    ' file name with and without its extension, first as is and
                                    ' then after convertslashes.
                                    If (tempName1 = leafFNoExt _
                                            OrElse tempName1 = fullname _
                                            OrElse (tempName1 = tmpstr1)) Then
                                        HadTable = True
                                        Exit For

                                    ElseIf (tempName1 = convertslashes(leafFNoExt) _
                                            OrElse tempName1 = convertslashes(fullname) _
                                            OrElse (tempName1 = convertslashes(tmpstr1))) Then
                                        HadTable = True
                                        Exit For

                                    End If
                                Next
                            Else
                                HadTable = True

                            End If

                            ' A table file with no matching entry becomes a new entry named after
                            ' the file without its extension. It gets the same menu, system, ROM
                            ' folder and option values as the XML entries, and m_manualtablename
                            ' holds the full file path.
                            If HadTable = False Then
                                intArr_count = intArr_count + 1
                                GameList(intArr_count).Description = leaf
                                GameList(intArr_count).tablename = leaf
                                GameList(intArr_count).m_manualtablename = fatvar

                                ' NotOnDisk is set on every entry the folder scan creates.
                                GameList(intArr_count).NotOnDisk = True

                                GameList(intArr_count).m_menuoption = newgameentry
                                GameList(intArr_count).SystemSection = vpsystem
                                GameList(intArr_count).SystemName = romfolder
                                GameList(intArr_count).boolAddTable = add
                                GameList(intArr_count).m_customocmd = menuoption
                                GameList(intArr_count).MatchedTableName = Nothing

                                GameList(intArr_count).HideBackglass = True
                                GameList(intArr_count).HideDMD = True
                                GameList(intArr_count).HideHead = True

                                ReDim GameList(intArr_count).ImageFlyers(-1)

                                GameList(intArr_count).AltTableName = GameList(intArr_count).tablename
                                If InStr(GameList(intArr_count).AltTableName, "(") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "(") - 1))
                                If InStr(GameList(intArr_count).AltTableName, "[") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "[") - 1))

                                GameList(intArr_count).AltGameName = GameList(intArr_count).Description
                                If InStr(GameList(intArr_count).AltGameName, "(") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "(") - 1))
                                If InStr(GameList(intArr_count).AltGameName, "[") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "[") - 1))

                                ' A file name ending in "(Maker Year)" supplies the manufacturer
                                ' and year. For "Space Race (Acme 1980)", "(" is at 12 so the
                                ' maker starts at 13. The last space is at 17, and the text after
                                ' it, "1980)", loses its ")". Mid(leaf, 13, 4) then gives "Acme".
                                If Strings.Right(leaf, 1) = ")" Then
                                    Dim lastParentheses As Integer = InStr(leaf, "(")
                                    If lastParentheses > 1 Then
                                        lastParentheses += 1
                                        Dim lastSpace As Integer = InStrRev(leaf, " ", Len(leaf))
                                        ' If the last space comes before the "(", the last
                                        ' underscore is used as the separator instead, as in
                                        ' "Space Race (Acme_1980)".
                                        If lastSpace <= lastParentheses Then
                                            lastSpace = InStrRev(leaf, "_", Len(leaf))
                                        End If
                                        If lastSpace > lastParentheses Then
                                            Dim mslangage As String = Mid(leaf, lastSpace + 1)
                                            If Len(mslangage) > 2 Then
                                                mslangage = Mid(mslangage, 1, Len(mslangage) - 1)
                                                ' Any four characters are taken as the year, without
                                                ' checking that they are digits. A maker name
                                                ' containing spaces keeps them, because the
                                                ' separator is the last space.
                                                If lastSpace > lastParentheses AndAlso Len(mslangage) = 4 Then
                                                    GameList(intArr_count).Manufacturer = Mid(leaf, lastParentheses, lastSpace - lastParentheses)
                                                    GameList(intArr_count).Year = mslangage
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

                For Each fatvar As String In fatfiles
                    Dim sortablename As String = Trim(LCase(Replace(Path.GetExtension(fatvar), ".", "")))
                    Dim fullname As String = Trim(LCase(Path.GetFileNameWithoutExtension(fatvar)))
                    Dim leaf As String = Trim(Path.GetFileNameWithoutExtension(fatvar))
                    Dim leafFNoExt As String = Trim(LCase(Path.GetFileName(fatvar)))

                    Dim HadTable As Boolean = False
                    If sortablename = "vpt" OrElse sortablename = "vpx" OrElse sortablename = "fpt" Then

                        For i As Integer = 0 To intArr_count
                            tempName1 = LCase(Trim(GameList(i).tablename))
                            tmpx1 = InStrRev(leafFNoExt, ".")
                            tmpstr1 = leafFNoExt

                            If tmpx1 > 1 And tmpx1 < Len(leafFNoExt) Then
                                tmpstr1 = Mid(tmpstr1, 1, tmpx1 - 1)
                            End If

                            If (tempName1 = leafFNoExt _
                                    OrElse tempName1 = fullname _
                                    OrElse (tempName1 = tmpstr1)) Then
                                HadTable = True
                                Exit For

                            ElseIf (tempName1 = convertslashes(leafFNoExt) _
                                    OrElse tempName1 = convertslashes(fullname) _
                                    OrElse (tempName1 = convertslashes(tmpstr1))) Then
                                HadTable = True
                                Exit For

                            End If
                        Next
                    Else
                        HadTable = True

                    End If

                    ' Same as the subfolder pass, except that m_manualtablename is not assigned
                    ' for top-level files.
                    If HadTable = False Then
                        intArr_count = intArr_count + 1
                        GameList(intArr_count).Description = leaf
                        GameList(intArr_count).tablename = leaf

                        GameList(intArr_count).NotOnDisk = True

                        GameList(intArr_count).m_menuoption = newgameentry
                        GameList(intArr_count).SystemSection = vpsystem
                        GameList(intArr_count).SystemName = romfolder
                        GameList(intArr_count).boolAddTable = add
                        GameList(intArr_count).m_customocmd = menuoption
                        GameList(intArr_count).MatchedTableName = Nothing

                        GameList(intArr_count).HideBackglass = True
                        GameList(intArr_count).HideDMD = True
                        GameList(intArr_count).HideHead = True

                        ReDim GameList(intArr_count).ImageFlyers(-1)

                        GameList(intArr_count).AltTableName = GameList(intArr_count).tablename
                        If InStr(GameList(intArr_count).AltTableName, "(") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "(") - 1))
                        If InStr(GameList(intArr_count).AltTableName, "[") > 2 Then GameList(intArr_count).AltTableName = Trim(Mid(GameList(intArr_count).AltTableName, 1, InStr(GameList(intArr_count).AltTableName, "[") - 1))

                        GameList(intArr_count).AltGameName = GameList(intArr_count).Description
                        If InStr(GameList(intArr_count).AltGameName, "(") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "(") - 1))
                        If InStr(GameList(intArr_count).AltGameName, "[") > 2 Then GameList(intArr_count).AltGameName = Trim(Mid(GameList(intArr_count).AltGameName, 1, InStr(GameList(intArr_count).AltGameName, "[") - 1))

                        ' Same "(Maker Year)" parsing as in the subfolder pass.
                        If Strings.Right(leaf, 1) = ")" Then
                            Dim lastParentheses As Integer = InStr(leaf, "(")
                            If lastParentheses > 1 Then
                                lastParentheses += 1
                                Dim lastSpace As Integer = InStrRev(leaf, " ", Len(leaf))
                                If lastSpace <= lastParentheses Then
                                    lastSpace = InStrRev(leaf, "_", Len(leaf))
                                End If
                                If lastSpace > lastParentheses Then
                                    Dim mslangage As String = Mid(leaf, lastSpace + 1)
                                    If Len(mslangage) > 2 Then
                                        mslangage = Mid(mslangage, 1, Len(mslangage) - 1)
                                        If lastSpace > lastParentheses AndAlso Len(mslangage) = 4 Then
                                            GameList(intArr_count).Manufacturer = Mid(leaf, lastParentheses, lastSpace - lastParentheses)
                                            GameList(intArr_count).Year = mslangage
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
        If disabledstr <> "" Then

            ' Disabled entries are removed by copying the used part of GameList aside and writing
            ' back only the entries whose index was not recorded, in their original order. Entries
            ' from earlier calls and from the folder scan are never recorded, so they always stay.
            Dim OldTables() As GameEntry
            ReDim OldTables(intArr_count)
            Array.Copy(GameList, OldTables, intArr_count + 1)
            ReDim GameList(intArr_count)
            Dim written As Integer = -1
            ' intArr_count is reused as the loop index over the old positions and is then set to
            ' the new last index.
            For intArr_count = 0 To UBound(GameList)
                If InStr(disabledstr, ";" & intArr_count.ToString & ";") <= 0 Then
                    written += 1
                    GameList(written) = OldTables(intArr_count)
                End If
            Next
            intArr_count = written

        End If
        ' Drops the spare slots so the upper bound is the last used entry. When nothing at all was
        ' loaded, this leaves an empty array with upper bound -1.
        ReDim Preserve GameList(intArr_count)

    End Sub

    ''' <summary>
    ''' The shortest form sets add, hadstats and forceenabled to False, existingtables to 0, no menu
    ''' option, showmessage to True and siflp1 to False.
    ''' </summary>
    Private Sub AddGame(ByVal tmpmenu As String, ByVal vpsystem As String, ByVal romfolder As String)
        AddGameWithOptions(tmpmenu, vpsystem, romfolder, False, False, False, 0, "", True, False)
    End Sub

    Private Sub AddGameWithFlags(ByVal tmpmenu As String, ByVal vpsystem As String, ByVal romfolder As String, ByVal add As Boolean, ByVal hadstats As Boolean, ByVal forceenabled As Boolean, ByVal existingtables As Integer)
        AddGameWithOptions(tmpmenu, vpsystem, romfolder, add, hadstats, forceenabled, existingtables, "", True, False)
    End Sub

    Private Sub AddGameWithExtra(ByVal tmpmenu As String, ByVal vpsystem As String, ByVal romfolder As String, ByVal add As Boolean, ByVal hadstats As Boolean, ByVal forceenabled As Boolean, ByVal existingtables As Integer, ByVal menuoption As String)
        AddGameWithOptions(tmpmenu, vpsystem, romfolder, add, hadstats, forceenabled, existingtables, menuoption, True, False)
    End Sub

    Private Sub AddGameWithOptions(ByVal tmpmenu As String, ByVal vpsystem As String, ByVal romfolder As String, ByVal add As Boolean, ByVal hadstats As Boolean, ByVal forceenabled As Boolean, ByVal existingtables As Integer, ByVal menuoption As String, ByVal showmessage As Boolean, ByVal siflp1 As Boolean)
        ' Every overload ends in LoadGames with an empty final argument.
        LoadGames(tmpmenu, vpsystem, romfolder, add, hadstats, forceenabled, existingtables, menuoption, showmessage, siflp1, "")
    End Sub

    ''' <summary>
    ''' Matches text against terms joined by "|" (any term) or "&amp;" (all terms), where a "!"
    ''' anywhere in a term negates it. The two cannot be mixed: when "|" splits the expression, each
    ''' part goes to MatchesTerm whole, including any "&amp;".
    ''' </summary>
    Private Function MatchesSearchExpression(ByVal text As String, ByVal expression As String) As Boolean
        ' With no "|" or "&" after the first character, the whole expression is one term, and a
        ' leading "|" or "&" stays part of it.
        If InStr(expression, "|") <= 1 And InStr(expression, "&") <= 1 Then
            If InStr(expression, "!") > 0 Then
                ' Every "!" is removed, not just a leading one, and the rest is trimmed. "!acme"
                ' is true when the text does not match "acme".
                expression = Trim(Replace(expression, "!", ""))
                Return Not StringHelper.MatchesTerm(text, expression)
            Else
                Return StringHelper.MatchesTerm(text, expression)
            End If
        Else
            Dim terms As String() = Split(expression, "|")
            Dim matched As Integer
            If UBound(terms) > 0 Then
                For Each term As String In terms
                    If InStr(term, "!") > 0 Then
                        ' Only negated terms are trimmed. Plain terms keep their spaces, so "a |
                        ' b" tests "a " and " b".
                        term = Trim(Replace(term, "!", ""))
                        If Not StringHelper.MatchesTerm(text, term) Then
                            Return True
                        End If
                    ElseIf StringHelper.MatchesTerm(text, term) Then
                        Return True
                    End If
                Next
                Return False
            Else
                terms = Split(expression, "&")
                ' matched starts at -1 and gains one per satisfied term, so it equals
                ' UBound(terms) only when every term holds. For "a&b&!c", all three must hold to
                ' reach 2.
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
