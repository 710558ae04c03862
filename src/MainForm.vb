' Resolves games in the master list by a combined position or by their identifying fields, and
' queues pending commands into a shared queue that stops accepting entries when it grows past a
' limit or while RunState is 4. The shared entry point turns command-line switches into AppPaths
' settings before it constructs the form, and one switch only starts a configured program and
' returns. Audio setup opens the output device once, applies the configured volumes and loads the
' navigation sounds that PlayNavigationSound later debounces. The remaining helpers sort GameList
' by table name and locate a tag inside raw XML text.
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO.Compression
Imports System.Security.Permissions
Imports System.Management
Imports Microsoft.Win32
Imports DirectShowLib
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.CompilerServices

Partial Public Class MainForm

#Region "Cursor position"
    Private Function GetCursorPosition() As Point
        Return Cursor.Position
    End Function

    Private Sub SetCursorPosition(ByVal cursorPosition As Point)
        Cursor.Position = cursorPosition
    End Sub
#End Region

#Region "Get Game information from  list"
    ''' <summary>
    ''' Positions run across two passes over MasterGameList: first every entry with an empty
    ''' FavoriteGroup, in array order, then every favorite entry. With [A general, B favorite, C
    ''' general], position 0 gives A, 1 gives C and 2 gives B. A negative or out-of-range position
    ''' returns Nothing. A matched entry with an empty Description also returns Nothing, because the
    ''' outcome depends only on whether a description was captured.
    ''' </summary>
    Public Function GetEntryByIndex(ByVal entryPosition As Int32) As GameEntry ' get game information from assigned list by number 

        '--
        Dim foundEntry As GameEntry ' create a new gamelist dt

        ' Starting at -1 gives the first counted entry position 0. The counter is not reset before
        ' the favorites pass, so favorite positions continue after the last general one.
        Dim bInt_Counter_Favorite As Int32 = -1

        Dim bStrGame As String = ""

        ' --
        Dim candidateGame As GameEntry = Nothing

        For masterIndex = 0 To UBound(MasterGameList)
            ' -- loop through the list
            candidateGame = MasterGameList(masterIndex)

            If candidateGame.FavoriteGroup = "" Then
                ' -- search database games only
                bInt_Counter_Favorite = bInt_Counter_Favorite + 1

                If bInt_Counter_Favorite = entryPosition Then
                    bStrGame = candidateGame.Description
                    Exit For
                End If
            End If
        Next

        ' The favorites pass runs only when the general pass captured nothing, and it continues
        ' the same counter.
        If bStrGame = "" Then
            ' -- try to search in favorites
            For masterIndex = 0 To UBound(MasterGameList)
                candidateGame = MasterGameList(masterIndex)

                If candidateGame.FavoriteGroup <> "" Then
                    bInt_Counter_Favorite = bInt_Counter_Favorite + 1

                    If bInt_Counter_Favorite = entryPosition Then
                        bStrGame = candidateGame.Description
                        Exit For
                    End If
                End If
            Next
        End If

        If (bStrGame = "") Then
            foundEntry = Nothing
        Else
            ' candidateGame still holds the entry from the iteration that left the loop with Exit
            ' For.
            foundEntry = candidateGame
        End If

        Return foundEntry
    End Function

    ''' <summary>
    ''' Looks up the master index of the game whose table name, manufacturer and description all
    ''' match, preferring a general entry over a favorite duplicate. The command is queued even when
    ''' nothing matches, and then it carries Index -1.
    ''' </summary>
    Public Sub EnqueueRecord(ByVal aStrTBL As String, ByVal wantedManufacturer As String, ByVal wantedTableName As String, ByVal wantedDescription As String, ByVal bVar_Date As DateTime, _
ByVal bLongBytes As Int64, ByVal bLongSortValue As Int64, ByVal bBolFound As Boolean)
        Dim aVar_cmd As PendingCommand

        ' The check runs before the add, so this method can fill the queue to 101 items. Flag and
        ' clear commands use 200, so they can still be queued after records are refused. While
        ' RunState is 4, nothing is queued.
        If (CommandQueue.Count <= 100) AndAlso (RunState <> 4) Then
            ' --			   
            Dim matchIndex = -1

            ' --
            For masterIndex = 0 To UBound(MasterGameList)
                ' -- loop through the list
                Dim candidateGame As GameEntry = MasterGameList(masterIndex)

                If (candidateGame.FavoriteGroup = "") Then
                    ' -- first search only in general and then in favorites			
                    If (candidateGame.TableName = wantedTableName) And (candidateGame.Manufacturer = wantedManufacturer) And (candidateGame.Description = wantedDescription) Then
                        matchIndex = masterIndex
                        Exit For
                    End If
                End If
            Next

            If matchIndex = -1 Then
                ' -- Not found in general, search now inside favorites		
                For masterIndex = 0 To UBound(MasterGameList)
                    ' -- loop through the list
                    Dim candidateGame As GameEntry = MasterGameList(masterIndex)

                    If (candidateGame.FavoriteGroup <> "") Then
                        ' -- search only in favorites	
                        If (candidateGame.TableName = wantedTableName) And (candidateGame.Manufacturer = wantedManufacturer) And (candidateGame.Description = wantedDescription) Then
                            matchIndex = masterIndex
                            Exit For
                        End If
                    End If
                Next
            End If

            ' aVar_cmd is a local structure that gets no New, so IsFlag and IsClear keep their
            ' default False and mark this as a record command.
            aVar_cmd.Text = aStrTBL
            aVar_cmd.Index = matchIndex
            aVar_cmd.Size = bLongBytes
            aVar_cmd.Stamp = bVar_Date
            aVar_cmd.SortValue = bLongSortValue
            aVar_cmd.Found = bBolFound
            CommandQueue.Add(aVar_cmd)
        End If
    End Sub

    ''' <summary>
    ''' Queues a command that carries only the alias text with IsFlag set. All other fields keep
    ''' their defaults.
    ''' </summary>
    Public Sub EnqueueFlag(ByVal aStrTableAlias As String)
        Dim aVar_cmd As PendingCommand

        If (CommandQueue.Count <= 200) AndAlso (RunState <> 4) Then
            aVar_cmd.IsFlag = True
            aVar_cmd.Text = aStrTableAlias
            CommandQueue.Add(aVar_cmd)
        End If
    End Sub

    ''' <summary>
    ''' Queues a command with IsClear set and the fixed text "clear", under the same 200 limit and
    ''' RunState rule as EnqueueFlag.
    ''' </summary>
    Public Sub EnqueueClear()
        Dim aVar_cmd As PendingCommand

        If (CommandQueue.Count <= 200) AndAlso (RunState <> 4) Then
            aVar_cmd.IsClear = True
            aVar_cmd.Text = "clear"
            CommandQueue.Add(aVar_cmd)
        End If
    End Sub
