''' <summary>
''' The program folder and the names the program builds under it, the command-line switches,
''' the stored DMD placement, program-wide input switches and the Windows calls for network drives
''' and window order.
''' </summary>
Public NotInheritable Class AppPaths
    ''' <summary>Controller input is ignored while ControllerInputSuspended is set and ControllerInputAllowed is not.</summary>
    Public Shared ControllerInputSuspended As Boolean
    Public Shared ControllerInputAllowed As Boolean
    ''' <summary>Held controller input waits the full repeat delay before every repeat.</summary>
    Public Shared FullDelayEveryRepeat As Boolean

#Region " Program folder "

    ''' <summary>
    ''' The program folder, without a trailing separator. Config, Databases, Media, LOG and High
    ''' Scores all lie in it, so every root name below is this one folder. Where the folder is a Unix
    ''' path it is given as "\\" plus the path with backslashes: that form passes the program's own
    ''' drive-or-UNC folder check, and MONO_IOMAP=all maps it back to the real folder.
    ''' </summary>
    Private Shared ReadOnly ProgramFolder As String = FolderForPaths(AppDomain.CurrentDomain.BaseDirectory)

    Private Shared Function FolderForPaths(ByVal folder As String) As String
        folder = folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        If IO.Path.DirectorySeparatorChar = "/"c Then
            Return "\\" & Replace(folder, "/", "\")
        End If
        Return folder
    End Function

    ''' <summary>The program folder (also read as BasePath).</summary>
    Public Shared ReadOnly Property AppPath As String
        Get
            Return ProgramFolder
        End Get
    End Property

    ''' <summary>The program folder (also read as ProgramDirectory).</summary>
    Public Shared ReadOnly Property BasePath As String
        Get
            Return ProgramFolder
        End Get
    End Property

    Public Shared ReadOnly Property ProgramDirectory As String
        Get
            Return ProgramFolder
        End Get
    End Property

    Public Shared ReadOnly Property BaseDirectory As String
        Get
            Return ProgramFolder
        End Get
    End Property

    ''' <summary>The folder of the executable; its first letter is the drive the program runs from.</summary>
    Public Shared ReadOnly Property AppDirectory As String
        Get
            Return ProgramFolder
        End Get
    End Property

#End Region

#Region " Names under the program folder "

    ''' <summary>
    ''' The folder part of a path, as Path.GetDirectoryName gives it on Windows. A path that begins
    ''' with two separators (a share, or the program folder in its "\\" form) keeps that form with
    ''' backslashes, which the folder check accepts and MONO_IOMAP=all maps back; Mono's own
    ''' GetDirectoryName would turn it into a name no file call can open.
    ''' </summary>
    Public Shared Function DirectoryName(ByVal path As String) As String
        If Len(path) > 2 AndAlso InStr("\/", Mid(path, 1, 1)) > 0 AndAlso InStr("\/", Mid(path, 2, 1)) > 0 Then
            path = Replace(path, "/", "\")
            Dim cut As Integer = InStrRev(path, "\")
            Do While cut > 3 AndAlso Mid(path, cut - 1, 1) = "\"
                cut -= 1
            Loop
            If cut > 2 Then Return Mid(path, 1, cut - 1)
        End If
        Return IO.Path.GetDirectoryName(path)
    End Function

    ''' <summary>
    ''' A description or system name as the file or folder name it has under Media: the characters
    ''' Windows does not allow in a name are removed.
    ''' </summary>
    Public Shared Function CleanFileName(ByVal name As String) As String
        Dim character As String
        For Each character In New String() {"\", "/", ":", "*", "?", """", "<", ">", "|"}
            name = Replace(name, character, "")
        Next
        Return name
    End Function

    ''' <summary>Text made safe inside a wheel-cache file name; text that is already safe comes back as it is.</summary>
    Public Shared Function SafeFileName(ByVal text As String) As String
        Return CleanFileName(text)
    End Function

    ''' <summary>The high-score file stem of a ROM: the trimmed ROM name.</summary>
    Public Shared Function HighScoreFileStem(ByVal rom As String) As String
        Return Trim(rom)
    End Function

    ''' <summary>A stats key as a section name of the stats file: without the brackets that would end the section line.</summary>
    Public Shared Function StatsSectionName(ByVal key As String) As String
        Return Replace(Replace(key, "[", ""), "]", "")
    End Function

#End Region

#Region " Command line "

    ''' <summary>-launch: start the given table and game.</summary>
    Public Shared LaunchMode As Boolean
    ''' <summary>-createVideos / -createVideosall: record or re-encode the media videos of a table.</summary>
    Public Shared CreateVideos As Boolean
    Public Shared ReencodeAll As Boolean
    Public Shared NoPlayfield As Boolean
    Public Shared NoBackglass As Boolean
    Public Shared NoDmd As Boolean
    Public Shared NoTopper As Boolean
    Public Shared DeleteExisting As Boolean
    Public Shared TableName As String = ""
    Public Shared BackglassTable As String = ""
    Public Shared GameName As String = ""
    ''' <summary>The folder of ffmpeg; "" when none is given.</summary>
    Public Shared FfmpegPath As String = ""

#End Region

#Region " DMD placement "

    ''' <summary>The stored DMD placement; a Height of 0 means none is stored yet.</summary>
    Public Shared DmdArea As Rectangle
    ''' <summary>The rotation of the DMD screen, in degrees.</summary>
    Public Shared DmdRotation As Integer

#End Region

#Region " Windows calls "

    ''' <summary>The Win32 NETRESOURCE record.</summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure NetworkResource
        Public Scope As Integer
        Public ResourceType As Integer
        Public DisplayType As Integer
        Public Usage As Integer
        Public LocalName As String
        Public RemoteName As String
        Public Comment As String
        Public Provider As String
    End Structure

    ''' <summary>WNetAddConnection2: 0 on success; flag 1 keeps the mapping in the user profile.</summary>
    <Runtime.InteropServices.DllImport("mpr.dll", EntryPoint:="WNetAddConnection2W", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function AddConnection(ByRef resource As NetworkResource, ByVal password As String, ByVal userName As String, ByVal flags As UInteger) As UInteger
    End Function

    ''' <summary>WNetGetConnection: the remote name of a local drive; 1201 when it is remembered but not connected.</summary>
    <Runtime.InteropServices.DllImport("mpr.dll", EntryPoint:="WNetGetConnectionW", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function GetConnection(ByVal localName As String, ByVal remoteName As Text.StringBuilder, ByRef length As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal flags As UInteger) As Boolean
    End Function

#End Region
End Class
