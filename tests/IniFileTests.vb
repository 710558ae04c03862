''' <summary>
''' Checks the IniFile reader and writer against real files, each test in a fresh temporary folder.
''' A test writes a file, reads and changes values through one IniFile, saves, and then opens a
''' second IniFile on the same path to prove the saved text reads back. Missing sections, missing
''' keys and non-numeric values are expected to give the caller's default. A key new to a section
''' must land inside that section, even when the next section already holds the same key or the
''' section header is the file's last line.
''' </summary>
Public Class IniFileTests
    ''' <summary>
    ''' Each call makes its own GUID-named folder, so no two tests share a file; Nothing for text
    ''' creates no file, which is how the missing-file case is set up.
    ''' </summary>
    Private Shared Function TempFile(ByVal name As String, ByVal text As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name)
        ' Line feeds become CR LF, so the parsed file has the same line endings a saved file has.
        If text IsNot Nothing Then IO.File.WriteAllText(file, text.Replace(vbLf, vbCrLf))
        Return file
    End Function

    <Fact>
    Public Sub ReadsWritesSavesAndReadsBack()
        Dim file As String = TempFile("Settings.ini", "[Display]" & vbLf & "  Width = 800 " & vbLf & "Rotate=abc" & vbLf & vbLf & "[Audio]" & vbLf & "StreamVolume=70" & vbLf)
        Dim ini As New IniFile(file)

        ' Section and key are matched without regard to case or surrounding spaces, and the value
        ' " 800 " comes back trimmed as "800".
        Assert.Equal("800", ini.ReadString(" display ", "WIDTH ", ""))
        Assert.Equal(800, ini.ReadInt("Display", "Width", 1))
        ' Rotate=abc is not a number, so ReadInt gives back the default 90 rather than 0.
        Assert.Equal(90, ini.ReadInt("Display", "Rotate", 90))
        Assert.Equal(5, ini.ReadInt("Display", "Missing", 5))
        Assert.Equal("none", ini.ReadString("Nowhere", "Width", "none"))
        ' GetString is expected to return the same trimmed value once BuildValueMap has run.
        ini.BuildValueMap()
        Assert.Equal("800", ini.GetString("Display", "Width", ""))

        ini.WriteInt("Display", "Width", 1024)
        ini.WriteValue("Display", "Height", "768")
        ' A key new to [Display] that is the first key of the next section goes into [Display].
        ini.WriteValue("Display", "StreamVolume", "5")
        ini.WriteInt("Audio", "SampleVolume", 40)
        ini.WriteValue("JoyCodes", "Left", "300")
        ' IsDirty reports unsaved changes, while ReadString already sees the new 1024 before
        ' anything is written to disk.
        Assert.True(ini.IsDirty)
        Assert.Equal("1024", ini.ReadString("Display", "Width", ""))
        ini.SaveToFile()

        Dim again As New IniFile(file)
        Assert.Equal(1024, again.ReadInt("Display", "Width", 0))
        Assert.Equal("768", again.ReadString("Display", "Height", ""))
        ' The untouched StreamVolume=70 in [Audio] survives the save beside the 5 written under
        ' [Display], so equal keys in two sections stay apart.
        Assert.Equal(70, again.ReadInt("Audio", "StreamVolume", 0))
        Assert.Equal(5, again.ReadInt("Display", "StreamVolume", 0))
        Assert.Equal(40, again.ReadInt("Audio", "SampleVolume", 0))
        Assert.Equal(300, again.GetInt("JoyCodes", "Left", 0))
        Assert.True(again.HasSection("JoyCodes"))
    End Sub

    <Fact>
    Public Sub MissingFileGivesDefaultsAndIsCreatedOnSave()
        ' Only the folder exists here, so the constructor meets a missing file.
        Dim file As String = TempFile("Stats.ini", Nothing)
        Dim ini As New IniFile(file)
        Assert.Equal("x", ini.ReadString("General", "Name", "x"))
        Assert.False(ini.HasSection("General"))

        ini.SetString("Game A", "TimesPlayed", "3")
        ' Save creates the file that the constructor found missing.
        ini.Save()
        Assert.Equal(3, New IniFile(file).ReadInt("Game A", "TimesPlayed", 0))
    End Sub

    <Fact>
    Public Sub SetStringAddsAMissingKeyToItsOwnSection()
        ' The next section starts with the same key, and the last header is the file's last line.
        Dim file As String = TempFile("Stats.ini", "[Game A]" & vbLf & "Rating=2" & vbLf & "[Game B]" & vbLf & "TimesPlayed=5" & vbLf & "[Game C]")
        Dim ini As New IniFile(file)
        ini.SetString("Game A", "TimesPlayed", "1")
        ' [Game C] has no lines after its header, so its new key must be added after the file's
        ' last line.
        ini.SetString("Game C", "TimesPlayed", "9")
        ini.Save()
        Dim again As New IniFile(file)
        Assert.Equal(1, again.ReadInt("Game A", "TimesPlayed", 0))
        Assert.Equal(5, again.ReadInt("Game B", "TimesPlayed", 0))
        Assert.Equal(9, again.ReadInt("Game C", "TimesPlayed", 0))
    End Sub
End Class