#End Region

#Region "Main main Instance Plugin"

    ' -- used by tables
    <STAThread()> _
    Public Shared Sub Main(ByVal aArrStrCommandLine As String())
        ' Any failure while writing the event log entry is ignored, so startup always continues.
        Try
            WriteEventLog(Eventlog_ENUM.Information)
        Catch
        End Try

        ' Only the first argument selects a mode. When a switch has too few arguments, its
        ' settings are skipped and the form still starts normally.
        If (aArrStrCommandLine Is Nothing) = False Then
            ' --    
            If UBound(aArrStrCommandLine) >= 0 Then
                ' -- We have commandline params	
                If StrComp(StringHelper.TrimmedText(aArrStrCommandLine(0)), "-launch") = 0 Then
                    ' --				 
                    If UBound(aArrStrCommandLine) >= 2 Then
                        ' "-launch" needs a table and a game name (three arguments in all). The
                        ' backglass table is always set to "aa".
                        AppPaths.LaunchMode = True
                        AppPaths.TableName = aArrStrCommandLine(1)
                        AppPaths.BackglassTable = "aa"
                        AppPaths.GameName = aArrStrCommandLine(2)
                    End If
                ElseIf StrComp(StringHelper.TrimmedText(aArrStrCommandLine(0)), "-launchonexit") = 0 Then
                    Dim aVar_oInstanceConfig As IniFile

                    ' -- wait a little to allow PBX to exit
                    Thread.Sleep(1000)

                    Try
                        aVar_oInstanceConfig = New IniFile(AppPaths.BasePath & "\Config\PinballX.ini")

                        LaunchProcessQuietly(aVar_oInstanceConfig.ReadString("ExitProgram", "WorkingPath", ""), aVar_oInstanceConfig.ReadString("ExitProgram", "Executable", ""), _
        ParseFlag(aVar_oInstanceConfig.ReadString("ExitProgram", "HideWindow", "False")), aVar_oInstanceConfig.ReadString("ExitProgram", "Parameters", ""), _
        ParseFlag(aVar_oInstanceConfig.ReadString("ExitProgram", "WaitForExit", "true")))
                    Catch
                    End Try

                    ' This switch waits one second, starts the program described in the
                    ' ExitProgram section of the config file, and returns without ever creating
                    ' the form. Errors while reading or starting it are ignored.
                    Exit Sub
                ElseIf (StrComp(StringHelper.TrimmedText(aArrStrCommandLine(0)), "-createVideos") = 0) Or (StrComp(StringHelper.TrimmedText(aArrStrCommandLine(0)), "-createVideosall") = 0) Then
                    ' --				 
                    If UBound(aArrStrCommandLine) >= 4 Then
                        AppPaths.CreateVideos = True

                        If (StrComp(StringHelper.TrimmedText(aArrStrCommandLine(0)), "-createVideosall") = 0) Then
                            ' -- re-encode all videos with "new" options
                            AppPaths.ReencodeAll = True
                            ' The ffmpeg path is taken only when a sixth argument exists. The
                            ' "-na-" check then clears it, so that value means no ffmpeg location.
                            If UBound(aArrStrCommandLine) >= 5 Then AppPaths.FfmpegPath = aArrStrCommandLine(5) ' location of ffmpeg
                            If StrComp(StringHelper.TrimmedText(AppPaths.FfmpegPath), "-na-") = 0 Then
                                AppPaths.FfmpegPath = ""
                            End If

                            ' -- present made options
                            Dim commandArgument As String
                            ' Every argument is scanned, including the table and game names. Any
                            ' argument equal to pfalse, bfalse, dfalse or tfalse switches off the
                            ' playfield, backglass, DMD or topper video respectively.
                            For Each commandArgument In aArrStrCommandLine
                                If StrComp(StringHelper.TrimmedText(commandArgument), "pfalse") = 0 Then
                                    AppPaths.NoPlayfield = True
                                End If

                                If StrComp(StringHelper.TrimmedText(commandArgument), "bfalse") = 0 Then
                                    AppPaths.NoBackglass = True
                                End If

                                If StrComp(StringHelper.TrimmedText(commandArgument), "dfalse") = 0 Then
                                    AppPaths.NoDmd = True
                                End If

                                If StrComp(StringHelper.TrimmedText(commandArgument), "tfalse") = 0 Then
                                    AppPaths.NoTopper = True
                                End If
                            Next
                        End If

                        AppPaths.TableName = aArrStrCommandLine(1) ' table
                        AppPaths.BackglassTable = aArrStrCommandLine(2) ' possible backglass table
                        AppPaths.GameName = aArrStrCommandLine(3) ' name of db game
                        AppPaths.DeleteExisting = False ' delete existing videos?
                        Dim deleteArgument As String
                        deleteArgument = StringHelper.TrimmedText(aArrStrCommandLine(4))
                        ' Only "1", "yes", "on" or "true" in the fifth argument turns deletion of
                        ' existing videos on. Any other value leaves it False.
                        If (StrComp(deleteArgument, "1") = 0) Or (StrComp(deleteArgument, "yes") = 0) Or (StrComp(deleteArgument, "on") = 0) Or (StrComp(deleteArgument, "true") = 0) Then
                            AppPaths.DeleteExisting = True
                        End If
                    End If
                End If
            End If
        End If

        ' -- start
        Dim aVar_main As New MainForm()

        ' -- Exit
        Try
            ' Reached once the New MainForm() call returns. Any error from Exit is ignored.
            Windows.Forms.Application.Exit()
        Catch
        End Try
    End Sub
