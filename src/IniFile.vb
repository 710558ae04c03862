' Keeps an INI file in memory as parallel arrays of raw lines and normalized line keys, plus
' parallel lists of section headers and their offsets, and answers every value read from a cache
' keyed by lowercased "[section]key". Load reads the file, normalizes line endings and values,
' fills the cache through RebuildCache and records where each section starts, closing the list
' with a terminal "ZZZZZZZZZ" entry. WriteValue first lets UpdateExistingValue replace or insert
' the pair inside an existing section, and otherwise appends a new section and rescans the
' headers. Writes set IsDirty, and SaveToFile writes only while it is set.
Partial Public Class IniFile
    ''' <summary>
    ''' Raw text of each line as rewritten by Load and the write methods; SaveToFile joins these
    ''' back into the file.
    ''' </summary>
    Public Lines As String() = New String(-1) {}
    ''' <summary>
    ''' Normalized key for the line at the same index. A line with text before its first "=" gets
    ''' that text lowercased, with tabs and spaces removed, plus "=", so "  Foo Bar = 3" gives
    ''' "foobar=". Any other line gets its trimmed, lowercased text without tabs, which is how a
    ''' header line matches "[section]".
    ''' </summary>
    Public LineKeys As String() = New String(-1) {}
    ''' <summary>
    ''' Array copy of Sections that the lookups read. It is only current after RefreshSectionKeys,
    ''' and lookups index it up to Sections.Count - 1, so both must stay the same length.
    ''' </summary>
    Public SectionKeys As String() = New String(-1) {}
    ''' <summary>
    ''' Lowercased header texts in file order, followed by the terminal "ZZZZZZZZZ" entry.
    ''' </summary>
    Public Sections As ArrayList
    ''' <summary>
    ''' For each Sections entry, the 1-based line number of its header, which is also the 0-based
    ''' index of the first line after it; the terminal entry holds the highest line index. Example:
    ''' lines "[a]", "x=1", "[b]", "y=2" give offsets 1, 3 and 3.
    ''' </summary>
    Public SectionOffsets As ArrayList
    ''' <summary>
    ''' Set by every change to Lines and cleared by SaveToFile or SaveToFileWithNewLine, which skip
    ''' writing while it is False.
    ''' </summary>
    Public IsDirty As Boolean = False

    Public Structure IniEntry
        Public Section As String
        Public Key As String
        Public Value As String
    End Structure

    ''' <summary>
    ''' Maps lowercased "[section]key", for example "[general]width", to the text after the first
    ''' "=" of that line. When a section repeats a key, the first occurrence wins. ReadString
    ''' answers only from here, so every write must update it alongside Lines.
    ''' </summary>
    Public ValueCache As New Dictionary(Of String, String)
    Private m_Flag As Boolean
    Private m_FilePath As String

    ''' <summary>
    ''' Backslashes in the path become AppConstants.PathSeparator before loading. Sections and
    ''' SectionOffsets must exist before Load runs, because Load clears them.
    ''' </summary>
    Public Sub New(ByVal path As String)
        path = StringHelper.ReplaceAll(path, "\", AppConstants.PathSeparator)
        m_FilePath = path
        Sections = New ArrayList()
        SectionOffsets = New ArrayList()
        Load()
    End Sub

    ''' <summary>
    ''' Reads the setting as an integer with the current key as the default, and replaces value only
    ''' when the result is positive. A missing entry, 0 or a negative number therefore leaves the
    ''' caller's key unchanged.
    ''' </summary>
    Public Sub ReadKey(ByVal section As String, ByVal key As String, ByRef value As Keys)
        Dim current As Integer
        Dim result As Integer
        current = CInt(value)
        result = ReadInt(section, key, current)
        If result > 0 Then
            value = CType(result, Keys)
        End If

    End Sub

    Public Sub New(ByVal path As String, ByVal flag As Boolean)
        path = StringHelper.ReplaceAll(path, "\", AppConstants.PathSeparator)
        m_FilePath = path
        m_Flag = flag

        Sections = New ArrayList()
        SectionOffsets = New ArrayList()
        Load()
    End Sub

    ''' <summary>
    ''' Setting the path does not reload anything; later saves just write the current lines to the
    ''' new path.
    ''' </summary>
    Public Property FilePath As String
        Get
            Return m_FilePath
        End Get
        Set(value As String)
            m_FilePath = value
        End Set
    End Property

    ''' <summary>
    ''' The default travels through ReadString as text, so a missing key comes back as
    ''' defaultValue's own string and parses to the same number. IsNumeric also accepts text that
    ''' Integer.Parse rejects, such as "1.5" or "3000000000", and the Catch turns those into
    ''' defaultValue.
    ''' </summary>
    Public Function ReadInt(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim result As Integer
        Dim text As String
        text = ReadString(section, key, defaultValue.ToString())
        If Not IsNumeric(text) Then
            result = defaultValue
        Else
            Try
                result = Integer.Parse(text)
            Catch ex As Exception
                result = defaultValue
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Double.Parse uses the current culture, as does WriteDouble's value.ToString(), so the
    ''' decimal separator in the file is expected to be the current culture's.
    ''' </summary>
    Public Function ReadDouble(ByVal section As String, ByVal key As String, ByVal defaultValue As Double) As Double
        Dim result As Double
        Dim text As String
        text = ReadString(section, key, defaultValue.ToString())
        If Not IsNumeric(text) Then
            result = defaultValue
        Else
            Try
                result = Double.Parse(text)
            Catch ex As Exception
                result = defaultValue
            End Try
        End If
        Return result
    End Function

    Public Function ReadInt(ByVal section As String, ByVal key As String) As Integer
        Return ReadInt(section, key, 0)
    End Function

    Public Function ReadGeneral(ByVal key As String, ByVal defaultValue As String) As String
        Return ReadString("General", key, defaultValue)
    End Function

    Public Function ReadInternal(ByVal key As String, ByVal defaultValue As String) As String
        Return ReadString("Internal", key, defaultValue)
    End Function

    ''' <summary>
    ''' Prefixing a space before Trim turns a Nothing section into "" instead of throwing. With
    ''' lines loaded, "[section]" is compared with each SectionKeys entry; the terminal entry has no
    ''' brackets and so never matches.
    ''' </summary>
    Public Function HasSection(ByVal section As String) As Boolean
        Dim result As Boolean
        Dim header As String
        If StringHelper.HighestIndex(Lines) < 0 Then
            result = False
        Else
            section = (" " & section).Trim().ToLower()
            header = "[" & section & "]"

            For index As Integer = 0 To Sections.Count - 1
                If header.Equals(SectionKeys(index)) Then
                    Return True
                End If
            Next

            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks only in ValueCache, never in Lines. Both parts are trimmed and lowercased, so
    ''' ReadString(" General ", "Width ") looks up "[general]width"; a missing key returns
    ''' defaultValue unchanged.
    ''' </summary>
    Public Function ReadString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim result As String
        Dim cached As String = ""
        If ValueCache.TryGetValue("[" & section.Trim().ToLower() & "]" & key.Trim().ToLower(), cached) Then
            result = cached
        Else
            result = defaultValue
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the first line after the section's header, or 0 when no header matches.
    ''' </summary>
    Public Function GetSectionOffset(ByVal section As String) As Integer
        Dim result As Integer
        Dim header As String
        header = "[" & section.ToLower().Trim() & "]"

        For index As Integer = 0 To Sections.Count - 1
            If header.Equals(SectionKeys(index)) Then
                result = Convert.ToInt32(SectionOffsets(index))
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns False when no lines are loaded or the section has no header, which lets WriteValue
    ''' append a new section. Otherwise it overwrites the first matching key line inside the
    ''' section, or inserts "key=value" just above the next header (above the last line for the
    ''' final section). It then rebuilds LineKeys, shifts later offsets and caches the pair. key
    ''' must already be trimmed and lowercased, as WriteValue does, because it is compared with
    ''' LineKeys.
    ''' </summary>
    Private Function UpdateExistingValue(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Dim target As Integer
        Dim result As Boolean
        If StringHelper.HighestIndex(Lines) < 0 Then
            result = False
        Else
            Dim offset As Integer = -1

            section = section.ToLower().Trim()

            Dim sectionIndex As Integer
            Dim header As String = "[" & section & "]"
            Dim keyPrefix As String
            Dim newLines As String()
            Dim inSection As Boolean
            Dim inserted As Boolean

            ' The scan can reach the terminal entry, but a match is only possible on a real
            ' header. sectionIndex keeps the matched position for the search bound below.
            Dim lastSection As Integer = Sections.Count - 1
            For sectionIndex = 0 To lastSection
                If header.Equals(SectionKeys(sectionIndex)) Then
                    offset = Convert.ToInt32(SectionOffsets(sectionIndex))
                    Exit For
                End If
            Next

            If offset = -1 Then
                result = False
            Else
                keyPrefix = key & "="
                Dim startLine As Integer = offset
                ' SectionOffsets(sectionIndex + 1) always exists because Load and WriteValue
                ' append the "ZZZZZZZZZ" entry after the last real section. The search therefore
                ' stops at the next section's header line (one above its offset) or, for the last
                ' section, at that entry's offset.
                For lineIndex As Integer = startLine To Convert.ToInt32(SectionOffsets(sectionIndex + 1)) - If(sectionIndex + 1 < Sections.Count - 1, 1, 0)
                    If LineKeys(lineIndex).Equals(keyPrefix) Then
                        ' The line is rewritten as "key=value" with the lowercased key, so any
                        ' spacing the file had around "=" is dropped.
                        Lines(lineIndex) = key & "=" & value
                        IsDirty = True
                        If ValueCache IsNot Nothing Then
                            ' Remove before Add keeps Dictionary.Add from throwing, because the
                            ' key is normally already cached.
                            ValueCache.Remove(header.ToLower() & key.Trim().ToLower())
                            ValueCache.Add(header.ToLower() & key.Trim().ToLower(), value)
                        End If

                        Return True
                    End If
                Next

                ' newLines has one slot more than Lines for the inserted pair; target is the next
                ' free slot and starts at 0.
                newLines = New String(StringHelper.HighestIndex(Lines) + 1) {}
                inSection = False
                inserted = False
                For lineIndex As Integer = 0 To StringHelper.HighestIndex(Lines)
                    ' Insertion is only considered from the section's first body line onward. The
                    ' first header or the final line reached from there receives the new pair
                    ' directly above it.
                    If lineIndex = offset Then
                        inSection = True
                    End If

                    If Not inserted Then
                        If inSection Then
                            ' Because AndAlso binds tighter than OrElse, this holds on the last
                            ' line or on a bracketed line. The new pair is placed first and the
                            ' current line after it, and Continue For skips the ordinary copy
                            ' below.
                            If lineIndex = StringHelper.HighestIndex(Lines) OrElse TextCompare.Compare(Left(LineKeys(lineIndex), 1), "[", False) = 0 AndAlso TextCompare.Compare(Right(LineKeys(lineIndex), 1), "]", False) = 0 Then
                                inserted = True
                                newLines(target) = key & "=" & value
                                target += 1
                                newLines(target) = Lines(lineIndex)
                                target += 1
                                Continue For
                            End If
                        End If
                    End If

                    newLines(target) = Lines(lineIndex)
                    target += 1
                Next

                ' Every line after the insertion point has moved, so LineKeys is rebuilt with the
                ' same rule Load uses.
                Lines = New String(StringHelper.HighestIndex(newLines)) {}
                LineKeys = New String(StringHelper.HighestIndex(newLines)) {}
                Array.Copy(newLines, Lines, StringHelper.HighestIndex(newLines) + 1)

                For lineIndex As Integer = 0 To StringHelper.HighestIndex(Lines)
                    If InStr(Lines(lineIndex), "=") > 1 Then
                        LineKeys(lineIndex) = Split(StringHelper.ReplaceAll(StringHelper.ReplaceAll(Lines(lineIndex).ToLower(), vbTab, ""), " ", ""), "=")(0) & "="
                    Else
                        LineKeys(lineIndex) = StringHelper.InLowerCase(StringHelper.TrimmedText(StringHelper.ReplaceAll(Lines(lineIndex), vbTab, "")))
                    End If
                Next

                For index As Integer = 0 To SectionOffsets.Count - 1
                    If Convert.ToInt32(SectionOffsets(index)) > offset Then
                        SectionOffsets(index) = Convert.ToInt32(SectionOffsets(index)) + 1
                    End If
                Next

                If ValueCache IsNot Nothing Then
                    ValueCache.Add(header.ToLower() & key.Trim().ToLower(), value)
                End If

                IsDirty = True
                result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing key.
    ''' </summary>
    Public Function ReadValue(ByVal section As String, ByVal key As String) As String
        Return ReadString(section, key, "")
    End Function

    ''' <summary>
    ''' Same pattern as ReadInt with Long.Parse: text that is numeric but fractional or beyond the
    ''' Long range yields defaultValue.
    ''' </summary>
    Public Function ReadLong(ByVal section As String, ByVal key As String, ByVal defaultValue As Long) As Long
        Dim result As Long
        Dim text As String
        text = ReadString(section, key, defaultValue.ToString())
        If Not IsNumeric(text) Then
            result = defaultValue
        Else
            Try
                result = Long.Parse(text)
            Catch ex As Exception
                result = defaultValue
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Boolean.Parse accepts "True" or "False" in any case with surrounding whitespace, which is
    ''' what WriteBool's value.ToString() produces.
    ''' </summary>
    Public Function ReadBool(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Try
            Return Boolean.Parse(ReadString(section, key, defaultValue.ToString()))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ReadBool(ByVal section As String, ByVal key As String) As Boolean
        Return ReadBool(section, key, False)
    End Function

    Public Function WriteInt(ByVal section As String, ByVal key As String, ByVal value As Integer) As Boolean
        Return WriteValue(section, key, value.ToString())
    End Function

    ''' <summary>
    ''' Formats with the current culture, which ReadDouble also uses when parsing.
    ''' </summary>
    Public Function WriteDouble(ByVal section As String, ByVal key As String, ByVal value As Double) As Boolean
        Return WriteValue(section, key, value.ToString())
    End Function

    ''' <summary>
    ''' key is trimmed and lowercased, so keys are stored and matched in lowercase. section is only
    ''' trimmed, so a new header keeps the caller's casing, while lookups compare it in lowercase.
    ''' </summary>
    Public Function WriteValue(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Dim result As Boolean
        Dim newLines As String()
        Dim index As Integer
        Dim lineNumber As Integer
        key = key.Trim().ToLower()
        section = section.Trim()

        If UpdateExistingValue(section, key, value) Then
            result = True
        Else
            IsDirty = True

            ' When the section is absent, four slots follow the old last line: the header, the
            ' pair and two empty lines.
            newLines = New String(StringHelper.HighestIndex(Lines) + 4) {}
            index = StringHelper.HighestIndex(Lines)
            Array.Copy(Lines, newLines, StringHelper.HighestIndex(Lines) + 1)

            newLines(index + 1) = "[" & section & "]"
            newLines(index + 2) = key & "=" & value
            newLines(index + 3) = ""
            newLines(index + 4) = ""

            ' The cache gets the new pair before Lines is swapped, since ReadString reads only the
            ' cache.
            ValueCache.Add(("[" & section & "]").ToLower() & key.Trim().ToLower(), value)
            Lines = New String(StringHelper.HighestIndex(newLines)) {}
            LineKeys = New String(StringHelper.HighestIndex(newLines)) {}
            Array.Copy(newLines, Lines, StringHelper.HighestIndex(newLines) + 1)

            For index = 0 To StringHelper.HighestIndex(Lines)
                If InStr(Lines(index), "=") > 1 Then
                    LineKeys(index) = Split(StringHelper.ReplaceAll(StringHelper.ReplaceAll(Lines(index).ToLower(), vbTab, ""), " ", ""), "=")(0) & "="
                Else
                    LineKeys(index) = StringHelper.InLowerCase(StringHelper.TrimmedText(StringHelper.ReplaceAll(Lines(index), vbTab, "")))
                End If
            Next

            ' The new header adds an entry and moves the terminal offset, so the lists are rebuilt
            ' with the same scan Load uses.
            Sections.Clear()
            SectionOffsets.Clear()

            For Each line As String In Lines
                lineNumber += 1
                Dim trimmed As String = line.Trim()
                If trimmed.Length > 0 Then
                    If trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = trimmed.Length - 1 Then
                        Sections.Add(trimmed.ToLower())
                        SectionOffsets.Add(lineNumber)
                    End If
                End If
            Next

            ' RefreshSectionKeys must follow, or lookups looping to Sections.Count - 1 would index
            ' a SectionKeys array one entry short.
            Sections.Add("ZZZZZZZZZ")
            SectionOffsets.Add(lineNumber - 1)
            RefreshSectionKeys()

            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds export text for the real sections. Count - 2 leaves out the terminal entry, and any
    ''' section whose header contains one of the listed substrings is skipped. Each kept header is
    ''' followed only by its lines that have text before "=", in file order, so comments and blank
    ''' lines are dropped.
    ''' </summary>
    Public Function ToIniText() As String
        Dim builder As System.Text.StringBuilder
        Dim header As String
        Dim lastSection As Integer
        Dim lowerHeader As String
        Dim lastLine As Integer
        Dim firstLine As Integer
        builder = New System.Text.StringBuilder()
        lastSection = Sections.Count - 2

        For sectionIndex As Integer = 0 To lastSection
            header = SectionKeys(sectionIndex)
            lowerHeader = header.ToLower()
            If Not lowerHeader.Contains("plugin_") AndAlso Not lowerHeader.Contains("internal") AndAlso Not lowerHeader.Contains("listtype_") AndAlso Not lowerHeader.Contains("list_type") AndAlso Not lowerHeader.Contains("setupwizard") AndAlso Not lowerHeader.Contains("setup_wizard") AndAlso Not lowerHeader.Contains("list_") AndAlso Not lowerHeader.Contains("cache") Then
                firstLine = Convert.ToInt32(SectionOffsets(sectionIndex))
                If sectionIndex < lastSection Then
                    lastLine = Convert.ToInt32(SectionOffsets(sectionIndex + 1)) - 2
                Else
                    lastLine = StringHelper.HighestIndex(LineKeys)
                End If

                builder.Append(header & StringHelper.LineEnding)

                For lineIndex As Integer = firstLine To lastLine
                    If InStr(LineKeys(lineIndex), "=") > 1 Then
                        builder.Append(Lines(lineIndex) & StringHelper.LineEnding)
                    End If
                Next
            End If
        Next

        ' Sections containing "internal" were skipped above, so only Windowed is written back
        ' under [Internal], read from the cache with "False" as default. No line ending follows
        ' it.
        builder.Append("[Internal]" & StringHelper.LineEnding)
        builder.Append("Windowed=" & ReadString("Internal", "Windowed", "False"))

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Each line that starts with "[" and ends with "]" starts a section named by the line with
    ''' every bracket removed. Lines before the first header, and lines without text before "=", are
    ''' ignored. Each pair goes through WriteValue, so existing keys are replaced and new ones
    ''' inserted, and the file is saved once at the end.
    ''' </summary>
    Public Sub LoadFromText(ByVal text As String)
        Dim section As String = ""
        For Each rawLine As String In Split(text, StringHelper.LineEnding)
            Dim line As String = (" " & rawLine).Trim()
            If TextCompare.Compare(Mid(line, 1, 1), "[", False) = 0 And TextCompare.Compare(Right(line, 1), "]", False) = 0 Then
                section = StringHelper.ReplaceAll(StringHelper.ReplaceAll(line, "[", ""), "]", "")
                Continue For
            End If

            If TextCompare.Compare(section, "", False) <> 0 Then
                ' Search for equal sign.
                Dim separator As Integer = InStr(line, "=")
                If separator > 1 Then
                    ' The key is the trimmed text before the first "=", and the value is
                    ' everything after it, untrimmed. "a = b" gives key "a" and value " b", and
                    ' "a=" leaves the value empty.
                    Dim key As String = Mid(line, 1, separator - 1).Trim()
                    Dim value As String = ""

                    If Len(line) > separator Then
                        value = Mid(line, separator + 1)
                    End If

                    WriteValue(section, key, value)
                End If
            End If
        Next
        SaveToFile()
    End Sub

    ''' <summary>
    ''' File.Create replaces any existing file. The lines are joined with CRLF plus a final CRLF and
    ''' written through Encoding.UTF8, whose preamble StreamWriter emits as a byte order mark. With
    ''' no lines it returns True without touching the file, and IsDirty stays cleared.
    ''' </summary>
    Public Function SaveToFile() As Boolean
        Dim result As Boolean
        Dim writer As System.IO.StreamWriter = Nothing

        If Not IsDirty Then
            result = True
        Else
            ' IsDirty is cleared before writing. If the write throws, it is set again and False is
            ' returned.
            IsDirty = False

            If StringHelper.HighestIndex(Lines) < 0 Then
                result = True
            Else
                Try
                    Dim stream As System.IO.Stream = System.IO.File.Create(m_FilePath)
                    writer = New System.IO.StreamWriter(stream, System.Text.Encoding.UTF8)
                    writer.Write(String.Join(vbCrLf, Lines) & vbCrLf)
                    writer.Flush()
                    writer.Close()
                    result = True
                    Try
                        writer.Dispose()
                    Catch ex As Exception
                    End Try
                    Try
                        stream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        stream.Dispose()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    IsDirty = True
                    ' writer is still Nothing when File.Create itself throws; the empty Catch
                    ' blocks absorb the resulting exceptions.
                    Try
                        writer.Close()
                    Catch ex2 As Exception
                    End Try
                    Try
                        writer.Dispose()
                    Catch ex2 As Exception
                    End Try
                End Try
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same as SaveToFile, except that the final line ending is Environment.NewLine rather than
    ''' CRLF.
    ''' </summary>
    Public Function SaveToFileWithNewLine() As Boolean
        Dim result As Boolean
        Dim writer As System.IO.StreamWriter = Nothing

        If Not IsDirty Then
            result = True
        Else
            IsDirty = False

            If StringHelper.HighestIndex(Lines) < 0 Then
                result = True
            Else
                Try
                    Dim stream As System.IO.Stream = System.IO.File.Create(m_FilePath)
                    writer = New System.IO.StreamWriter(stream, System.Text.Encoding.UTF8)
                    writer.Write(String.Join(vbCrLf, Lines) & Environment.NewLine)
                    writer.Flush()
                    writer.Close()
                    result = True
                    Try
                        writer.Dispose()
                    Catch ex As Exception
                    End Try
                    Try
                        stream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        stream.Dispose()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    IsDirty = True
                    Try
                        writer.Close()
                    Catch ex2 As Exception
                    End Try
                    Try
                        writer.Dispose()
                    Catch ex2 As Exception
                    End Try
                End Try
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Drops both lists and the cache and leaves one-element arrays holding Nothing. Load calls
    ''' Sections.Clear before anything else and ReadString reads ValueCache directly, so neither can
    ''' run on the instance afterwards.
    ''' </summary>
    Public Sub Release()
        If Sections IsNot Nothing Then
            Sections.Clear()
            SectionOffsets.Clear()
            Sections = Nothing
            SectionOffsets = Nothing
        End If
        If ValueCache IsNot Nothing Then
            ValueCache.Clear()
            ValueCache = Nothing
        End If

        Lines = New String(0) {}
        LineKeys = New String(0) {}
        SectionKeys = New String(0) {}
    End Sub

    ''' <summary>
    ''' Returns False and leaves everything empty when the file does not exist. Otherwise lines are
    ''' normalized, RebuildCache fills the cache and may blank and save duplicate lines, and then
    ''' section offsets are scanned and SectionKeys refreshed.
    ''' </summary>
    Public Function Load() As Boolean
        Dim result As Boolean
        Dim reader As System.IO.StreamReader
        Dim content As String
        Dim position As Integer

        Lines = New String(-1) {}
        LineKeys = New String(-1) {}
        SectionKeys = New String(-1) {}
        Sections.Clear()
        SectionOffsets.Clear()

        If AppConstants.MainForm.FileExistsAt(m_FilePath) Then
            reader = AppConstants.MainForm.OpenTextFile(m_FilePath)
            content = reader.ReadToEnd()

            ' Skipped for the three named files and when Environment.NewLine already equals
            ' LineEnding. The placeholder hides existing LineEnding occurrences during the NewLine
            ' replacement and is then turned back into LineEnding.
            If TextCompare.Compare(Environment.NewLine, StringHelper.LineEnding, False) <> 0 And TextCompare.Compare(StringHelper.InLowerCase(System.IO.Path.GetFileName(m_FilePath)), "gameex.ini", False) <> 0 And TextCompare.Compare(StringHelper.InLowerCase(System.IO.Path.GetFileName(m_FilePath)), "pinballx.ini", False) <> 0 Then
                content = StringHelper.ReplaceAll(content, StringHelper.LineEnding, "=|vbnln|=")
                content = StringHelper.ReplaceAll(content, Environment.NewLine, StringHelper.LineEnding)
                content = StringHelper.ReplaceAll(content, "=|vbnln|=", StringHelper.LineEnding)
            End If

            ' Doubled line endings are replaced twice before splitting, which shortens runs of
            ' empty lines, so line positions in memory can differ from the file's.
            Lines = Split(StringHelper.ReplaceAll(StringHelper.ReplaceAll(content, StringHelper.LineEnding & StringHelper.LineEnding, StringHelper.LineEnding), StringHelper.LineEnding & StringHelper.LineEnding, StringHelper.LineEnding), StringHelper.LineEnding)
            LineKeys = New String(StringHelper.HighestIndex(Lines)) {}

            For lineIndex As Integer = 0 To StringHelper.HighestIndex(Lines)
                ' For a line whose first "=" is not at the start, the value after it is trimmed
                ' while the key part is kept as is. "Width = 800 " becomes "Width =800", and
                ' "Width=" stays unchanged.
                position = Lines(lineIndex).IndexOf("=")
                If position > 0 Then
                    position += 1
                    Dim parts As String() = Lines(lineIndex).ToLower().Replace(vbTab, "").Replace(" ", "").Split(New String() {"="}, StringSplitOptions.None)
                    LineKeys(lineIndex) = parts(0) & "="

                    If position + 1 > Lines(lineIndex).Length Then
                        Lines(lineIndex) = Lines(lineIndex).Substring(0, position)
                    Else
                        Lines(lineIndex) = Lines(lineIndex).Substring(0, position) & Lines(lineIndex).Substring(position).Trim()
                    End If
                Else
                    LineKeys(lineIndex) = Lines(lineIndex).Replace(vbTab, "").ToLower().Trim()
                End If
            Next

            RebuildCache()

            ' lineNumber is incremented before use, so each offset is the header's index plus one.
            ' The terminal entry gets the final count minus one, which is the last line's index.
            Dim lineNumber As Integer = 0
            Dim trimmed As String = ""
            For Each line As String In Lines
                lineNumber += 1
                trimmed = line.Trim()
                If trimmed.Length > 0 Then
                    If trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = trimmed.Length - 1 Then
                        Sections.Add(trimmed.ToLower())
                        SectionOffsets.Add(lineNumber)
                    End If
                End If
            Next

            reader.Close()
            reader.Dispose()

            Sections.Add("ZZZZZZZZZ")
            SectionOffsets.Add(lineNumber - 1)
            RefreshSectionKeys()
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' A header line sets the current section, and each line with text before "=" under a header is
    ''' cached as "[section]key" with the untrimmed text after its first "=". Pairs before any
    ''' header are not cached. For the three listed main files, a key already cached in that section
    ''' is a duplicate: its line is blanked and the file is saved at the end. Lines keeps its
    ''' length, so offsets stay valid.
    ''' </summary>
    Public Sub RebuildCache()
        Dim section As String = ""

        If ValueCache IsNot Nothing Then
            ValueCache.Clear()
        End If
        If ValueCache Is Nothing Then
            ValueCache = New Dictionary(Of String, String)
        End If

        Dim seenSections As New Dictionary(Of String, Integer)

        Dim entry As String
        Dim removedDuplicates As Boolean = False
        Dim isMainIni As Boolean
        Dim fileName As String
        fileName = StringHelper.InLowerCase(System.IO.Path.GetFileName(FilePath))
        If TextCompare.Compare(fileName, "gameex.ini", False) = 0 Or TextCompare.Compare(fileName, "pinballx.ini", False) = 0 Or TextCompare.Compare(fileName, "touchplay.ini", False) = 0 Then
            isMainIni = True
        End If

        For lineIndex As Integer = 0 To StringHelper.HighestIndex(Lines)
            If Lines(lineIndex).IndexOf("=") > 0 Then
                If Not section.Equals("") Then
                    Try
                        entry = Mid(Lines(lineIndex), 1, InStr(Lines(lineIndex), "=") - 1).Trim().ToLower()
                        ValueCache.Add(section & entry, Mid(Lines(lineIndex), InStr(Lines(lineIndex), "=") + 1))
                    Catch ex As Exception
                        If isMainIni Then
                            Lines(lineIndex) = ""
                            removedDuplicates = True
                        End If
                    End Try
                End If
            Else
                entry = Lines(lineIndex).Trim()
                If entry.Length > 0 Then
                    If entry.IndexOf("[") = 0 AndAlso entry.IndexOf("]") = entry.Length - 1 Then
                        Try
                            ' A repeated header throws here after section is set, so the keys
                            ' under the repeat are filed under their own section.
                            section = entry.ToLower()
                            seenSections.Add(entry.ToLower(), 1)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        Next

        If removedDuplicates Then
            IsDirty = True
            SaveToFile()
        End If
    End Sub

    ''' <summary>
    ''' Must run after any change to the Sections list, because every header lookup reads
    ''' SectionKeys while looping to Sections.Count - 1.
    ''' </summary>
    Public Sub RefreshSectionKeys()
        SectionKeys = CType(Sections.ToArray(GetType(String)), String())
    End Sub

    Public Function WriteLong(ByVal section As String, ByVal key As String, ByVal value As Long) As Boolean
        Return WriteValue(section, key, value.ToString())
    End Function

    ''' <summary>
    ''' A null array writes an empty value, which leaves "key=" in Lines; otherwise the whole array
    ''' is written as Base64.
    ''' </summary>
    Public Function WriteBytes(ByVal section As String, ByVal key As String, ByVal data As Byte()) As Boolean
        Dim result As Boolean
        If data Is Nothing Then
            result = WriteValue(section, key, Nothing)
        Else
            result = WriteBytes(section, key, data, 0, data.Length)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Encodes length bytes starting at offset as Base64; Convert.ToBase64String throws when that
    ''' range falls outside data.
    ''' </summary>
    Public Function WriteBytes(ByVal section As String, ByVal key As String, ByVal data As Byte(), ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim result As Boolean
        If data Is Nothing Then
            result = WriteValue(section, key, Nothing)
        Else
            result = WriteValue(section, key, Convert.ToBase64String(data, offset, length))
        End If

        Return result
    End Function

    Public Function WriteBool(ByVal section As String, ByVal key As String, ByVal value As Boolean) As Boolean
        Return WriteValue(section, key, value.ToString())
    End Function
End Class
