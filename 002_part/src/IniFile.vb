Imports System.Text

''' <summary>
''' Holds an ini file as two parallel arrays. Lines keeps each line's text and LineKeys keeps that
''' line's lookup form, so both must always have the same length and order. ValueMap caches every
''' value under "[section]key" in lowercase; for example, section General and key Width give
''' "[general]width".
''' </summary>
Public Class IniFile
    Public Lines() As String = New String() {} ' Contains each line of the file
    Public LineKeys() As String = New String() {} ' A lowercase version of the File for faster searching for key
    Public SectionNames() As String = New String() {}
    ' Parsing
    Public SectionList As System.Collections.ArrayList
    ''' <summary>
    ''' Each entry is the 1-based number of a header line, which is also the 0-based index of the
    ''' first line after it; for example, a header at index 3 stores 4. A final "ZZZZZZZZZ" entry
    ''' marks the end, so code may always read the entry after any real section.
    ''' </summary>
    Public SectionStarts As System.Collections.ArrayList
    Public IsDirty As Boolean = False ' If data has been modified and needs to be saved
    Public ValueMap As New Dictionary(Of String, String)
    Public Structure IniEntry
        Public Section As String
        Public Key As String
        Public Value As String
    End Structure
    Private _simpleFormat As Boolean
    Private _filePath As String ' Contains filename

    ' Properties
    Public Property FilePath As String
        Get
            Return _filePath
        End Get
        Set(value As String)
            _filePath = value
        End Set
    End Property

    ''' <summary>
    ''' The current keyCode serves as the default, and it is replaced only when the converted value
    ''' is above zero.
    ''' </summary>
    Public Sub ReadKey(section As String, key As String, ByRef keyCode As System.Windows.Forms.Keys)
        Dim current As Integer = keyCode
        Dim value As Integer = Me.GetInt(section, key, current)
        value = s.aza(value)
        If value > 0 Then keyCode = value
    End Sub

    ' Constructor. Takes file name for param and tries to open file
    Public Sub New(ByVal fileName As String)
        ' Both lists must exist before Load, which clears them.
        fileName = q.b(StringHelper2.aj(fileName, "\", q.an))
        _filePath = fileName
        SectionList = New System.Collections.ArrayList()
        SectionStarts = New System.Collections.ArrayList()
        Me.Load()
    End Sub

    Public Sub New(ByVal fileName As String, ByVal simpleFormat As Boolean)
        fileName = q.b(StringHelper2.aj(fileName, "\", q.an))
        _filePath = fileName
        _simpleFormat = simpleFormat
        SectionList = New System.Collections.ArrayList()
        SectionStarts = New System.Collections.ArrayList()
        Me.Load()
    End Sub

    ''' <summary>
    ''' A stored value that Int32.Parse rejects, such as "12.5" or "abc", returns defaultValue.
    ''' </summary>
    Public Function GetInt(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not StringHelper2.am(value) Then
            Return defaultValue
        Else
            Try
                Return Int32.Parse(value)
            Catch
                Return defaultValue
            End Try
        End If
    End Function

    ''' <summary>
    ''' Double.Parse here and value.ToString() in SetDouble both follow the current culture. A file
    ''' written under one decimal separator may not read back under another.
    ''' </summary>
    Public Function GetDouble(ByVal section As String, ByVal key As String, ByVal defaultValue As Double) As Double
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not StringHelper2.am(value) Then
            Return defaultValue
        Else
            Try
                Return Double.Parse(value)
            Catch
                Return defaultValue
            End Try
        End If
    End Function

    Public Function GetInt(ByVal section As String, ByVal key As String) As Integer
        Return Me.GetInt(section, key, 0)
    End Function

    Public Function GetGeneral(ByVal key As String, ByVal defaultValue As String) As String
        Return Me.GetString("General", key, defaultValue)
    End Function

    Public Function GetInternal(ByVal key As String, ByVal defaultValue As String) As String
        Return Me.GetString("Internal", key, defaultValue)
    End Function

    Public Function HasSection(ByVal section As String) As Boolean
        If StringHelper2.au(Lines) < 0 Then Return False
        ' Prefixing a space turns a Nothing section into an empty name instead of throwing.
        section = (" " & section).Trim().ToLower()
        Dim header As String = "[" & section & "]"
        ' The loop counts SectionList but reads SectionNames, so UpdateSectionNames must have run
        ' after any section change. The end marker has no brackets and never matches.
        For sectionIndex = 0 To SectionList.Count - 1 Step 1
            If (header.Equals(SectionNames(sectionIndex))) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only a missing key yields defaultValue; a key stored with an empty value returns "".
    ''' </summary>
    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = ""
        If ValueMap.TryGetValue("[" & section.Trim().ToLower() & "]" & key.Trim().ToLower(), value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns 0 when the section is absent; otherwise returns the index of the first line after
    ''' its header.
    ''' </summary>
    Public Function GetSectionIndex(ByVal section As String) As Integer
        Dim result As Integer
        Dim header As String = "[" & section.ToLower().Trim() & "]"
        For sectionIndex = 0 To SectionList.Count - 1 Step 1
            If (header.Equals(SectionNames(sectionIndex))) Then
                result = Convert.ToInt32(SectionStarts(sectionIndex))
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns False when the section does not exist, which leaves SetString to append a new one.
    ''' The key must already be trimmed and lowercased, because it is compared to LineKeys as
    ''' "key=".
    ''' </summary>
    Private Function SetInExistingSection(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        If StringHelper2.au(Lines) < 0 Then Return False
        Dim startLine As Integer = -1
        section = section.ToLower().Trim()
        Dim header As String = "[" & section & "]"
        Dim keyPrefix As String
        Dim sectionIndex As Integer
        For sectionIndex = 0 To SectionList.Count - 1 Step 1
            If (header.Equals(SectionNames(sectionIndex))) Then
                startLine = Convert.ToInt32(SectionStarts(sectionIndex))
                Exit For
            End If
        Next
        If (startLine = -1) Then Return False
        keyPrefix = (key & "=")
        ' The scan stops at the next section's stored start, which always exists because of the
        ' end marker.
        For lineIndex = startLine To Convert.ToInt32(SectionStarts(sectionIndex + 1)) Step 1
            If LineKeys(lineIndex).Equals(keyPrefix) Then
                Lines(lineIndex) = (key & "=") & value
                IsDirty = True
                If ValueMap Is Nothing = False Then
                    ' Dictionary.Add throws on an existing key, so the old entry is removed first.
                    ValueMap.Remove(header.ToLower() & key.Trim().ToLower())
                    ValueMap.Add(header.ToLower() & key.Trim().ToLower(), value)
                End If
                Return True
            End If
        Next
        ' The key is not in the section, so the lines are rebuilt with one extra line. The new
        ' pair goes just before the next header, or before the final line when the section is
        ' last.
        Dim newLines(StringHelper2.au(Lines) + 1) As String
        Dim newIndex As Integer = Nothing
        Dim inSection As Boolean = False
        Dim inserted As Boolean = False
        For lineIndex = 0 To StringHelper2.au(Lines) Step 1
            If lineIndex = startLine Then inSection = True
            If Not inserted AndAlso inSection AndAlso ((lineIndex = StringHelper2.au(Lines)) OrElse (StringHelper2.ag(LineKeys(lineIndex), 1) = "[" AndAlso StringHelper2.ak(LineKeys(lineIndex), 1) = "]")) Then
                inserted = True
                newLines(newIndex) = (key & "=") & value
                newIndex = newIndex + 1
                newLines(newIndex) = Lines(lineIndex)
            Else
                newLines(newIndex) = Lines(lineIndex)
            End If
            newIndex = newIndex + 1
        Next
        ' LineKeys is rebuilt for every line so it stays aligned with the shifted Lines.
        ReDim Lines(StringHelper2.au(newLines))
        ReDim LineKeys(StringHelper2.au(newLines))
        Array.Copy(newLines, Lines, StringHelper2.au(newLines) + 1)
        For lineIndex = 0 To StringHelper2.au(Lines)
            If StringHelper2.z(Lines(lineIndex), "=") > 1 Then
                LineKeys(lineIndex) = StringHelper2.ad(StringHelper2.aj(StringHelper2.aj(Lines(lineIndex).ToString().ToLower(), StringHelper2.aqw, ""), " ", ""), "=")(0) & "="
            Else
                LineKeys(lineIndex) = StringHelper2.ae(StringHelper2.an(StringHelper2.aj(Lines(lineIndex), StringHelper2.aqw, "")))
            End If
        Next
        ' Every section starting after the insertion point moves down one line, including the end
        ' marker. SectionNames does not change.
        For startIndex = 0 To SectionStarts.Count - 1 Step 1
            If (Convert.ToInt32(SectionStarts(startIndex)) > startLine) Then SectionStarts(startIndex) = Convert.ToInt32(SectionStarts(startIndex)) + 1
        Next
        If Not (ValueMap Is Nothing) Then ValueMap.Add(header.ToLower() & key.Trim().ToLower(), value)
        IsDirty = True
        Return True
    End Function

    Public Function GetValue(ByVal section As String, ByVal key As String) As String
        Return Me.GetString(section, key, "")
    End Function

    Public Function GetLong(ByVal section As String, ByVal key As String, ByVal defaultValue As Long) As Long
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not StringHelper2.am(value) Then
            Return defaultValue
        Else
            Try
                Return Int64.Parse(value)
            Catch
                Return defaultValue
            End Try
        End If
    End Function

    ''' <summary>
    ''' Boolean.Parse accepts "True" or "False" in any letter case. A missing key parses
    ''' defaultValue, but a stored value it rejects returns False even when defaultValue is True.
    ''' </summary>
    Public Function GetBool(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Try
            Return Boolean.Parse(Me.GetString(section, key, defaultValue.ToString()))
        Catch
            Return False
        End Try
    End Function

    Public Function GetBool(ByVal section As String, ByVal key As String) As Boolean
        Return Me.GetBool(section, key, False)
    End Function

    Public Function SetInt(ByVal section As String, ByVal key As String, ByVal value As Integer) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function

    Public Function SetDouble(ByVal section As String, ByVal key As String, ByVal value As Double) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function

    ''' <summary>
    ''' Keys are stored lowercase. The section header keeps its case in the file, while lookups
    ''' lowercase it.
    ''' </summary>
    Public Function SetString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Dim lastIndex As Integer = Nothing
        Dim newLines As String()
        key = key.Trim().ToLower()
        section = section.Trim()
        If (Me.SetInExistingSection(section, key, value)) Then Return True
        ' This point is reached only when the section is missing: the header, the pair and two
        ' blank lines are appended at the end.
        IsDirty = True
        newLines = New String(StringHelper2.au(Lines) + 4) {}
        lastIndex = StringHelper2.au(Lines)
        Array.Copy(Lines, newLines, StringHelper2.au(Lines) + 1)
        newLines(lastIndex + 1) = "[" & section & "]"
        newLines(lastIndex + 2) = (key & "=") & value
        newLines(lastIndex + 3) = ""
        newLines(lastIndex + 4) = ""
        ValueMap.Add(("[" & section & "]").ToLower() & key.Trim().ToLower(), value)
        ReDim Lines(StringHelper2.au(newLines))
        ReDim LineKeys(StringHelper2.au(newLines))
        Array.Copy(newLines, Lines, StringHelper2.au(newLines) + 1)
        For lineIndex = 0 To StringHelper2.au(Lines) Step 1
            If StringHelper2.z(Lines(lineIndex), "=") > 1 Then
                LineKeys(lineIndex) = StringHelper2.al(StringHelper2.aj(StringHelper2.aj(Lines(lineIndex).ToString().ToLower(), StringHelper2.aqw, ""), " ", ""), "=")(0) & "="
            Else
                LineKeys(lineIndex) = StringHelper2.ae(StringHelper2.an(StringHelper2.aj(Lines(lineIndex), StringHelper2.aqw, "")))
            End If
        Next
        ' Sections are rescanned from scratch using the same rules as Load, and the end marker is
        ' added again.
        SectionList.Clear()
        SectionStarts.Clear()

        Dim lineNumber As Integer = 0
        Dim trimmed As String = ""
        For Each line As String In Lines
            lineNumber += 1
            trimmed = line.Trim()
            If (trimmed.Length > 0) Then
                If (trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = (trimmed.Length - 1)) Then
                    SectionList.Add(trimmed.ToLower())
                    SectionStarts.Add(lineNumber)
                End If
            End If
        Next
        SectionList.Add("ZZZZZZZZZ")
        SectionStarts.Add(lineNumber - 1)
        Me.UpdateSectionNames()
        Return True
    End Function

    ''' <summary>
    ''' Exports sections whose names avoid the plugin, internal, list and setup-wizard fragments,
    ''' plus any section containing "cache". The end marker sits at Count - 1, so the loop stops at
    ''' Count - 2.
    ''' </summary>
    Public Function BuildText() As String
        Dim text As New StringBuilder()
        For sectionIndex = 0 To SectionList.Count - 2 Step 1
            Dim header As String = SectionNames(sectionIndex)
            Dim lowerHeader As String = header.ToLower()
            If ((Not lowerHeader.Contains("plugin_") AndAlso Not lowerHeader.Contains("internal")) AndAlso (Not lowerHeader.Contains("listtype_") AndAlso Not lowerHeader.Contains("list_type")) AndAlso (Not lowerHeader.Contains("setupwizard") AndAlso Not lowerHeader.Contains("setup_wizard")) AndAlso Not lowerHeader.Contains("list_")) OrElse lowerHeader.Contains("cache") Then
                Dim firstLine As Integer = Convert.ToInt32(SectionStarts(sectionIndex))
                Dim lastLine As Integer
                If sectionIndex < SectionList.Count - 2 Then
                    ' The next stored start minus 2 is the line before the next header; for
                    ' example, a header at index 9 stores 10, so this section ends at 8.
                    lastLine = Convert.ToInt32(SectionStarts((sectionIndex + 1))) - 2
                Else
                    lastLine = StringHelper2.au(LineKeys)
                End If
                text.Append(header & StringHelper2.aqu)
                For lineIndex = firstLine To lastLine Step 1
                    If (StringHelper2.z(LineKeys(lineIndex), "=") > 1) Then
                        text.Append(Lines(lineIndex) & StringHelper2.aqu)
                    End If
                Next
            End If
        Next
        ' Every "internal" section was filtered out above, so this is the only one in the output,
        ' and it carries only Windowed.
        text.Append("[Internal]" & StringHelper2.aqu)
        text.Append(("Windowed=" & Me.GetString("Internal", "Windowed", "False")))
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Pairs that appear before the first header are ignored. Each pair goes through SetString, and
    ''' the file is written once at the end, only if something changed.
    ''' </summary>
    Public Sub ParseText(ByVal text As String)
        Dim section As String = ""
        Dim textLines As String() = StringHelper2.al(text, StringHelper2.aqu)
        For Each textLine As String In textLines
            Dim line As String = (" " & textLine).Trim()
            If ((StringHelper2.ai(line, 1, 1) = "[") And (StringHelper2.ak(line, 1) = "]")) Then
                section = StringHelper2.aj(StringHelper2.aj(line, "[", ""), "]", "")
            Else
                If (section <> "") Then
                    Dim equalsPos As Integer = StringHelper2.z(line, "=")
                    If (equalsPos > 1) Then
                        Dim key As String = StringHelper2.ai(line, 1, (equalsPos - 1)).Trim()
                        Dim value As String = ""
                        If (StringHelper2.aa(line) > equalsPos) Then value = StringHelper2.ah(line, (equalsPos + 1))
                        Me.SetString(section, key, value)
                    End If
                End If
            End If
        Next
        Me.Save()
    End Sub

    ''' <summary>
    ''' The dirty flag is cleared before writing, so a failed write is not retried by a later Save
    ''' unless the data changes again. Returns True only when nothing needed writing; after any
    ''' write attempt it returns False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim writer As System.IO.StreamWriter = Nothing
        If (Not IsDirty) Then Return True
        IsDirty = False
        If (StringHelper2.au(Lines) < 0) Then Return True
        Try
            ' File.Create replaces an existing file, and Encoding.UTF8 makes the writer emit a
            ' byte order mark. Lines are joined with CR LF and end with one.
            Dim fileStream As System.IO.Stream = System.IO.File.Create(q.b(_filePath))
            writer = New System.IO.StreamWriter(fileStream, Encoding.UTF8)
            writer.Write(String.Join(StringHelper2.q(13) & StringHelper2.q(10), Lines) & StringHelper2.q(13) & StringHelper2.q(10))
            writer.Flush()
            writer.Close()
            Try
                writer.Dispose()
            Catch
            End Try
            Try
                fileStream.Close()
            Catch
            End Try
            Try
                fileStream.Dispose()
            Catch
            End Try
        Catch
            Try
                writer.Close()
            Catch
            End Try
            Try
                writer.Dispose()
            Catch
            End Try
        End Try
        Return Nothing
    End Function

    Public Function SaveSystemNewLines() As Boolean
        Dim writer As System.IO.StreamWriter = Nothing
        If (Not IsDirty) Then Return True
        IsDirty = False
        If (StringHelper2.au(Lines) < 0) Then Return True
        Try
            Dim fileStream As System.IO.Stream = System.IO.File.Create(q.b(_filePath))
            writer = New System.IO.StreamWriter(fileStream, Encoding.UTF8)
            ' Lines are still joined with CR LF; only the final terminator follows
            ' Environment.NewLine.
            writer.Write(String.Join(StringHelper2.q(13) & StringHelper2.q(10), Lines) & Environment.NewLine)
            writer.Flush()
            writer.Close()
            Try
                writer.Dispose()
            Catch
            End Try
            Try
                fileStream.Close()
            Catch
            End Try
            Try
                fileStream.Dispose()
            Catch
            End Try
        Catch
            Try
                writer.Close()
            Catch
            End Try
            Try
                writer.Dispose()
            Catch
            End Try
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Afterwards SectionList and ValueMap are Nothing, so Load and GetString throw; create a new
    ''' IniFile instead. ReDim (0) leaves one-element arrays, not empty ones.
    ''' </summary>
    Public Sub Release()
        If SectionList Is Nothing = False Then
            SectionList.Clear()
            SectionStarts.Clear()
            SectionList = Nothing
            SectionStarts = Nothing
        End If
        If ValueMap Is Nothing = False Then
            ValueMap.Clear()
            ValueMap = Nothing
        End If
        ReDim Lines(0)
        ReDim LineKeys(0)
        ReDim SectionNames(0)
    End Sub

    ''' <summary>
    ''' Always returns False, whether or not the file exists. A missing file leaves everything empty
    ''' and adds no end marker.
    ''' </summary>
    Public Function Load() As Boolean
        Dim result As Boolean = Nothing
        ReDim Lines(-1)
        ReDim LineKeys(-1)
        ReDim SectionNames(-1)
        SectionList.Clear()
        SectionStarts.Clear()
        If (Not q.au.dz(_filePath)) Then Return result
        Dim reader As System.IO.StreamReader = q.au.dy(_filePath)
        Dim content As String = reader.ReadToEnd()
        ' gameex.ini and pinballx.ini keep their separators as read. For other files, the
        ' placeholder shields text that already uses StringHelper2.aqu while Environment.NewLine
        ' is swapped, so both forms end up as StringHelper2.aqu.
        If (System.Environment.NewLine <> StringHelper2.aqu) And (StringHelper2.ae(System.IO.Path.GetFileName(_filePath)) <> "gameex.ini") And (StringHelper2.ae(System.IO.Path.GetFileName(_filePath)) <> "pinballx.ini") Then
            content = (StringHelper2.aj(content, StringHelper2.aqu, "=|vbnln|="))
            content = (StringHelper2.aj(content, System.Environment.NewLine, StringHelper2.aqu))
            content = (StringHelper2.aj(content, "=|vbnln|=", StringHelper2.aqu))
        End If
        ' Doubled separators are collapsed twice, which squeezes blank lines: a run of four
        ' becomes one, but a run of five leaves two.
        Lines = StringHelper2.al(StringHelper2.aj(StringHelper2.aj(content, StringHelper2.aqu & StringHelper2.aqu, StringHelper2.aqu), StringHelper2.aqu & StringHelper2.aqu, StringHelper2.aqu), StringHelper2.aqu)
        ReDim LineKeys(StringHelper2.au(Lines))
        For lineIndex = 0 To StringHelper2.au(Lines)
            Dim equalsPos As Integer = Lines(lineIndex).IndexOf("=")
            ' Only the value part is trimmed; for example, "Width =  800 " becomes "Width =800".
            ' The key part in LineKeys is lowercased with spaces removed. A line that ends at "="
            ' is kept as it is.
            If ((equalsPos > 0)) Then
                equalsPos = (equalsPos + 1)
                LineKeys(lineIndex) = Lines(lineIndex).ToLower().Replace(StringHelper2.aqw, "").Replace(" ", "").Split(New String() {"="}, StringSplitOptions.None)(0) & "="
                If ((equalsPos + 1) > Lines(lineIndex).Length()) Then
                    Lines(lineIndex) = Lines(lineIndex).Substring(0, equalsPos)
                Else
                    Lines(lineIndex) = Lines(lineIndex).Substring(0, equalsPos) & Lines(lineIndex).Substring(equalsPos).Trim()
                End If
            Else
                ' Non-pair lines such as headers are stored lowercased and trimmed, which is how
                ' SetInExistingSection detects the next "[".
                LineKeys(lineIndex) = Lines(lineIndex).Replace(StringHelper2.aqw, "").ToLower().Trim()
            End If
        Next
        ' The value map is built before sections are scanned, and it may blank duplicate lines and
        ' save straight away.
        Me.BuildValueMap()
        Dim lineNumber As Integer = 0
        Dim trimmed As String = ""
        For Each line As String In Lines
            lineNumber += 1
            trimmed = line.Trim()
            If (trimmed.Length() > 0) Then
                If (trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = (trimmed.Length - 1)) Then
                    SectionList.Add(trimmed.ToLower())
                    SectionStarts.Add(lineNumber)
                End If
            End If
        Next
        reader.Close()
        reader.Dispose()
        SectionList.Add("ZZZZZZZZZ")
        SectionStarts.Add(lineNumber - 1)
        Me.UpdateSectionNames()
        Return result
    End Function

    ''' <summary>
    ''' Keys are "[section]key" in lowercase, and pairs before the first header are skipped. A
    ''' repeated key within a section keeps its first value; in gameex.ini, pinballx.ini and
    ''' touchplay.ini the repeat is blanked and the file is rewritten.
    ''' </summary>
    Public Sub BuildValueMap()
        Dim section As String = ""
        Dim rewrite As Boolean
        Dim trimmed As String
        If (Not ValueMap Is Nothing) Then ValueMap.Clear()
        If (ValueMap Is Nothing) Then ValueMap = New Dictionary(Of String, String)()
        ' A header switches the current section only the first time it appears.
        Dim seenSections As New Dictionary(Of String, Integer)()
        Dim errorsFound As Boolean = False 'errors occurred, rewrite ini
        Dim fileName As String = StringHelper2.ae(System.IO.Path.GetFileName(Me.FilePath))
        If (fileName = "gameex.ini") Or (fileName = "pinballx.ini") Or (fileName = "touchplay.ini") Then
            rewrite = True
        End If

        For lineIndex = 0 To StringHelper2.au(Lines)
            If (Lines(lineIndex).IndexOf("=") > 0) Then
                If Not section.Equals("") Then
                    Try
                        ValueMap.Add(section & StringHelper2.ab(Lines(lineIndex), 1, StringHelper2.ac(Lines(lineIndex), "=") - 1).ToLower(), StringHelper2.ah(Lines(lineIndex), (StringHelper2.z(Lines(lineIndex), "=") + 1)))
                    Catch
                        If rewrite Then
                            Lines(lineIndex) = ""
                            errorsFound = True
                        End If
                    End Try
                End If
            Else
                trimmed = Lines(lineIndex).Trim()
                If (trimmed.Length() > 0) Then
                    If (trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = (trimmed.Length() - 1)) Then
                        Try
                            seenSections.Add(trimmed.ToLower(), 1)
                            section = trimmed.ToLower()
                        Catch
                        End Try
                    End If
                End If
            End If
        Next
        If errorsFound = True Then
            IsDirty = True
            Me.Save()
        End If
    End Sub

    Public Sub UpdateSectionNames()
        SectionNames = SectionList.ToArray(GetType(String))
    End Sub

    Public Function SetLong(ByVal section As String, ByVal key As String, ByVal value As Long) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function

    Public Function SetBytes(ByVal section As String, ByVal key As String, ByVal value() As Byte) As Boolean
        ' A Nothing value goes through SetString and is written as "key=".
        If (value Is Nothing) Then Return Me.SetString(section, key, Nothing)
        Return Me.SetBytes(section, key, value, 0, value.Length())
    End Function

    ''' <summary>
    ''' Convert.ToBase64String throws when offset and length fall outside value.
    ''' </summary>
    Public Function SetBytes(ByVal section As String, ByVal key As String, ByVal value() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        If (value Is Nothing) Then Return Me.SetString(section, key, Nothing)
        Return Me.SetString(section, key, Convert.ToBase64String(value, offset, length))
    End Function

    Public Function SetBool(ByVal section As String, ByVal key As String, ByVal value As Boolean) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function
End Class