#End Region

#Region "Audio main Instance Start Media"
    ''' <summary>
    ''' Debounces repeated sounds. When the same channel is requested within 150 ms of the last
    ''' recorded tick, it is skipped, and the skip also refreshes that tick. Requests at 0, 100 and
    ''' 200 ms therefore play only the first one. A LastSoundTick of 0 means no sound has played
    ''' yet, so no check is made.
    ''' </summary>
    Private Sub PlayNavigationSound(ByRef soundChannel As Int32)
        If (LastSoundTick <> 0) = True Then
            ' -- if the last played sound is the same and less than 150 ticks have passed, skip it 
            If (LastSoundCode = soundChannel) And (Environment.TickCount() - LastSoundTick < 150) Then
                LastSoundTick = Environment.TickCount
                Return
            End If
        End If

        Try
            ' Rewinds the channel to position 0 first, so a repeated sound restarts from its
            ' beginning. Failures are ignored, and they leave the last code and tick unchanged.
            OutputDevice.ChannelSetPosition(soundChannel, 0L, 0)

            ' -- store the played sound
            PlayChannel(soundChannel)
            LastSoundCode = soundChannel
            LastSoundTick = Environment.TickCount
        Catch
        End Try
    End Sub
#End Region

#Region "Audio main Instance Init Audio devices"
    Private Function InitAudio(ByVal forceRestart As Boolean) As Boolean
        Dim bBol_RetVal As Boolean

        ' Tears down the device only when it was available. A forced restart after a failed start
        ' just clears the flags and tries again.
        If (forceRestart) And (AudioAvailable) = True Then
            Try
                OutputDevice.Free()
            Catch
            End Try

            Try
                OutputDevice.PluginFree()
            Catch
            End Try

            AudioAvailable = False
            AudioInitialized = False
        End If

        ' AudioInitialized is set even when the device fails, so later calls return False without
        ' retrying unless forceRestart forces a fresh start.
        If AudioInitialized = True Then
            ' -- already initialized			
            bBol_RetVal = AudioAvailable
        Else
            ' -- initialize
            Try
                ' Opens the default device (-1) at 44100 Hz, tied to the form's window handle.
                ' Only a return value above 0 counts as success.
                If OutputDevice.Initialize(-1, 44100, OutputDevice.InitFlags.Default, Me.Handle.ToInt32, 0) > 0 Then
                    AudioAvailable = True
                End If
            Catch
            End Try

            If AudioAvailable Then
                ' Config values are percentages scaled by 100. The default 90 becomes 9000 on the
                ' device's 0 to 10000 scale.
                StreamVolume = ConfigReader.ReadInt("Audio", "StreamVolume", 90) * 100
                SampleVolume = ConfigReader.ReadInt("Audio", "SampleVolume", 90) * 100

                ' A scaled value outside 0 to 10000, such as a configured 101 (giving 10100),
                ' leaves the device volume and CurrentStreamVolume unchanged.
                If (StreamVolume >= 0) And (StreamVolume < 10001) Then
                    CurrentStreamVolume = StreamVolume
                    OutputDevice.SetConfig(OutputDevice.OutputChannel.StreamVolume, StreamVolume)
                End If

                If (SampleVolume >= 0) And (SampleVolume < 10001) Then
                    OutputDevice.SetConfig(OutputDevice.OutputChannel.SampleVolume, SampleVolume)
                End If

                ' Each sound is released before it is reloaded, so a restart replaces the previous
                ' samples and channels instead of adding to them.
                FreeSound(SelectSample, SelectChannel)
                LoadSound(AppPaths.BasePath & "\Media\Navigation Sounds\select", SelectChannel, SelectSample)
                FreeSound(LeftFlipperSample, LeftFlipperChannel)
                LoadSound(AppPaths.BasePath & "\Media\Navigation Sounds\lflipper", LeftFlipperChannel, LeftFlipperSample)
                FreeSound(RightFlipperSample, RightFlipperChannel)
                LoadSound(AppPaths.BasePath & "\Media\Navigation Sounds\rflipper", RightFlipperChannel, RightFlipperSample)
                FreeSound(LaunchSample, LaunchChannel)
                LoadSound(AppPaths.BasePath & "\Media\Navigation Sounds\launch", LaunchChannel, LaunchSample)
                FreeSound(LoginSample, LoginChannel)
                LoadSound(AppPaths.BasePath & "\Media\Navigation Sounds\Login", LoginChannel, LoginSample)

                ' -- Start the timer
                Me.AudioEngine.Enabled = True
            End If

            ' Set whether or not the device opened, which is what the earlier comment relies on.
            AudioInitialized = True
            bBol_RetVal = AudioAvailable
        End If

        Return bBol_RetVal
    End Function
