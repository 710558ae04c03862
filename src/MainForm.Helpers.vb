' Provides MainForm's helpers for finding files, checking folders, logging, launching sessions,
' fading music, drawing outlined text and parsing small settings. File lookup uses one shared
' in-memory index. For each folder seen, DirectorySearchLists holds a sorted list of
' "extension|cleaned title" keys and DirectoryFileLists holds its raw names. A sorted "folder|"
' key in DirectoryKeys is mapped back to that list position through DirectoryOrder, and
' TryFindFile and TryLoadDirectoryIndex both extend this index. Folder checks go through
' IsAccessibleDirectory, which caches its last answer and may try to reconnect a mapped drive
' letter not yet recorded in TriedDrives. Both session runners save the process priority before
' LaunchSelected and restore it afterwards; the hidden one also swaps GameList for one configured
' entry.
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds a file in folder whose extension matches and whose cleaned title begins with the
    ''' cleaned title of fileName. Every "the" left after CleanTitle is removed, even inside words.
    ''' On success foundPath gets the folder in the caller's case plus the stored lowercase file
    ''' name; on failure foundPath is not touched. A folder's search list is built on first use and
    ''' kept in the shared index, so later lookups in that folder need only binary searches.
    ''' </summary>
    Public Function TryFindFile(ByVal folder As String, ByVal fileName As String, ByVal extension As String, ByRef foundPath As String) As Boolean

        ' Names shorter than four characters, including Nothing (Len 0), are rejected before any
        ' index work.
        If Len(fileName) < 4 Then
            TryFindFile = False
            Exit Function
        End If

        ' The placeholder file name makes DirectoryName return the folder itself rather than its
        ' parent; this copy keeps the caller's case for building foundPath.
        Dim strDisplayPath As String = AppPaths.DirectoryName(folder & AppConstants.PathSeparator & "test.test")

        ' The index key is the lowercased folder plus "|". So "c:\t" and "c:\tables" give the
        ' distinct keys "c:\t|" and "c:\tables|", and only an exact folder match finds an existing
        ' index.
        folder = AppPaths.DirectoryName(folder.ToLower & AppConstants.PathSeparator & "test.test")
        ' DirectoryKeys is kept sorted so this binary search works; a non-negative result means
        ' the folder is already indexed.
        Dim intFolderIndex As Integer = Array.BinarySearch(DirectoryKeys, folder & "|")



        fileName = StringHelper.InLowerCase(fileName)
        If intFolderIndex > -1 Then
            ' DirectoryEntries caches the search list of the last folder used and is swapped only
            ' when the folder changes. DirectoryOrder turns the key's sorted position into the
            ' position at which that folder's list was appended to DirectorySearchLists.
            If LastDirectoryIndex <> intFolderIndex OrElse LastDirectory <> folder Then
                LastDirectoryIndex = intFolderIndex
                LastDirectory = folder
                intFolderIndex = DirectoryOrder(intFolderIndex)
                DirectoryEntries = CType(DirectorySearchLists(intFolderIndex), String())
            End If

            ' A folder indexed as empty or inaccessible has a list with highest index below 0, so
            ' nothing can match.
            If StringHelper.HighestIndex(DirectoryEntries) < 0 Then
                TryFindFile = False
                Exit Function
            End If


            ' The request is brought into the stored "ext|title" form; for example ".TXT" becomes
            ' "txt", giving "txt|" followed by the cleaned title.
            extension = StringHelper.ReplaceAll(StringHelper.InLowerCase(extension), ".", "")
            fileName = extension & "|" & StringHelper.ReplaceAll(CleanTitle(fileName), "the", "")
            ' Stored entries are "ext|title" & Chr(0) & file name, so the bare key sorts ahead of
            ' the entries that extend it and a hit usually comes back negative. Not of a negative
            ' result is the insertion point: -3 gives 2, the first entry sorting after the key.
            ' That entry is taken if it starts with the key. Only that one entry is checked, so
            ' among titles sharing the prefix the first in sort order wins.
            Dim intEntryIndex As Integer = Array.BinarySearch(DirectoryEntries, fileName)
            If intEntryIndex >= 0 Then
                ' Field 1 after splitting on Chr(0) is the lowercase file name as listed in the
                ' folder.
                foundPath = strDisplayPath & AppConstants.PathSeparator & Split(DirectoryEntries(intEntryIndex), Chr(0))(1)
                TryFindFile = True
            ElseIf (Not intEntryIndex) <= StringHelper.HighestIndex(DirectoryEntries) Then
                If DirectoryEntries(Not intEntryIndex).StartsWith(fileName, StringComparison.Ordinal) Then
                    foundPath = strDisplayPath & AppConstants.PathSeparator & Split(DirectoryEntries(Not intEntryIndex), Chr(0))(1)
                    TryFindFile = True
                Else
                    TryFindFile = False
                End If
            Else
                TryFindFile = False
            End If


        Else
            ' The folder is not yet indexed. It is listed, its search list is built, and both
            ' lists plus its key are appended to the shared index before searching.
            Dim intCtr1 As Integer
            ' DirectoryEntries is overwritten below, so the next lookup of the last folder loads it again.
            LastDirectory = ""
            ' An inaccessible folder still gets an empty entry in the index, so later calls return
            ' False without listing it again.
            If IsAccessibleDirectory(strDisplayPath) = True Then
                DirectoryEntries = Me.ListFiles(strDisplayPath)
                For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryEntries)
                    ' Entries are reduced to lowercase bare names so they match the lowercase keys
                    ' built below.
                    DirectoryEntries(intCtr1) = Path.GetFileName(DirectoryEntries(intCtr1).ToLower)
                Next intCtr1
                If StringHelper.HighestIndex(DirectoryEntries) > 0 Then
                    Array.Sort(DirectoryEntries)
                End If
            Else
                ReDim DirectoryEntries(-1)
            End If

            ' DirectoryFileLists and DirectorySearchLists are appended together so both hold this
            ' folder at the position DirectoryOrder will point to.
            DirectoryFileLists.Add(DirectoryEntries)

            Dim strSearchEntries(StringHelper.HighestIndex(DirectoryEntries)) As String
            For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryEntries)
                ' Each file name is turned into the request's key form. For "table.vpx" the entry
                ' is "vpx|", then the cleaned title of "table", then Chr(0) and "table.vpx".
                strSearchEntries(intCtr1) = StringHelper.ReplaceAll(Path.GetExtension(DirectoryEntries(intCtr1)), ".", "") & "|" & StringHelper.ReplaceAll(CleanTitle(Path.GetFileNameWithoutExtension(DirectoryEntries(intCtr1))), "the", "") & Chr(0) & DirectoryEntries(intCtr1)
            Next intCtr1
            Array.Sort(strSearchEntries)

            DirectorySearchLists.Add(strSearchEntries)

            ' DirectoryKeys is rebuilt and re-sorted for every new folder, so existing keys can
            ' change position; that is why DirectoryOrder is recomputed below.
            DirectoryKeyList.Add(folder & "|")
            DirectoryKeys = CType(DirectoryKeyList.ToArray(GetType(String)), String())

            ReDim DirectoryKeyOrder(StringHelper.HighestIndex(DirectoryKeys))
            For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryKeys)
                ' Each key is tagged with its insertion position before sorting. Say "d:\b|" was
                ' added first and "c:\a|" second: the tagged strings sort like the keys, giving
                ' DirectoryOrder = {1, 0}. The "00" prefix is harmless because Integer.Parse
                ' ignores leading zeros.
                DirectoryKeyOrder(intCtr1) = DirectoryKeys(intCtr1) & Chr(0) & "00" & intCtr1.ToString & Chr(0) & folder
            Next intCtr1
            Array.Sort(DirectoryKeys)
            Array.Sort(DirectoryKeyOrder)
            ReDim DirectoryOrder(StringHelper.HighestIndex(DirectoryKeys))
            For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryKeys)
                DirectoryOrder(intCtr1) = Integer.Parse(Split(DirectoryKeyOrder(intCtr1), Chr(0))(1))
            Next intCtr1


            ' An empty or inaccessible folder stays indexed but yields False.
            If StringHelper.HighestIndex(strSearchEntries) < 0 Then
                TryFindFile = False
                Exit Function
            End If

            ' Builds the same key and runs the same search as the cached branch, this time against
            ' the list just built.
            extension = StringHelper.ReplaceAll(StringHelper.InLowerCase(extension), ".", "")
            fileName = extension & "|" & StringHelper.ReplaceAll(CleanTitle(fileName), "the", "")
            Dim intEntryIndex As Integer = Array.BinarySearch(strSearchEntries, fileName)
            If intEntryIndex >= 0 Then
                foundPath = strDisplayPath & AppConstants.PathSeparator & Split(strSearchEntries(intEntryIndex), Chr(0))(1)
                TryFindFile = True
            ElseIf (Not intEntryIndex) <= StringHelper.HighestIndex(strSearchEntries) Then
                If strSearchEntries(Not intEntryIndex).StartsWith(fileName, StringComparison.Ordinal) Then
                    foundPath = strDisplayPath & AppConstants.PathSeparator & Split(strSearchEntries(Not intEntryIndex), Chr(0))(1)
                    TryFindFile = True
                Else
                    TryFindFile = False
                End If
            Else
                TryFindFile = False
            End If

        End If


    End Function


    ''' <summary>
    ''' Reports whether filePath names a file in its folder by listing that folder once and keeping
    ''' the lowercased, trimmed full paths in IndexedFiles. The first call for a folder also adds it
    ''' to the shared search index that TryFindFile reads. It records the folder in
    ''' IndexedDirectories, so later calls for that folder only do a dictionary lookup.
    ''' </summary>
    Private Function TryLoadDirectoryIndex(ByVal filePath As String) As Boolean

        ' strFolderPath keeps the original case for listing; strFileDirectory is lowercased for
        ' the keys.
        Dim strFolderPath As String = AppPaths.DirectoryName(filePath)

        Dim strFileDirectory As String = AppPaths.DirectoryName(filePath).ToLower

        Dim intUnusedValue As Integer = 0


        ' Only the presence of the folder key matters here. The stored value is never read, and
        ' intFolderIndex is overwritten by the file lookup.
        If IndexedDirectories.TryGetValue(strFileDirectory & "|", intUnusedValue) Then
            ' The file is matched in the same lowercase, trimmed form used when IndexedFiles was
            ' filled.
            Return IndexedFiles.TryGetValue(StringHelper.InLowerCase(StringHelper.TrimmedText(filePath)), intUnusedValue)
        End If

        Dim intCtr1 As Integer
        'Check if this folder is indexed
        If IsAccessibleDirectory(strFolderPath) = True Then
            ' IndexedFiles must be filled from the full paths before the following loop cuts the
            ' entries down to bare names.
            IndexedEntries = Me.ListFiles(strFolderPath)
            For intCtr1 = 0 To StringHelper.HighestIndex(IndexedEntries)
                IndexedFiles.Add(StringHelper.InLowerCase(StringHelper.TrimmedText(IndexedEntries(intCtr1))), intCtr1)
            Next intCtr1
            For intCtr1 = 0 To StringHelper.HighestIndex(IndexedEntries)
                IndexedEntries(intCtr1) = Path.GetFileName(IndexedEntries(intCtr1).ToLower)
            Next intCtr1
            ' Sorting puts the names in the order the search list below is built from.
            Array.Sort(IndexedEntries)

        Else
            ReDim IndexedEntries(-1)
        End If

        DirectoryFileLists.Add(IndexedEntries)

        'Build search names array
        Dim strSearchEntries(StringHelper.HighestIndex(IndexedEntries)) As String
        For intCtr1 = 0 To StringHelper.HighestIndex(IndexedEntries)
            strSearchEntries(intCtr1) = StringHelper.ReplaceAll(Path.GetExtension(IndexedEntries(intCtr1)), ".", "") & "|" & StringHelper.ReplaceAll(CleanTitle(Path.GetFileNameWithoutExtension(IndexedEntries(intCtr1))), "the", "") & Chr(0) & IndexedEntries(intCtr1)
        Next intCtr1
        Array.Sort(strSearchEntries)

        DirectorySearchLists.Add(strSearchEntries)

        DirectoryKeyList.Add(strFileDirectory & "|")

        ' Marks the folder so the early return above applies from now on.
        IndexedDirectories.Add(strFileDirectory & "|", 7)
        ' Re-sorts the keys and rebuilds DirectoryOrder the same way as TryFindFile, so entries
        ' from both functions stay in one index.
        DirectoryKeys = CType(DirectoryKeyList.ToArray(GetType(String)), String())
        ReDim DirectoryKeyOrder(StringHelper.HighestIndex(DirectoryKeys))
        For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryKeys)
            DirectoryKeyOrder(intCtr1) = DirectoryKeys(intCtr1) & Chr(0) & "00" & intCtr1.ToString & Chr(0) & strFileDirectory
        Next intCtr1
        Array.Sort(DirectoryKeys)
        Array.Sort(DirectoryKeyOrder)
        ReDim DirectoryOrder(StringHelper.HighestIndex(DirectoryKeys))
        For intCtr1 = 0 To StringHelper.HighestIndex(DirectoryKeys)
            DirectoryOrder(intCtr1) = Integer.Parse(Split(DirectoryKeyOrder(intCtr1), Chr(0))(1))
        Next intCtr1

        'Get index for requested file
        Return IndexedFiles.TryGetValue(StringHelper.InLowerCase(StringHelper.TrimmedText(filePath)), intUnusedValue)

    End Function


    ''' <summary>
    ''' Tells whether folderPath is an existing folder on a drive letter or UNC path. It remembers
    ''' only the most recent path (trimmed and lowercased) and its answer, so repeated checks of the
    ''' same folder skip the disk. Because of this single-slot cache, a folder that failed once
    ''' keeps reporting False until some other path is checked in between.
    ''' </summary>
    Private Function IsAccessibleDirectory(ByRef folderPath As String) As Boolean

        ' Paths under two characters cannot hold a drive letter or UNC prefix. The cache is still
        ' updated, so a repeat call returns at once.
        If Len(folderPath) < 2 Then
            LastCheckedDirectory = StringHelper.TrimmedText(StringHelper.InLowerCase(folderPath))
            LastDirectoryAccessible = False
            Return LastDirectoryAccessible
        End If

        Dim boolRetry As Boolean = False

        If LastCheckedDirectory = StringHelper.TrimmedText(StringHelper.InLowerCase(folderPath)) Then
            Return LastDirectoryAccessible
        End If

        LastCheckedDirectory = StringHelper.TrimmedText(StringHelper.InLowerCase(folderPath))

        ' Only "\\" UNC paths or paths whose second character is ":" go on. A relative path such
        ' as "tables\x" is rejected without touching the disk.
        If (Mid(folderPath, 1, 2) <> "\\" And Not boolRetry) AndAlso Mid(folderPath, 2, 1) <> Chr(58) Then
            LastDirectoryAccessible = False
            Return LastDirectoryAccessible
        End If

        ' Errors from Exists are swallowed so the network-drive retry below still runs.
        Try

            If Directory.Exists(folderPath) = True Then
                LastDirectoryAccessible = True
                Return LastDirectoryAccessible
            End If


        Catch ex As Exception

        End Try

        ' An unreachable drive letter may be a disconnected network mapping. When a reconnection
        ' is attempted, the existence test is repeated once.
        If TryMapNetworkDrive(folderPath) = True Then
            Try
                If Directory.Exists(folderPath) = True Then
                    LastDirectoryAccessible = True
                    Return LastDirectoryAccessible
                End If


            Catch ex As Exception

            End Try
        End If

        LastDirectoryAccessible = False
        Return LastDirectoryAccessible

    End Function

    ''' <summary>
    ''' Tries at most once per drive letter to reconnect a mapped drive. Returns True when a
    ''' reconnection was attempted, not whether it worked.
    ''' </summary>
    Private Function TryMapNetworkDrive(ByVal drive As String) As Boolean


        If Len(drive) < 2 Then
            Return False
        End If

        If Mid(drive, 2, 1) <> Chr(58) Then
            Return False

        End If

        ' Only the letter is kept: "e:\tables" becomes "e".
        drive = Mid(drive, 1, 1)


        ' TriedDrives is a marker string; after "E" is tried it holds "---0-|e---0-|", and that
        ' letter is skipped from then on.
        If InStr(TriedDrives, "---0-|" & StringHelper.InLowerCase(drive) & "---0-|") > 0 Then
            Return False
        End If

        TriedDrives &= "---0-|" & StringHelper.InLowerCase(drive) & "---0-|"

        ' The drive holding the application directory is never remapped.
        If StringHelper.InLowerCase(drive) = Mid(StringHelper.InLowerCase(AppPaths.AppDirectory), 1, 1) Then
            Return False
        End If

        ' An empty answer means no remote path is known for the letter.
        Dim strRemotePath As String = GetNetworkPath(drive & ":")


        If strRemotePath <> "" Then
            ' Maps for this session only (persist False) with no credentials; the outcome is not
            ' checked.
            ConnectNetworkDrive(strRemotePath, CChar(drive), False, Nothing, Nothing)
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Connects sNetworkPath to the given drive letter through AppPaths.AddConnection. Returns
    ''' False on any nonzero status or exception. Throws ArgumentException before any work when the
    ''' path is empty.
    ''' </summary>
    Private Function ConnectNetworkDrive(ByVal sNetworkPath As String, ByVal sDesiredDriveLetter As Char, ByVal bPersistMapping As Boolean, Optional ByVal user As String = Nothing, Optional ByVal pwd As String = Nothing) As Boolean

        If String.IsNullOrEmpty(sNetworkPath) Then Throw New ArgumentException("No UNC path specified", "UncPath")

        Dim driveResource As AppPaths.NetworkResource
        driveResource = New AppPaths.NetworkResource

        'create the struct 
        driveResource.ResourceType = 1
        ' LocalName takes the "X:" form; 'Z' becomes "Z:".
        driveResource.LocalName = CStr(sDesiredDriveLetter) & ":"
        driveResource.RemoteName = sNetworkPath

        'should we use persistent mappings? 
        Dim iFlags As UInteger = 0
        If bPersistMapping Then
            iFlags = 1
        End If


        Try
            'add the connection 
            Dim iReturn As UInteger = AppPaths.AddConnection(driveResource, pwd, user, iFlags)


            If iReturn <> 0 Then
                Return False
            End If


        Catch ex As Exception
            Return False

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns the name of the last family in PrivateFonts, or Nothing when no private font
    ''' collection exists, since Exit Function leaves the default return value.
    ''' </summary>
    Private Function GetLastFontName() As String


        If PrivateFonts Is Nothing Then
            Exit Function
        End If
        Return PrivateFonts.Families(StringHelper.HighestIndex(PrivateFonts.Families)).Name

    End Function

    ''' <summary>
    ''' Removes every occurrence of find, whatever its case, by repeating passes. Each pass finds
    ''' the first case-insensitive match, takes its exact spelling from text, and replaces every
    ''' occurrence of that spelling (Replace is case-sensitive). For find "ab" in "Ab-aB", pass 1
    ''' replaces "Ab" and pass 2 replaces "aB". A replacement that recreates a match keeps the loop
    ''' going, so it stops after 5001 passes.
    ''' </summary>
    Public Function ReplaceRepeatedly(ByVal text As String, ByVal find As String, ByVal replacement As String) As String

        Dim intPassCount As Integer = 0
        Dim strLowerFind As String = StringHelper.InLowerCase(find)

        While StringHelper.InLowerCase(text).Contains(strLowerFind)
            intPassCount += 1
            Dim intMatchStart As Integer = InStr(StringHelper.InLowerCase(text), strLowerFind)
            Dim strMatchedText As String = Mid(text, intMatchStart, strLowerFind.Length)
            text = text.Replace(strMatchedText, replacement)
            If intPassCount > 5000 Then
                Exit While

            End If

        End While

        Return text

    End Function

    ''' <summary>
    ''' Appends one timestamped line to LOG\log.txt under the application directory, opening and
    ''' closing the file on every call. Any failure, including a missing LOG folder that AppendText
    ''' will not create, drops the line silently.
    ''' </summary>
    Private Sub WriteLogLine(ByVal message As String)

        Try
            ' Backslashes in the log path are swapped for AppConstants.PathSeparator.
            LogWriter = File.AppendText(StringHelper.ReplaceAll(AppPaths.AppDirectory & "\LOG\log.txt", "\", AppConstants.PathSeparator))

            Dim tmeCurrent As DateTime = DateTime.Now
            ' The time is written as hh:mm:ss.cc, where cc is hundredths. 987 ms gives Floor(98.7)
            ' = 98, and 7 ms gives 0, padded to "00". The short date and the message follow.
            LogWriter.WriteLine(Strings.Right("0" & tmeCurrent.Hour.ToString, 2) & ":" & Strings.Right("0" & tmeCurrent.Minute.ToString, 2) & ":" & Strings.Right("0" & tmeCurrent.Second.ToString, 2) & "." & Strings.Right("0000" & Convert.ToInt32(Math.Floor(tmeCurrent.Millisecond / 10)).ToString, 2) & "  " & tmeCurrent.ToShortDateString() & ":  " & message)

            LogWriter.Flush()

            LogWriter.Close()
            LogWriter.Dispose()

        Catch ex As Exception
            ' Close and Dispose are tried separately, so a failure in one does not skip the other.
            Try
                LogWriter.Close()
            Catch exx As Exception
            End Try
            Try
                LogWriter.Dispose()
            Catch exx As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Launches the selected game with fresh session flags. When UpdateDmdSettings is set, it then
    ''' writes display settings for CurrentRom and for the default profile under the current user's
    ''' emulator registry key. Finally it restores the process priority saved before the launch.
    ''' Launch errors are logged and registry errors swallowed, so the later steps still run.
    ''' </summary>
    Private Sub RunGameSession()
        ' Clears HiddenAppKey, the key RunHiddenSession builds its temporary entry from.
        HiddenAppKey = ""


        SessionStarted = True
        SessionPaused = False
        ResumeVideoAfterGame = False

        Dim ps As Process = Process.GetCurrentProcess
        ' Priority settings are captured before launching so they can be put back at the end.
        SavedPriorityClass = ps.PriorityClass
        SavedPriorityBoost = ps.PriorityBoostEnabled

        GameRunning = False

        Try

            LaunchSelected()

        Catch ex As Exception
            LogMessage(ex.Message & StringHelper.LineEnding & ex.StackTrace)

        End Try


        Try

            If UpdateDmdSettings = True Then

                ' A stored height of zero is filled from the DMD screen's current bounds before
                ' being written out.
                If AppPaths.DmdArea.Height = 0 Then
                    AppPaths.DmdArea.Height = MainHost.Screens.Dmd.Height
                    AppPaths.DmdArea.Y = MainHost.Screens.Dmd.Top
                End If

                ' Rotation is kept only when the ROM's rol value reads 1. Then ror is set and
                ' keepaspect cleared if RotateDmd is on and the screen rotation differs from
                ' DmdRotation. Any other rol value clears both ror and rol.
                If RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "rol", 0) = 1 Then
                    If RotateDmd And ScreenInfo.Rotation <> AppPaths.DmdRotation Then
                        LogMessage("Setting ROR")
                        RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "ror", 1, True)
                        RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "keepaspect", 0, True)
                    End If

                Else
                    RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "ror", 0, True)
                    RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "rol", 0, True)
                End If


                ' Automatic rotation is switched off in every case.
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "autorol", 0, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "autoror", 0, True)

                ' Position and size come from two sources: x and width from the DMD screen, y and
                ' height from DmdArea.
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "dmd_pos_x", MainHost.Screens.Dmd.Left, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "dmd_pos_y", AppPaths.DmdArea.Y, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "dmd_width", MainHost.Screens.Dmd.Width, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "dmd_height", AppPaths.DmdArea.Height, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\" & CurrentRom, "cabinet_mode", 1, True)

                ' The default profile gets the same geometry but never rotation.
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "ror", 0, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "rol", 0, True)

                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "autorol", 0, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "autoror", 0, True)

                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "dmd_pos_x", MainHost.Screens.Dmd.Left, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "dmd_pos_y", AppPaths.DmdArea.Y, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "dmd_width", MainHost.Screens.Dmd.Width, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "dmd_height", AppPaths.DmdArea.Height, True)
                RegistryAccess.Setting(Options.RegistryHive.CurrentUser, "software\freeware\visual pinMAME\default", "cabinet_mode", 1, True)

            End If

        Catch

        End Try

        ' The settings update is one-shot and must be requested again before the next launch.
        UpdateDmdSettings = False

        GameRunning = False

        ' ResumeVideoAfterGame is cleared at the start, so this runs only if the launch set it. It
        ' stops the player with StoppingVideo raised around StopVideo, then forgets the current
        ' media path.
        If ResumeVideoAfterGame Then
            ResumeVideoAfterGame = False

            Try
                If Not Player Is Nothing Then
                    StoppingVideo = True
                    StopVideo()

                    StoppingVideo = False

                    CurrentMediaPath = ""


                End If
            Catch
            End Try
        End If


        ' Priority is restored in reverse order of saving.
        ps.PriorityBoostEnabled = SavedPriorityBoost
        ps.PriorityClass = SavedPriorityClass


    End Sub


    ''' <summary>
    ''' Launches a configured application instead of a game by briefly replacing GameList with one
    ''' entry for the config section "App_" &amp; HiddenAppKey, e.g. "App_3" for key "3". The
    ''' description comes from the section's name setting. Topper, backglass and DMD are hidden
    ''' unless hidemedia holds something other than true, on, yes or 1. Afterwards the game index,
    ''' the list and the process priority are put back.
    ''' </summary>
    Private Sub RunHiddenSession()


        SessionStarted = True
        SessionPaused = False
        ResumeVideoAfterGame = False

        Dim ps As Process = Process.GetCurrentProcess
        SavedPriorityClass = ps.PriorityClass
        SavedPriorityBoost = ps.PriorityBoostEnabled

        GameRunning = False

        ' The list is copied out before the ReDim below discards it.
        Dim savedGameList(StringHelper.HighestIndex(GameList)) As GameEntry
        If StringHelper.HighestIndex(savedGameList) >= 0 Then
            Array.Copy(GameList, savedGameList, StringHelper.HighestIndex(savedGameList) + 1)
        End If

        Dim intBackUp As Integer = CurrentGameIndex
        ' CurrentGameIndex points at the temporary entry so LaunchSelected picks it.
        CurrentGameIndex = 0
        ReDim GameList(0)
        GameList(0).TableName = "App_" & HiddenAppKey
        Dim strAppSection As String = GameList(0).TableName
        GameList(0).Description = AppConfig.ReadSetting(strAppSection, "name", "")
        If ParseBoolean(AppConfig.ReadSetting(strAppSection, "hidemedia", "true")) Then
            GameList(0).HideTopperScreen = True
            GameList(0).HideBackglass = True
            GameList(0).HideDmd = True
        End If

        ' The backglass window is hidden directly because it may already be showing; it is not
        ' made visible again here.
        If Not MainHost.Screens.BackglassInstance Is Nothing AndAlso MainHost.Screens.Backglass.Created AndAlso MainHost.Screens.Backglass.Visible Then
            MainHost.Screens.Backglass.Visible = False
        End If

        Try

            LaunchSelected()

        Catch ex As Exception
            LogMessage(ex.Message & StringHelper.LineEnding & ex.StackTrace)

        End Try

        CurrentGameIndex = intBackUp


        ' When the saved list was empty, nothing is copied back and GameList keeps the single
        ' application entry.
        If StringHelper.HighestIndex(savedGameList) >= 0 Then
            ReDim GameList(StringHelper.HighestIndex(savedGameList))
            Array.Copy(savedGameList, GameList, StringHelper.HighestIndex(savedGameList) + 1)
        End If

        ps.PriorityBoostEnabled = SavedPriorityBoost
        ps.PriorityClass = SavedPriorityClass

    End Sub


    ''' <summary>
    ''' When the current game hides the topper but its window is created and visible, repositions
    ''' that window with SetWindowPos using fixed insert-after and flag values, then redraws. Does
    ''' nothing while the form is closing; CurrentGameIndex must be a valid GameList index.
    ''' </summary>
    Private Sub RefreshWindowOrder()

        If IsClosing Then Exit Sub

        If MainHost.Screens.TopperInstance Is Nothing OrElse MainHost.Screens.Topper.Created = False OrElse MainHost.Screens.Topper.Visible = False Then Exit Sub

        If GameList(CurrentGameIndex).HideTopperScreen Then
            AppPaths.SetWindowPos(MainHost.Screens.Topper.Handle, New IntPtr(1), 0, 0, 0, 0, 19)

            RedrawScreen()
        End If


    End Sub

    ''' <summary>
    ''' Case-insensitive: "true", "on", "yes" and "1" give True; anything else, including "" or "2",
    ''' gives False.
    ''' </summary>
    Private Function ParseBoolean(ByVal value As String) As Boolean

        Select Case StringHelper.InLowerCase(value)
            Case "true", "on", "yes", "1"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Same accepted words as ParseBoolean, but Shared, so it needs no form instance.
    ''' </summary>
    Private Shared Function ParseFlag(ByVal value As String) As Boolean

        Select Case StringHelper.InLowerCase(value)
            Case "true", "on", "yes", "1"
                Return True
            Case Else
                Return False
        End Select

    End Function


    ''' <summary>
    ''' Deletes folderPath and its contents as far as possible, ignoring each failure. Files get
    ''' Normal attributes first so read-only ones can be deleted. Subfolders are removed
    ''' recursively, and the folder itself is removed only when no subfolder remains. A leftover
    ''' file makes the final Directory.Delete fail quietly, and paths rejected by
    ''' IsAccessibleDirectory are left alone.
    ''' </summary>
    Private Sub DeleteDirectoryTree(ByVal folderPath As String)

        If IsAccessibleDirectory(folderPath) = False Then
            Exit Sub
        End If

        Dim strTempCurrentFile As String
        Dim strTempCurrentDirectory As String
        Dim strTempSubDirectory As String
        Dim arrTempFiles() As String = Me.ListFiles(folderPath)

        For Each strTempCurrentFile In arrTempFiles


            Try
                File.SetAttributes(strTempCurrentFile, FileAttributes.Normal)
            Catch

            End Try

            Try
                File.Delete(strTempCurrentFile)
            Catch

            End Try

        Next

        Try
            For Each strTempCurrentDirectory In Directory.GetDirectories(folderPath)
                DeleteDirectoryTree(strTempCurrentDirectory)

                Try
                    ' After each recursive call the parent's subfolders are listed and visited
                    ' again, so folders that survived an earlier pass get another attempt; on deep
                    ' trees this multiplies the calls.
                    For Each strTempSubDirectory In Directory.GetDirectories(folderPath)
                        DeleteDirectoryTree(strTempSubDirectory)
                    Next
                Catch

                End Try

            Next
        Catch

        End Try


        Try
            If StringHelper.HighestIndex(Directory.GetDirectories(folderPath)) < 0 Then

                Try
                    Directory.Delete(folderPath)
                Catch

                End Try

            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Runs 7za.exe from the application directory on archivePath, with targetDirectory as working
    ''' directory so output lands there; flatten picks the e command over x. It waits for the
    ''' process and returns True once it exits, whatever its exit code. It returns False only if
    ''' setup or start throws, and the Finally block disposes the Process in both cases.
    ''' </summary>
    Private Function ExtractArchive(ByVal archivePath As String, ByVal targetDirectory As String, ByVal flatten As Boolean) As Boolean

        Dim p As New Process
        Try
            p.StartInfo.WorkingDirectory = targetDirectory
            If flatten Then
                ' The archive path is wrapped in Chr(34) quotes so paths with spaces reach the
                ' tool as one argument.
                p.StartInfo.Arguments = "e -bd -y " & Chr(34) & archivePath & Chr(34)
            Else
                p.StartInfo.Arguments = "x -bd -y " & Chr(34) & archivePath & Chr(34)
            End If
            p.StartInfo.FileName = AppPaths.AppDirectory & "\7za.exe"
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.UseShellExecute = True
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            p.Start()

            p.WaitForExit()

            Return True
        Catch
        Finally
            p.Dispose()
        End Try
        Return False

    End Function


    ''' <summary>
    ''' Splits message on StringHelper.LineEnding and writes each part as its own timestamped line,
    ''' so a stack trace becomes several log lines. LogLock keeps lines from concurrent callers from
    ''' interleaving, and Exit Sub inside SyncLock still releases the lock.
    ''' </summary>
    Public Sub LogMessage(ByVal message As String)

        SyncLock LogLock

            Try
                For Each messageLine As String In Split(message, StringHelper.LineEnding)
                    WriteLogLine(messageLine)
                Next
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Per timer tick, moves CurrentVolume one step toward TargetVolume (fading in) or toward 0
    ''' (when FadingOut is set) and applies it to the music output. Errors at any point are
    ''' swallowed, so a failing tick raises nothing.
    ''' </summary>
    Private Sub OnVolumeFadeTick(ByVal sender As Object, ByVal e As EventArgs)

        Try


            ' The step is TargetVolume / 30.5 rounded, at least 1. A target of 100 gives 3 (from
            ' 3.28), so a fade from 0 takes 34 ticks; a target of 20 gives 1.
            Dim intTempStep As Integer = Convert.ToInt32(TargetVolume / 30.5)
            If intTempStep < 1 Then
                intTempStep = 1
            End If


            If FadingOut = False Then
                If CurrentVolume < TargetVolume Then


                    CurrentVolume += intTempStep
                    If CurrentVolume > TargetVolume Then
                        CurrentVolume = TargetVolume
                    End If

                    Try
                        OutputDevice.SetVolume(OutputDevice.OutputChannel.Music, CurrentVolume)

                    Catch

                    End Try


                    ' After raising the volume, paused music is resumed only if the intro channel
                    ' is not playing; ChannelLocked is polled until free first.
                    If MusicChannel <> 0 AndAlso GetChannelState(MusicChannel) = OutputDevice.DeviceKind.Paused Then


                        'should we cue?
                        Dim blnPlay As Boolean = True

                        'Now check cue2 too
                        If IntroChannel <> 0 AndAlso GetChannelState(IntroChannel) = OutputDevice.DeviceKind.Playing Then
                            'This one's running.
                            blnPlay = False

                        End If

                        If blnPlay Then


                            Do While ChannelLocked
                                WaitForChannel(1)
                            Loop
                            ResumeChannel(MusicChannel)

                        End If

                    End If

                    ' A fade-in tick ends here; once the target is reached, ticks do nothing.
                    Exit Sub

                End If

            Else

                If CurrentVolume > 0 Then
                    CurrentVolume -= intTempStep
                    ' While the attract channel plays the intro, the volume is held at 1 or above
                    ' and not applied. So the fade-out neither reaches 0 nor pauses music until
                    ' the intro ends.
                    If AttractChannel <> 0 AndAlso IntroPlaying AndAlso GetChannelState(AttractChannel) = OutputDevice.DeviceKind.Playing Then
                        'This one is running the intro.

                        If CurrentVolume <= 0 Then
                            CurrentVolume = 1

                        End If


                        Exit Sub
                    End If


                    If CurrentVolume < 0 Then
                        CurrentVolume = 0

                    End If

                    Try
                        OutputDevice.SetVolume(OutputDevice.OutputChannel.Music, CurrentVolume)

                    Catch

                    End Try

                    ' Music is paused only at exactly 0 and only while it is playing.
                    If MusicChannel <> 0 AndAlso (CurrentVolume = 0 And GetChannelState(MusicChannel) = OutputDevice.DeviceKind.Playing) Then

                        PauseChannel(MusicChannel)

                    End If


                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Draws caption with an outline: copies in outlineColor, with the bold setting, at offsets
    ''' around x,y, then the caption on top in foreColor, always non-bold. Nothing is drawn when
    ''' TextEffectsEnabled is False, not even the caption.
    ''' </summary>
    Private Sub DrawOutline(ByVal target As D3DTextRenderer, ByVal caption As String, ByVal x As Single, ByVal y As Single, ByVal fontSize As Integer, ByVal bold As Boolean, ByVal foreColor As Color, ByVal outlineColor As Color)

        If TextEffectsEnabled = False Then
            Exit Sub

        End If


        ' Screens under 610 pixels tall get a 3x3 grid of offsets -2, 0, 2 without the centre: 8
        ' outline copies.
        If ScreenInfo.Height < 610 Then


            Dim intOffsetX As Integer
            For intOffsetX = -2 To 2 Step 2
                Dim intOffsetY As Integer
                For intOffsetY = -2 To 2 Step 2
                    If intOffsetY <> 0 OrElse intOffsetX <> 0 Then
                        target.DrawPixelText(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                    End If
                Next intOffsetY
            Next intOffsetX

        Else

            ' AndAlso binds tighter than OrElse, so this reads (GpuLevel = 0 And Not
            ' BasicRendering) Or FullOutline. When it holds, the inner test is true as well, so
            ' all 25 positions of the 5x5 grid at step 2 get a copy, centre included.
            If ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                Dim intOffsetX As Integer
                For intOffsetX = -4 To 4 Step 2
                    Dim intOffsetY As Integer
                    For intOffsetY = -4 To 4 Step 2
                        If intOffsetY <> 0 OrElse intOffsetX <> 0 OrElse ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                            target.DrawPixelText(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                        End If
                    Next intOffsetY
                Next intOffsetX

            Else
                ' Otherwise offsets -4, 0, 4 are used and the inner test fails only at the centre,
                ' leaving 8 copies.
                Dim intOffsetX As Integer
                For intOffsetX = -4 To 4 Step 4
                    Dim intOffsetY As Integer
                    For intOffsetY = -4 To 4 Step 4
                        If intOffsetY <> 0 OrElse intOffsetX <> 0 OrElse ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                            target.DrawPixelText(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                        End If
                    Next intOffsetY
                Next intOffsetX

            End If


        End If

        target.DrawPixelText(caption, x, y, fontSize, False, foreColor)

    End Sub


    ''' <summary>
    ''' Works like DrawOutline, except the outline copies go through DrawPixelTextAligned. Both
    ''' large-screen branches use the 5x5 grid at step 2: 25 copies when the rendering test holds,
    ''' 24 with the centre skipped when it does not. The final caption still uses DrawPixelText.
    ''' </summary>
    Private Sub DrawShadow(ByVal target As D3DTextRenderer, ByVal caption As String, ByVal x As Single, ByVal y As Single, ByVal fontSize As Integer, ByVal bold As Boolean, ByVal foreColor As Color, ByVal outlineColor As Color)

        If TextEffectsEnabled = False Then
            Exit Sub

        End If


        If ScreenInfo.Height < 610 Then


            Dim intOffsetX As Integer
            For intOffsetX = -2 To 2 Step 2
                Dim intOffsetY As Integer
                For intOffsetY = -2 To 2 Step 2
                    If intOffsetY <> 0 OrElse intOffsetX <> 0 Then
                        target.DrawPixelTextAligned(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                    End If
                Next intOffsetY
            Next intOffsetX

        Else

            If ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                Dim intOffsetX As Integer
                For intOffsetX = -4 To 4 Step 2
                    Dim intOffsetY As Integer
                    For intOffsetY = -4 To 4 Step 2
                        If intOffsetY <> 0 OrElse intOffsetX <> 0 OrElse ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                            target.DrawPixelTextAligned(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                        End If
                    Next intOffsetY
                Next intOffsetX

            Else
                Dim intOffsetX As Integer
                For intOffsetX = -4 To 4 Step 2
                    Dim intOffsetY As Integer
                    For intOffsetY = -4 To 4 Step 2
                        If intOffsetY <> 0 OrElse intOffsetX <> 0 OrElse ScreenInfo.GpuLevel = 0 AndAlso Not ScreenInfo.BasicRendering OrElse ScreenInfo.FullOutline Then
                            target.DrawPixelTextAligned(caption, x + intOffsetX, y + intOffsetY, fontSize, bold, outlineColor)
                        End If
                    Next intOffsetY
                Next intOffsetX

            End If
        End If

        target.DrawPixelText(caption, x, y, fontSize, False, foreColor)

    End Sub

    ''' <summary>
    ''' Reads an 8-character hex string, skipping the first two characters and always returning full
    ''' alpha. "80336699" gives R 51, G 102, B 153 at alpha 255. Any other length, or digits that
    ''' fail to convert, return fallback.
    ''' </summary>
    Private Function ParseHexColor(ByVal hex As String, ByVal fallback As Color) As Color

        If Len(hex) <> 8 Then
            Return fallback

        End If

        Dim intR As Byte = 0
        Dim intG As Byte = 0
        Dim intB As Byte = 0

        Try
            intR = StringHelper.ToByte("&H" & Mid(hex, 3, 2))
            intG = StringHelper.ToByte("&H" & Mid(hex, 5, 2))
            intB = StringHelper.ToByte("&H" & Mid(hex, 7, 2))
        Catch ex As Exception
            Return fallback

        End Try

        Return Color.FromArgb(255, intR, intG, intB)

    End Function


    ''' <summary>
    ''' Behaves exactly like ParseHexColor.
    ''' </summary>
    Private Function ParseHexColorFallback(ByVal hex As String, ByVal fallback As Color) As Color

        If Len(hex) <> 8 Then
            Return fallback

        End If

        Dim intR As Byte = 0
        Dim intG As Byte = 0
        Dim intB As Byte = 0

        Try
            intR = StringHelper.ToByte("&H" & Mid(hex, 3, 2))
            intG = StringHelper.ToByte("&H" & Mid(hex, 5, 2))
            intB = StringHelper.ToByte("&H" & Mid(hex, 7, 2))
        Catch ex As Exception
            Return fallback


        End Try

        Return Color.FromArgb(255, intR, intG, intB)

    End Function

    ''' <summary>
    ''' For an "X:" drive where X is a letter, asks AppPaths.GetConnection for the remote path
    ''' behind it. It returns that path only when the call reports 1201; any other status gives "".
    ''' Input not in that form, such as "1:" or a bare "e", is returned unchanged.
    ''' </summary>
    Private Function GetNetworkPath(ByVal drive As String) As String


        Dim remotePathBuffer As New System.Text.StringBuilder(512)
        ' intSize passes the buffer capacity of 512 to the call.
        Dim intSize As Integer = remotePathBuffer.Capacity

        If drive.Length > 1 AndAlso drive(1) = ":"c Then
            Dim chrDrive As Char = drive(0)
            If chrDrive >= "a"c AndAlso chrDrive <= "z"c OrElse chrDrive >= "A"c AndAlso chrDrive <= "Z"c Then
                Dim intResult As Integer = AppPaths.GetConnection(drive.Substring(0, 2), remotePathBuffer, intSize)

                If intResult = 1201 Then
                    Return remotePathBuffer.ToString

                End If

                Return ""
            End If
        End If

        Return drive


    End Function

End Class
