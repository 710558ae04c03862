''' <summary>
''' The state and helpers the game list code uses: loading the databases (LoadGamesFromXml,
''' LoadGames), finding table media (MatchTableArtwork) and the wheel image cache.
''' </summary>
Partial Public Class MainForm

#Region "Settings and statistics"

    ''' <summary>The main settings; the same object as Config.</summary>
    Friend ReadOnly Property ConfigReader As ConfigStore
        Get
            Return Config
        End Get
    End Property

    Private StatsStore As StatsStore = New StatsStore()
    ''' <summary>The stats file version read at the first load; version 1 files are rewritten as 2.</summary>
    Private StatsFileVersion As Integer = 0
    ''' <summary>The date a game first seen now is recorded with: the stats file's last write time, or two years ago.</summary>
    Private StatsFileDate As Date = Date.MinValue

    ''' <summary>
    ''' Reads the play statistics of one entry of GameList, or of MasterGameList with fromMaster set:
    ''' TimesPlayed, LastPlayed (Date.MinValue when never played) and DateModified, the date the
    ''' game was first listed. A game without that date gets StatsFileDate; with storeNew set, the date
    ''' and the description are written to the stats file, which the caller saves afterwards.
    ''' The section is the one the information panel reads: system section and ROM.
    ''' </summary>
    Private Sub LoadGameStats(ByVal index As Integer, ByVal fromMaster As Boolean, ByVal storeNew As Boolean)
        Dim entry As GameEntry
        If fromMaster Then
            entry = MasterGameList(index)
        Else
            entry = GameList(index)
        End If

        Dim systemName As String = entry.SystemSection
        If LCase(systemName) = LCase("Pinball FX2") Then systemName = "PinballFX2"
        If LCase(systemName) = LCase("Pinball FX3") Then systemName = "PinballFX3"
        If LCase(systemName) = LCase("Pinball Arcade") Then systemName = "PinballArcade"
        Dim section As String = AppPaths.StatsSectionName(Replace(systemName & "_" & entry.Rom, " ", "_"))

        entry.TimesPlayed = StatsStore.ReadLong(section, "TimesPlayed", 0L)
        Dim played As Date
        If Date.TryParse(StatsStore.ReadString(section, "LastPlayed", ""), played) Then
            entry.LastPlayed = played
        Else
            entry.LastPlayed = Date.MinValue
        End If

        Dim added As Date
        If Date.TryParse(StatsStore.ReadString(section, "DateAdded", ""), added) Then
            entry.DateModified = added
        Else
            entry.DateModified = StatsFileDate
            If storeNew Then
                StatsStore.WriteValue(section, "DateAdded", StatsFileDate.ToString("yyyy-MM-dd HH:mm:ss"))
                If StatsStore.ReadString(section, "Description", "") = "" Then
                    StatsStore.WriteValue(section, "Description", entry.Description)
                End If
            End If
        End If

        If fromMaster Then
            MasterGameList(index) = entry
        Else
            GameList(index) = entry
        End If
    End Sub

#End Region

#Region "List state"

    Private CurrentFilterText As String = ""
    Private CurrentSortKey As String = ""
    Private FavoritesOnly As Boolean = False
    Private MostPlayedOnly As Boolean = False
    Private RecentlyPlayedOnly As Boolean = False
    Private RecentlyAddedOnly As Boolean = False
    Private SelectedRating As Integer = 0
    Private SystemFilter As String = ""
    Private FilterFilePath As String = ""
    ''' <summary>The categories the category filter chooses from.</summary>
    Private Categories As CategoryEntry() = New CategoryEntry(-1) {}
    Private CurrentGameIndex As Integer = 0
    ''' <summary>The first entry of the visible part of the list.</summary>
    Private ListPosition As Integer = 0
    ''' <summary>The height of one list row; ProgressValue moves in these steps.</summary>
    Private ProgressStep As Integer = 30
    ''' <summary>Every database file read, in load order.</summary>
    Private MenusLoaded As New List(Of String)
    ''' <summary>Set once a database gives any game a rating.</summary>
    Private RatingsFound As Boolean = False

    ''' <summary>Real DMD media come from the "Real DMD Color" folders rather than "Real DMD".</summary>
    Private RealDmdColor As Boolean = False
    ''' <summary>Wheel images are cached at a reduced size.</summary>
    Private bResizeWheelImages As Boolean = False
    ''' <summary>Manufacturer logos are also matched by the year ranges of Company Logos.</summary>
    Private bUseYearMatching As Boolean = True
    ''' <summary>A .directb2s in the system's table folder is taken as the backglass.</summary>
    Private bSearchTablePathForB2S As Boolean = True

    ''' <summary>Category view is shown.</summary>
    Private CATVIEW As Boolean = False
    ''' <summary>A game start, a wheel game or leaving the program is under way.</summary>
    Private Start_Game As Boolean = False
    Private Wheel_Game As Boolean = False
    Private Exit_Game As Boolean = False
    ''' <summary>Set when the window closes because one of the three above is under way.</summary>
    Private Startlist_Alert As Boolean = False

    ''' <summary>Drops a pending request to leave the program.</summary>
    Private Sub RemoveExit()
        IsExitPending = False
        IsShutdownPending = False
    End Sub

    ''' <summary>Puts the message alert back to its resting state: no alert, no status text.</summary>
    Private Sub Restore_MsgAlert()
        Startlist_Alert = False
        StatusText = ""
    End Sub

    ''' <summary>The table files (.vpt, .vpx, .fpt) directly inside folder.</summary>
    Private Function GetFilteredFiles(ByVal folder As String) As String()
        Dim tables As New List(Of String)
        For Each file As String In IO.Directory.GetFiles(folder)
            Select Case LCase(IO.Path.GetExtension(file))
                Case ".vpt", ".vpx", ".fpt"
                    tables.Add(file)
            End Select
        Next
        Return tables.ToArray()
    End Function

    ''' <summary>
    ''' An XML text value as plain text: entity references such as &amp;amp; or &amp;#39; are
    ''' decoded, and a backslash becomes the platform's directory separator, so paths read from a
    ''' database also work where the separator is "/". Callers that must keep a backslash mask it
    ''' first. Nothing gives "".
    ''' </summary>
    Private Function convertslashes(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return Net.WebUtility.HtmlDecode(value).Replace("\", AppConstants.PathSeparator)
    End Function

    ''' <summary>
    ''' Gives every folder holding a database read so far (MenusLoaded) a file watcher, so that a
    ''' change to an XML file there reaches OnConfigChanged. Watchers of an earlier call are dropped.
    ''' </summary>
    Private Sub WriteListOfXMLforWatcher()
        For Each watcher As IO.FileSystemWatcher In FolderWatchers
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        Next

        Dim folders As New List(Of String)
        For Each menu As String In MenusLoaded
            Dim cut As Integer = Math.Max(InStrRev(menu, "\"), InStrRev(menu, "/"))
            If cut > 1 AndAlso Not folders.Contains(Mid(menu, 1, cut - 1)) Then folders.Add(Mid(menu, 1, cut - 1))
        Next

        Dim watchers As New List(Of IO.FileSystemWatcher)
        For Each folder As String In folders
            Try
                Dim watcher As New IO.FileSystemWatcher(StringHelper.ReplaceAll(folder, "\", AppConstants.PathSeparator), "*.xml")
                watcher.NotifyFilter = IO.NotifyFilters.LastWrite Or IO.NotifyFilters.FileName
                AddHandler watcher.Changed, AddressOf OnConfigChanged
                AddHandler watcher.Created, AddressOf OnConfigChanged
                AddHandler watcher.Deleted, AddressOf OnConfigChanged
                AddHandler watcher.Renamed, AddressOf OnConfigChanged
                watcher.EnableRaisingEvents = True
                watchers.Add(watcher)
            Catch ex As Exception
                LogMessage("Cannot watch " & folder & ": " & ex.Message)
            End Try
        Next
        FolderWatchers = watchers.ToArray()
    End Sub

#End Region

#Region "Media files"

    ''' <summary>
    ''' The first file in folder named after tableName or gameName with one of the extensions
    ''' (";"-separated, each tried in order with both names), or "" when there is none or folder is
    ''' empty or missing. With strict set the file must have exactly that name; otherwise its
    ''' cleaned title need only begin with the name's (TryFindFile).
    ''' </summary>
    Private Function GetFile(ByVal folder As String, ByVal tableName As String, ByVal gameName As String, ByVal extensions As String, ByVal strict As Boolean) As String
        Dim bareFolder As String = (folder & "").TrimEnd("\"c, "/"c)
        If bareFolder = "" Then Return ""
        Dim found As String = ""
        For Each extension As String In Split(extensions, ";")
            If extension = "" Then Continue For
            For Each name As String In New String() {tableName, gameName}
                If name = "" Then Continue For
                If strict Then
                    found = bareFolder & "\" & AppPaths.CleanFileName(name) & extension
                    If FileExistsAt(found) Then Return found
                ElseIf TryFindFile(bareFolder, name, extension, found) Then
                    Return FileNameAsOnDisk(found)
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A path found through the folder index (which holds names in lower case) with the file name
    ''' spelled as it is on disk, so that it also opens where file names are case-sensitive.
    ''' </summary>
    Private Function FileNameAsOnDisk(ByVal path As String) As String
        Dim folder As String = AppPaths.DirectoryName(path)
        Dim names As Dictionary(Of String, String) = Nothing
        If Not DiskNames.TryGetValue(folder, names) Then
            names = New Dictionary(Of String, String)()
            For Each file As String In IO.Directory.GetFiles(folder)
                If Not names.ContainsKey(LCase(IO.Path.GetFileName(file))) Then names.Add(LCase(IO.Path.GetFileName(file)), IO.Path.GetFileName(file))
            Next
            DiskNames.Add(folder, names)
        End If
        Dim name As String = Nothing
        If names.TryGetValue(LCase(IO.Path.GetFileName(Replace(path, "\", "/"))), name) Then Return folder & "\" & name
        Return path
    End Function

    ''' <summary>The file names of each folder FileNameAsOnDisk has listed, by their lower-case form; kept for the run, like the folder index.</summary>
    Private DiskNames As New Dictionary(Of String, Dictionary(Of String, String))()

    ''' <summary>GetFile without the exact-name requirement.</summary>
    Private Function GetFileLoose(ByVal folder As String, ByVal tableName As String, ByVal gameName As String, ByVal extensions As String) As String
        Return GetFile(folder, tableName, gameName, extensions, False)
    End Function

    ''' <summary>A system's default media file ("No Table", "No DMD"...), found as GetFile finds it.</summary>
    Private Function FindMediaItem(ByVal folder As String, ByVal firstName As String, ByVal secondName As String, ByVal extensions As String, ByVal strict As Boolean) As String
        Return GetFile(folder, firstName, secondName, extensions, strict)
    End Function

#End Region

#Region "Images"

    ''' <summary>
    ''' An image file as a Bitmap in memory, so the file stays free. It is read through a stream,
    ''' which also takes the paths GDI+ cannot open by name.
    ''' </summary>
    Private Function LoadBitmapFile(ByVal path As String) As Bitmap
        Using stream As IO.Stream = IO.File.OpenRead(path), image As Image = Image.FromStream(stream)
            Return New Bitmap(image)
        End Using
    End Function

    ''' <summary>
    ''' Writes an image to a file as PNG through a stream, so that the paths GDI+ cannot open by
    ''' name (the program folder in its "\\" form) are written where the name says.
    ''' </summary>
    Private Sub SaveBitmapFile(ByVal image As Bitmap, ByVal path As String, ByVal format As Imaging.ImageFormat)
        Using stream As IO.Stream = IO.File.Create(path)
            image.Save(stream, format)
        End Using
    End Sub

    ''' <summary>A wheel image, loaded and shrunk to fit 512 x 512 for the wheel cache.</summary>
    Private Function ResizeImageBmp(ByVal path As String) As Bitmap
        Using source As Bitmap = LoadBitmapFile(path)
            Return FitBitmap(source, 512)
        End Using
    End Function

    ''' <summary>A manufacturer logo shrunk to fit 256 x 256. The source is disposed.</summary>
    Private Function ResizeCompanyImageBmp(ByVal source As Bitmap) As Bitmap
        Try
            Return FitBitmap(source, 256)
        Finally
            source.Dispose()
        End Try
    End Function

    ''' <summary>A new copy of source no larger than size x size, its proportions kept; never enlarged.</summary>
    Private Function FitBitmap(ByVal source As Bitmap, ByVal size As Integer) As Bitmap
        Dim scale As Double = Math.Min(1.0, Math.Min(size / source.Width, size / source.Height))
        Dim result As New Bitmap(Math.Max(1, CInt(source.Width * scale)), Math.Max(1, CInt(source.Height * scale)), Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.DrawImage(source, 0, 0, result.Width, result.Height)
        End Using
        Return result
    End Function

    Private m_WheelCacheFolder As String = AppPaths.AppPath & "\Cache\Wheels\"

    ''' <summary>The folder of the cached wheel images, ending in a separator; made when missing.</summary>
    Private Property WheelCacheFolder As String
        Get
            If Not IO.Directory.Exists(m_WheelCacheFolder) Then
                Try
                    IO.Directory.CreateDirectory(m_WheelCacheFolder)
                Catch ex As Exception
                    LogMessage("Cannot create " & m_WheelCacheFolder & ": " & ex.Message)
                End Try
            End If
            Return m_WheelCacheFolder
        End Get
        Set(value As String)
            m_WheelCacheFolder = value
        End Set
    End Property

    Private ReadOnly Property GifsPathFolder As String
        Get
            Return WheelCacheFolder
        End Get
    End Property

    Private m_WheelLogos As WheelLogoEntry()

    ''' <summary>
    ''' The manufacturer logos of Media\Company Logos (.gif, .apng, .png), sorted by file name and
    ''' read on first use. A logo named "Name (1978-1985)" belongs to manufacturer "name" for those
    ''' years; any other logo matches by its name at any year.
    ''' </summary>
    Private ReadOnly Property WheelNoImageList As WheelLogoEntry()
        Get
            If m_WheelLogos Is Nothing Then
                Dim logos As New List(Of WheelLogoEntry)
                Dim folder As String = AppPaths.BaseDirectory & "\Media\Company Logos"
                Try
                    If IO.Directory.Exists(folder) Then
                        Dim files As String() = IO.Directory.GetFiles(folder)
                        Array.Sort(files, StringComparer.OrdinalIgnoreCase)
                        For Each file As String In files
                            Dim fileName As String = Mid(file, Math.Max(InStrRev(file, "\"), InStrRev(file, "/")) + 1)
                            Dim extension As String = LCase(IO.Path.GetExtension(fileName))
                            If extension <> ".gif" AndAlso extension <> ".apng" AndAlso extension <> ".png" Then Continue For
                            Dim logo As WheelLogoEntry
                            logo.ImageFile = fileName
                            logo.LogoName = LCase(Trim(IO.Path.GetFileNameWithoutExtension(fileName)))
                            logo.FirstYear = 0
                            logo.LastYear = 9999999
                            Dim years As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(logo.LogoName, "^(.*?)\s*\((\d{4})\s*-\s*(\d{4})\)$")
                            If years.Success Then
                                logo.LogoName = years.Groups(1).Value
                                logo.FirstYear = Integer.Parse(years.Groups(2).Value)
                                logo.LastYear = Integer.Parse(years.Groups(3).Value)
                            End If
                            logo.Manufacturer = logo.LogoName
                            logos.Add(logo)
                        Next
                    End If
                Catch ex As Exception
                    LogMessage("Cannot read " & folder & ": " & ex.Message)
                End Try
                m_WheelLogos = logos.ToArray()
            End If
            Return m_WheelLogos
        End Get
    End Property

#End Region

End Class
