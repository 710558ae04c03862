''' <summary>The game list: databases, filters, media matching, the wheel cache and the stats file.</summary>
<Collection("MainForm")>
Public Class ListTests
    ''' <summary>
    ''' This is the program folder as the program writes it, with a \\ prefix and backslashes, so
    ''' expected paths can be built as plain strings.
    ''' </summary>
    Private Shared ReadOnly ProgramFolder As String = "\\" & Replace(BaseFolder.TrimEnd("/"c), "/", "\")

    ''' <summary>Visual Pinball (three games, one disabled) plus an extra list, an enabled and a disabled custom system, a table folder.</summary>
    Private Shared Sub WriteTwoSystems(ByVal extra As String)
        ' Three built-in systems are switched off, the first system's section stays on with a
        ' table folder, and of the two custom systems only System_1, Arcade, is enabled.
        ' AutoAddTablesFrontEnd=true is set so that table files in that folder are expected in the
        ' list.
        WriteBaseFolder("[FuturePinball]" & vbLf & "Enabled=false" & vbLf & "[MFME]" & vbLf & "Enabled=false" & vbLf &
                        "[GameManager]" & vbLf & "AutoAddTablesFrontEnd=true" & vbLf &
                        "[VisualPinball]" & vbLf & "Enabled=true" & vbLf & "tablepath=" & ProgramFolder & "\Tables" & vbLf &
                        "[System_1]" & vbLf & "Enabled=true" & vbLf & "Name=Arcade" & vbLf & "[System_2]" & vbLf & "Enabled=false" & vbLf & "Name=Off" & vbLf & extra)
        ' Extra.xml sits beside the main database file, so it is expected to load as a custom list
        ' of the same system; it supplies a rating and a type as well.
        WriteFile("Databases/Visual Pinball/Extra.xml", "<menu>" & vbLf & "<game name=""Nova (Acme 1990)"">" & vbLf & "<description>Nova (Acme 1990)</description>" & vbLf & "<manufacturer>Acme</manufacturer>" & vbLf & "<year>1990</year>" & vbLf & "<type>EM</type>" & vbLf & "<rating>4</rating>" & vbLf & "</game>" & vbLf & "</menu>" & vbLf)
        WriteFile("Databases/Arcade/Arcade.xml", "<menu>" & vbLf & "<game name=""Blaster"">" & vbLf & "<description>Blaster (Zed 1983)</description>" & vbLf & "<manufacturer>Zed</manufacturer>" & vbLf & "<year>1983</year>" & vbLf & "<rom>blast</rom>" & vbLf & "</game>" & vbLf & "</menu>" & vbLf)
        ' Off is a disabled system, so neither Hidden nor the name Off may appear in the list or
        ' the log.
        WriteFile("Databases/Off/Off.xml", "<menu>" & vbLf & "<game name=""Hidden"">" & vbLf & "<description>Hidden</description>" & vbLf & "</game>" & vbLf & "</menu>" & vbLf)
        ' No database lists Rocket, so it reaches the list only through the table folder; Comet
        ' sits one folder further down.
        WriteFile("Tables/Rocket (Orbit 1979).vpx", "")
        WriteFile("Tables/Sub/Comet (Orbit 1985).vpx", "")
    End Sub

    Private Shared Function Names(ByVal form As MainForm) As String
        ' GameList is longer than the number of games loaded, so only the first GameCount entries
        ' are read.
        Return String.Join(",", form.GameList.Take(form.GameCount).Select(Function(g) g.TableName))
    End Function

    <Fact>
    Public Sub TheStartLoadsEnabledSystemsExtraListsAndTablesSortedAndPadded()
        WriteTwoSystems("")
        Run(Sub(form)
                ' Games from both enabled systems, the extra list and the table folder come in one
                ' list sorted by table name.
                Assert.Equal("Blaster,Comet (Orbit 1985),Nova (Acme 1990),Rocket (Orbit 1979),Space Race (Acme 1980)", Names(form))
                ' The array is sized 5 × 128 = 640, and entry 5 is Blaster again, so the entries
                ' after the count repeat the list from the start.
                Assert.Equal(5 * 128, form.GameList.Length)
                Assert.Equal("Blaster", form.GameList(5).TableName)
                Dim rocket As GameEntry = form.GameList(3)
                ' Rocket comes only from its file, so maker Orbit and year 1979 are read from the
                ' name pattern "Title (Maker Year)".
                Assert.True(rocket.NotInDatabase)
                Assert.Equal({"Orbit", "1979", "Visual Pinball", "VisualPinball"}, {rocket.Manufacturer, rocket.Year, rocket.SystemName, rocket.SystemSection})
                ' A custom system gives its Name as SystemName and its section as SystemSection,
                ' and AltGameName holds the game's name attribute.
                Assert.Equal({"Arcade", "System_1", "Zed", "1983", "Blaster"}, {form.GameList(0).SystemName, form.GameList(0).SystemSection, form.GameList(0).Manufacturer, form.GameList(0).Year, form.GameList(0).AltGameName})
                Assert.Equal(4, form.GameList(2).Rating)
                Assert.Equal("EM", form.GameList(2).classification)
                ' Databases holds only enabled systems: the first system's section, then Arcade.
                Assert.Equal({"Visual Pinball", "Arcade"}, form.Databases.Select(Function(d) d.systemname).ToArray())
            End Sub)
        Dim log As String = IO.File.ReadAllText(Path.Combine(BaseFolder, "LOG", "log.txt"))
        For Each line As String In {"Loading Database: Visual Pinball", "Loading Database: Arcade", "Loading Custom Database: Extra", "Initial load gamelist took: ", "Finding and matching artwork and Videos", "Took: ", "Loading Game Statistics and Scores", "5 games loaded"}
            Assert.Contains(line, log)
        Next
        ' The disabled system leaves no trace in the log.
        Assert.DoesNotContain("Off", log)
    End Sub

    <Fact>
    Public Sub CustomSystemsExtraListsLoadUnderTheSectionTheirSystemTypeNames()
        ' SystemType decides which built-in section a custom system's extra lists are filed under:
        ' 1 gives VisualPinball and 2 gives FuturePinball, as the asserts below expect.
        WriteBaseFolder(VisualPinballOnly & "[System_1]" & vbLf & "Enabled=true" & vbLf & "Name=Retro" & vbLf & "SystemType=1" & vbLf &
                        "[System_2]" & vbLf & "Enabled=true" & vbLf & "Name=Future" & vbLf & "SystemType=2" & vbLf)
        For Each name As String In {"Retro", "Future"}
            ' The main databases are empty, so each game can only come from its Extras list.
            WriteFile("Databases/" & name & "/" & name & ".xml", "<menu>" & vbLf & "</menu>" & vbLf)
            WriteFile("Databases/" & name & "/" & name & " Extras.xml", "<menu>" & vbLf & "<game name=""" & name & " Bounce"">" & vbLf & "<description>" & name & " Bounce</description>" & vbLf & "</game>" & vbLf & "</menu>" & vbLf)
        Next
        Run(Sub(form)
                ' Single fails if a table name is missing or listed twice.
                Dim section = Function(table As String) form.GameList.Take(form.GameCount).Single(Function(g) g.TableName = table).SystemSection
                Assert.Equal("VisualPinball", section("Retro Bounce"))
                Assert.Equal("FuturePinball", section("Future Bounce"))
            End Sub)
    End Sub

    <Fact>
    Public Sub MediaAreFoundByNameAltNameLooseMatchAndSystemDefaults()
        WriteTwoSystems("")
        WriteFile("Media/Visual Pinball/Table Images/Space Race (Acme 1980).png", "x")
        WriteFile("Media/Visual Pinball/Table Videos/Space Race (Acme 1980).mp4", "x")
        ' Comet.mp4 has no maker and year in its name, but it is still expected as Comet (Orbit
        ' 1985)'s table video.
        WriteFile("Media/Visual Pinball/Table Videos/Comet.mp4", "x")
        ' Nova has no table video, so its table image, whose name has an extra word after it,
        ' fills TableVideo.
        WriteFile("Media/Visual Pinball/Table Images/Nova (Acme 1990) night.jpg", "x")
        ' Of the two files named Nova, the .apng is expected as the possible default backglass.
        WriteFile("Media/Visual Pinball/Backglass Images/Nova.apng", "x")
        WriteFile("Media/Visual Pinball/Backglass Images/Nova.png", "x")
        WriteFile("Media/Arcade/DMD Videos/Blaster (Zed 1983) extended.f4v", "x")
        ' With the screen not rotated, Arcade's default table image is the _Horiz file.
        WriteFile("Media/Arcade/Default Images/No Table_Horiz.png", "x")
        WriteFile("Media/Arcade/Default Images/No DMD.png", "x")
        ' A .directb2s in the table folder becomes Nova's backglass, as the folder and file joined
        ' by ---FF---.
        WriteFile("Tables/Nova (Acme 1990).directb2s", "x")
        ' The flyer is found under the short title, without maker and year.
        WriteFile("Media/Flyer Images/Back/Space Race.png", "x")
        Run(Sub(form)
                Dim media As String = ProgramFolder & "\Media\"
                ' Separators are made the same on both sides before the paths are compared.
                Dim same = Sub(expected As String, actual As String) Assert.Equal(Replace(expected, "\", "/"), Replace(actual, "\", "/"))
                same(media & "Visual Pinball\Table Videos\Space Race (Acme 1980).mp4", form.GameList(4).TableVideo)
                same(media & "Visual Pinball\Table Videos\Comet.mp4", form.GameList(1).TableVideo)
                same(media & "Visual Pinball\Table Images\Nova (Acme 1990) night.jpg", form.GameList(2).TableVideo)
                same(ProgramFolder & "\Tables---FF---Nova (Acme 1990).directb2s", form.GameList(2).ImageBackglass)
                same(media & "Visual Pinball\Backglass Images\Nova.apng", form.GameList(2).ImageDefaultBackglassPossible)
                same(media & "Arcade\DMD Videos\Blaster (Zed 1983) extended.f4v", form.GameList(0).ImageDMD)
                ' Rocket has no media, and the first system has no defaults, so its TableVideo
                ' stays empty.
                Assert.Equal("", form.GameList(3).TableVideo)
                same(ProgramFolder & "\Media\Flyer Images\Back\Space Race.png", form.GameList(4).ImageFlyers.Single())
                Assert.Empty(form.GameList(3).ImageFlyers)
                same(media & "Arcade\Default Images\No Table_Horiz.png", form.Databases(1).sysdefaultvideotable)
                same(media & "Arcade\Default Images\No DMD.png", form.Databases(1).sysdefaultimagedmd)
                Assert.Equal("", form.Databases(0).sysdefaultvideotable)
            End Sub)
    End Sub

    <Fact>
    Public Sub ARotatedScreenTakesTheDefaultTableImageFromDefaultImages()
        WriteTwoSystems("[Display]" & vbLf & "Rotate=90" & vbLf)
        WriteFile("Media/Arcade/Default Images/No Table.png", "x")
        ' With Rotate=90 the plain No Table.png is taken instead of the _Horiz one.
        Run(Sub(form) Assert.EndsWith("Arcade/Default Images/No Table.png", Replace(form.Databases(1).sysdefaultvideotable, "\", "/")))
    End Sub

    <Fact>
    Public Sub FolderLookupsFindFilesOnTheFirstAndEveryLaterCall()
        WriteBaseFolder(VisualPinballOnly)
        WriteFile("Media/Lookup/A/Alpha One.png", "x")
        WriteFile("Media/Lookup/B/Beta Two.png", "x")
        WriteFile("Media/Lookup/C/Gamma.png", "x")
        Run(Sub(form)
                Dim folder As String = ProgramFolder & "\Media\Lookup\"
                Dim found As String = ""
                ' A folder looked up again after another one was indexed is searched in its own list.
                For Each lookup As String() In {({"A", "Alpha One"}), ({"A", "Alpha One"}), ({"B", "Beta Two"}), ({"A", "Alpha One"})}
                    ' The lookup name is passed as the message, so a failing entry names itself.
                    Assert.True(form.TryFindFile(folder & lookup(0), lookup(1), ".png", found), lookup(1))
                Next
                ' The first check of a file in a folder not yet indexed finds it, as later checks do.
                Assert.True(CBool(CallMethod(form, "TryLoadDirectoryIndex", folder & "C\Gamma.png")))
                Assert.True(CBool(CallMethod(form, "TryLoadDirectoryIndex", folder & "C\Gamma.png")))
            End Sub)
    End Sub

    <Fact>
    Public Sub WheelCacheImagesCarryTheManufacturerAndSystemLogos()
        WriteTwoSystems("")
        ' The wheels are 80 by 40; the maker and system logos are smaller, at 40 by 20 and 30 by
        ' 20.
        WriteImage("Media/Visual Pinball/Wheel Images/Space Race (Acme 1980).png", Drawing.Color.Red, 80, 40)
        WriteImage("Media/Visual Pinball/Wheel Images/Comet (Orbit 1985).gif", Drawing.Color.Red, 80, 40)
        WriteImage("Media/Company Logos/Acme.png", Drawing.Color.Red, 40, 20)
        WriteImage("Media/System Overlay Logos/visual pinball.png", Drawing.Color.Red, 30, 20)
        Dim cache As String = Path.Combine(BaseFolder, "Cache", "Wheels")
        ' The cache is emptied so the only file found in it afterwards must be the one this run
        ' made.
        If Directory.Exists(cache) Then Directory.Delete(cache, True)
        Run(Sub(form)
                Assert.EndsWith("Wheel Images\Space Race (Acme 1980).png", form.GameList(4).ImageWheel)
                ' Nothing in the program sets OverlayMode; the list is loaded again from the databases with it set.
                form.MasterGameList = New GameEntry(-1) {}
                form.OverlayMode = 3
                CallMethod(form, "LoadGamesFiltered", form.YearPrefixFilter, form.ManufacturerFilter, form.CategoryFilter)
                ' The cache file name joins section, manufacturer, table name and OverlayMode:
                ' VisualPinball, Acme, Space Race (Acme 1980), 3, then .png.
                Assert.Equal(ProgramFolder & "\Cache\Wheels\VisualPinballAcmeSpace Race (Acme 1980)3.png", form.GameList(4).ImageWheel)
                ' Comet, whose maker Orbit has no logo image, keeps its original .gif wheel and
                ' adds nothing to the cache.
                Assert.EndsWith("Comet (Orbit 1985).gif", form.GameList(1).ImageWheel)
            End Sub)
        Dim cached As String = Path.Combine(cache, "VisualPinballAcmeSpace Race (Acme 1980)3.png")
        Assert.Equal({cached}, Directory.GetFiles(cache))
        ' The cached file carries the source wheel's write time, compared to the second with the
        ' "s" format.
        Assert.Equal(IO.File.GetLastWriteTime(Path.Combine(BaseFolder, "Media/Visual Pinball/Wheel Images/Space Race (Acme 1980).png")).ToString("s"), IO.File.GetLastWriteTime(cached).ToString("s"))
        Using image As New Drawing.Bitmap(cached)
            Assert.Equal(80, image.Width)
            ' The width stays 80 while the height grows past 40, so the logos add rows; the pixel
            ' checks expect opaque pixels near both top corners and a transparent top middle.
            Assert.True(image.Height > 40)
            Assert.Equal(255, image.GetPixel(78, 1).A)
            Assert.Equal(255, image.GetPixel(1, 1).A)
            Assert.Equal(0, image.GetPixel(40, 0).A)
        End Using
    End Sub

    <Fact>
    Public Sub StatsAreReadIntoTheListAndWrittenBackAsVersion2()
        WriteTwoSystems("")
        ' A version 1 stats file for Blaster only; afterwards the file must say version 2, and the
        ' DateAdded value becomes Blaster's DateModified.
        WriteFile("Databases/Statistics.ini", "[General]" & vbLf & "Version=1" & vbLf & "[System_1_blast]" & vbLf & "TimesPlayed=7" & vbLf & "LastPlayed=2026-01-02 10:00:00" & vbLf & "SecondsPlayed=99" & vbLf & "DateAdded=2025-03-04 05:06:07" & vbLf)
        Run(Sub(form)
                Assert.Equal(7L, form.GameList(0).TimesPlayed)
                Assert.Equal(New Date(2026, 1, 2, 10, 0, 0), form.GameList(0).LastPlayed)
                Assert.Equal(New Date(2025, 3, 4, 5, 6, 7), form.GameList(0).DateModified)
                ' A game with no stats section reads as never played: 0 times and Date.MinValue.
                Assert.Equal(0L, form.GameList(1).TimesPlayed)
                Assert.Equal(Date.MinValue, form.GameList(1).LastPlayed)
            End Sub)
        Dim stats As New IniFile(Path.Combine(BaseFolder, "Databases", "Statistics.ini"))
        Assert.Equal(2, stats.ReadInt("General", "Version", 0))
        Assert.Equal(99L, stats.ReadLong("System_1_blast", "SecondsPlayed", 0L))
        Assert.Equal("2025-03-04 05:06:07", stats.ReadString("System_1_blast", "DateAdded", ""))
        ' Blaster's existing section gets no Description, while games without stats get new
        ' sections keyed like System_1_blast, as section, underscore and ROM, so an empty ROM
        ' gives VisualPinball_.
        Assert.Equal("", stats.ReadString("System_1_blast", "Description", ""))
        Assert.Equal("Space Race (Acme 1980)", stats.ReadString("VisualPinball_", "Description", ""))
        Assert.NotEqual("", stats.ReadString("VisualPinball_", "DateAdded", ""))
    End Sub

    <Fact>
    Public Sub FiltersKeepTheGamesTheirFieldsAndTermsSelect()
        WriteTwoSystems("")
        WriteFile("Databases/Statistics.ini", "[General]" & vbLf & "Version=2" & vbLf & "[System_1_blast]" & vbLf & "TimesPlayed=7" & vbLf & "LastPlayed=2026-01-02 10:00:00" & vbLf)
        ' Only files with a [Filter] section count, so Not a filter.ini is left out and three
        ' files remain.
        WriteFile("Databases/All Systems/Acme only.ini", "[Filter]" & vbLf & "System=all systems" & vbLf & "Manufacturer=acme" & vbLf)
        ' Terms.ini keeps years 1980 to 1989, descriptions matching space* or comet*, and makers
        ' other than orbit; Comet fails on its maker, so only Space Race passes.
        WriteFile("Databases/All Systems/Terms.ini", "[Filter]" & vbLf & "System=visual pinball" & vbLf & "Year_From=1980" & vbLf & "Year_To=1989" & vbLf & "Description=space*|comet*" & vbLf & "Manufacturer=!orbit" & vbLf)
        ' Terms joined with & must all hold: the file name contains an a and no parenthesis, which
        ' leaves only Blaster.
        WriteFile("Databases/All Systems/Both.ini", "[Filter]" & vbLf & "System=all systems" & vbLf & "File=*a*&!*(*" & vbLf)
        WriteFile("Databases/All Systems/Not a filter.ini", "[Other]" & vbLf & "System=x" & vbLf)
        Run(Sub(form)
                ' This wraps the private LoadGames with the third filter empty and the ninth
                ' argument True, and returns the names loaded.
                Dim load = Function(year As String, maker As String, added As Boolean, played As Boolean, recent As Boolean, rating As Integer, system As String, modified As Boolean, filterFile As String) As String
                               CallMethod(form, "LoadGames", year, maker, "", added, played, recent, rating, system, True, modified, filterFile)
                               Return Names(form)
                           End Function
                Assert.Equal(3, form.CustomFilterFiles.Length)
                Dim filters As String = ProgramFolder & "\Databases\All Systems\"
                ' The year filter is a prefix: 198 keeps 1980, 1983 and 1985 and drops Nova's 1990
                ' and Rocket's 1979.
                Assert.Equal("Blaster,Comet (Orbit 1985),Space Race (Acme 1980)", load("198", "", False, False, False, 0, "", False, ""))
                ' AC matches Acme regardless of case.
                Assert.Equal("Nova (Acme 1990),Space Race (Acme 1980)", load("", "AC", False, False, False, 0, "", False, ""))
                Assert.Equal("Blaster", load("", "", False, False, False, 0, "Arcade", False, ""))
                ' The played and recent filters both keep only Blaster, the one game with stats.
                Assert.Equal("Blaster", load("", "", False, True, False, 0, "", False, ""))
                Assert.Equal("Blaster", load("", "", False, False, True, 0, "", False, ""))
                ' A rating of 4 keeps only Nova, whose rating comes from the extra list.
                Assert.Equal("Nova (Acme 1990)", load("", "", False, False, False, 4, "", False, ""))
                Assert.Equal("", load("", "", True, False, False, 0, "", False, ""))
                ' The modified filter keeps all five games.
                Assert.Equal(5, load("", "", False, False, False, 0, "", True, "").Split(","c).Length)
                ' ||ALLSYS|| turns the list into one entry per enabled system, marked IsSystem.
                load("", "", False, False, False, 0, "||ALLSYS||", False, "")
                Assert.Equal({"Visual Pinball", "Arcade"}, form.GameList.Take(form.GameCount).Select(Function(g) g.Description).ToArray())
                Assert.True(form.GameList(0).IsSystem)
                ' Acme only.ini applies to all systems and keeps the two Acme games.
                Assert.Equal("Nova (Acme 1990),Space Race (Acme 1980)", load("", "", False, False, False, 0, "", False, filters & "Acme only.ini"))
                Assert.Equal("Space Race (Acme 1980)", load("", "", False, False, False, 0, "", False, filters & "Terms.ini"))
                Assert.Equal("Blaster", load("", "", False, False, False, 0, "", False, filters & "Both.ini"))
            End Sub)
    End Sub
End Class