#End Region

    ''' <summary>
    ''' Builds a sort key from the trimmed table name, a separator and the original index, sorts the
    ''' keys, then rebuilds GameList from a copy using the index parsed from each key. For "Zeta" at
    ''' 0 and "Alpha" at 1, the keys "Zeta  ||--||0" and "Alpha  ||--||1" sort Alpha first, so
    ''' GameList(0) becomes the old element 1. Equal names are ordered by the index as text, so 10
    ''' comes before 2.
    ''' </summary>
    Private Sub SortListEntries()
        Dim aInt_Last As Integer = UBound(GameList)
        Dim aArrStr_Keys(aInt_Last) As String
        Dim aArr_Copy As GameEntry()

        For I = 0 To aInt_Last
            ' Prefixing a space and then trimming turns a Nothing table name into an empty string,
            ' which sorts first.
            aArrStr_Keys(I) = (" " & GameList(I).TableName).Trim() & "  ||--||" & I.ToString()
        Next

        Array.Sort(aArrStr_Keys)
        ' The copy is needed because GameList is overwritten in place while its original elements
        ' are still being read by index.
        aArr_Copy = New GameEntry(aInt_Last) {}
        Array.Copy(GameList, aArr_Copy, aInt_Last + 1)

        For I = 0 To aInt_Last
            GameList(I) = aArr_Copy(Integer.Parse(Split(aArrStr_Keys(I), "||--||")(1)))
        Next
    End Sub

    ''' <summary>
    ''' Only sets ConfigChanged. Any reaction to the change is left to code that reads the flag.
    ''' </summary>
    Private Sub OnConfigChanged(ByVal sender As System.Object, ByVal e As FileSystemEventArgs)
        ConfigChanged = True
    End Sub

    ''' <summary>
    ''' Forwards to LoadGamesFromXml with both trailing options set to False.
    ''' </summary>
    Private Sub LoadDatabaseFile(ByVal databaseFile As String, ByVal systemConfigSection As String, ByVal systemDisplayName As String, ByVal isCustomSystem As Boolean, ByVal extraListName As String, ByVal menuPath As String)
        Me.LoadGamesFromXml(databaseFile, systemConfigSection, systemDisplayName, isCustomSystem, extraListName, menuPath, False, False)
    End Sub

    Private Function FindMatchIndex(ByVal xmlText As String, ByVal searchTag As String) As Integer
        Return FindMatchIndexWithFilter(xmlText, searchTag, "")
    End Function

    ' -- Return Values                                                    : 0 unsuccesful, otherwise position of string
    Private Function FindMatchIndexWithFilter(ByVal xmlText As String, ByVal searchTag As String, ByVal aStrStartCut As String) As Integer
        ' Any non-empty start cut returns 0 at once, so a search happens only when the filter is
        ' empty, as FindMatchIndex passes it.
        If StrComp(aStrStartCut, "") <> 0 Then
            Return 0
        End If

        ' A quick rejection: the text with spaces and tabs removed must contain the tag without
        ' its angle brackets and spaces. When the tag has "<", the tag with only its opening
        ' bracket kept must also appear.
        If xmlText.Replace(" ", "").Replace(vbTab, "").Contains(searchTag.Replace("<", "").Replace(">", "").Replace(" ", "")) = False Then
            Return 0
        Else
            If searchTag.Contains("<") = True Then
                If xmlText.Replace(" ", "").Replace(vbTab, "").Contains(searchTag.Replace(">", "").Replace(" ", "")) = False Then
                    Return 0
                End If
            End If
        End If

        ' --
        If searchTag.Contains("=") = False Then
            ' A tag without "=" is located together with its closing ">" and the following "<". A
            ' tag containing "=" instead returns the position of the part before "=", minus its
            ' first character: "<system=" searches for "system".
            Dim aInt_numstart As Integer

            If searchTag.Contains("<") = False Then
                aInt_numstart = InStr(xmlText, searchTag)
            Else
                ' For "<name>" this searches for "name" and steps back one place to the "<". In
                ' "<a><name>Foo</name>", "name" is found at 5, so the start is 4. Its ">" is at 9
                ' and the next "<" is at 13, and since 13 > 6, 4 is returned.
                aInt_numstart = InStr(xmlText, Mid(searchTag, 2, Len(searchTag) - 2)) - 1
            End If

            Dim aInt_numend As Integer

            ' This finds the next "<" after the ">" that follows the match. For the example above,
            ' ">" is at 6 and "<" is at 11, so 1 is returned.
            ' A match found only without spaces, or with no ">" after it, is no match.
            If aInt_numstart < 1 OrElse InStr(aInt_numstart, xmlText, ">") = 0 Then Return 0
            ' When no "<" follows, InStr gives 0, the comparison below fails and 0 is returned.
            aInt_numend = InStr(InStr(aInt_numstart, xmlText, ">"), xmlText, "<")
            If aInt_numend > aInt_numstart + 2 Then ' -- If the compared item section is empty, ignore it
                Return aInt_numstart
            End If
        Else
            ' -- Variable with preceding =value, do not search closing tag and return its position
            Return InStr(xmlText, Mid(Split(searchTag, "=")(0), 2))
        End If

        ' Reached when the closing "<" is missing or lies within two characters of the start.
        Return 0
    End Function

End Class
