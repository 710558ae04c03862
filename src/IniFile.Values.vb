' Typed reads are answered from ValueCache through GetString. Writes funnel into SetString, which
' first tries SetInExistingSection and otherwise appends a new section, keeping Lines, LineKeys,
' Sections, SectionOffsets and the cache in step. SectionOffsets holds, per section, the index of
' the line just after its header, and it ends with a "ZZZZZZZZZ" marker whose offset is the last
' line index; SectionKeys is a copy of Sections that UpdateSectionNames refreshes. BuildValueMap
' fills the cache from Lines, BuildText and ParseText move settings to and from plain text, and
' Save writes Lines to m_FilePath when IsDirty is set.
Imports System.Text

''' <summary>
''' Holds an ini file as two parallel arrays. Lines keeps each line's text and LineKeys keeps that
''' line's lookup form, so both must always have the same length and order. ValueCache caches every
''' value under "[section]key" in lowercase; for example, section General and key Width give
''' "[general]width".
''' </summary>
Partial Public Class IniFile

    ''' <summary>
    ''' IsNumeric screens out text first, but it accepts forms Int32.Parse rejects, so the Try still
    ''' matters: "1.5" or "3000000000" passes IsNumeric, Parse throws, and defaultValue comes back.
    ''' A missing key returns defaultValue's own text, which parses back to it.
    ''' </summary>
    Public Function GetInt(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not IsNumeric(value) Then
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
    ''' Double.Parse and defaultValue.ToString both follow the current culture, so a missing key
    ''' round-trips to defaultValue; text that IsNumeric accepts but Parse rejects also yields
    ''' defaultValue.
    ''' </summary>
    Public Function GetDouble(ByVal section As String, ByVal key As String, ByVal defaultValue As Double) As Double
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not IsNumeric(value) Then
            Return defaultValue
        Else
            Try
                Return Double.Parse(value)
            Catch
                Return defaultValue
            End Try
        End If
    End Function

    ''' <summary>
    ''' Zero is the fallback when the key is missing or not an integer.
    ''' </summary>
    Public Function GetInt(ByVal section As String, ByVal key As String) As Integer
        Return Me.GetInt(section, key, 0)
    End Function

    ''' <summary>
    ''' Shorthand for the General section; GetInternal below does the same for the Internal section.
    ''' </summary>
    Public Function GetGeneral(ByVal key As String, ByVal defaultValue As String) As String
        Return Me.GetString("General", key, defaultValue)
    End Function

    Public Function GetInternal(ByVal key As String, ByVal defaultValue As String) As String
        Return Me.GetString("Internal", key, defaultValue)
    End Function

    ''' <summary>
    ''' Section and key are trimmed and lowercased before lookup, so " GENERAL " and "general" reach
    ''' the same entry. Lines is never read here, so values reach callers through the cache that
    ''' BuildValueMap and the Set methods maintain.
    ''' </summary>
    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = ""
        If ValueCache.TryGetValue("[" & section.Trim().ToLower() & "]" & key.Trim().ToLower(), value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Returns the SectionOffsets entry, which is the index of the line after the header, not the
    ''' section's position in Sections. The header is built lowercase to match SectionKeys, and a
    ''' missing section leaves result at 0.
    ''' </summary>
    Public Function GetSectionIndex(ByVal section As String) As Integer
        Dim result As Integer
        Dim header As String = "[" & section.ToLower().Trim() & "]"
        For sectionIndex = 0 To Sections.Count - 1 Step 1
            If (header.Equals(SectionKeys(sectionIndex))) Then
                result = Convert.ToInt32(SectionOffsets(sectionIndex))
                Exit For
            End If
        Next
        Return result
    End Function

    Private Function SetInExistingSection(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        If StringHelper.HighestIndex(Lines) < 0 Then Return False
        Dim startLine As Integer = -1
        section = section.ToLower().Trim()
        Dim header As String = "[" & section & "]"
        Dim keyPrefix As String
        Dim sectionIndex As Integer
        For sectionIndex = 0 To Sections.Count - 1 Step 1
            If (header.Equals(SectionKeys(sectionIndex))) Then
                startLine = Convert.ToInt32(SectionOffsets(sectionIndex))
                Exit For
            End If
        Next
        If (startLine = -1) Then Return False
        ' keyPrefix is matched against LineKeys, which stores a pair as its lowercased name
        ' stripped of spaces and tabs plus "="; for example, "Screen Width = 800" becomes
        ' "screenwidth=". SetString has already lowercased and trimmed key.
        keyPrefix = (key & "=")
        ' The scan stops before the next header, or at the end marker's stored start (the last
        ' line) when the section is last.
        For lineIndex = startLine To Convert.ToInt32(SectionOffsets(sectionIndex + 1)) - If(sectionIndex + 2 < Sections.Count, 2, 0) Step 1
            If LineKeys(lineIndex).Equals(keyPrefix) Then
                Lines(lineIndex) = (key & "=") & value
                IsDirty = True
                If ValueCache Is Nothing = False Then
                    ' Remove followed by Add replaces the cached entry; Add alone would throw when
                    ' the key is already cached.
                    ValueCache.Remove(header.ToLower() & key.Trim().ToLower())
                    ValueCache.Add(header.ToLower() & key.Trim().ToLower(), value)
                End If
                Return True
            End If
        Next
        ' One slot larger than Lines, to hold the inserted pair.
        Dim newLines(StringHelper.HighestIndex(Lines) + 1) As String
        Dim newIndex As Integer = Nothing
        Dim inSection As Boolean = False
        Dim inserted As Boolean = False
        For lineIndex = 0 To StringHelper.HighestIndex(Lines) Step 1
            If lineIndex = startLine Then inSection = True
            ' The pair lands just before the first header at or after startLine, which places it
            ' after any blank lines of this section, or before the final line when no header
            ' follows.
            If Not inserted AndAlso inSection AndAlso ((lineIndex = StringHelper.HighestIndex(Lines)) OrElse (Left(LineKeys(lineIndex), 1) = "[" AndAlso Right(LineKeys(lineIndex), 1) = "]")) Then
                inserted = True
                newLines(newIndex) = (key & "=") & value
                newIndex = newIndex + 1
                newLines(newIndex) = Lines(lineIndex)
            Else
                newLines(newIndex) = Lines(lineIndex)
            End If
            newIndex = newIndex + 1
        Next
        If Not inserted Then
            ' The header is the last line, so the pair goes after it and becomes the end marker.
            newLines(newIndex) = (key & "=") & value
            SectionOffsets(SectionOffsets.Count - 1) = startLine
        End If
        ReDim Lines(StringHelper.HighestIndex(newLines))
        ReDim LineKeys(StringHelper.HighestIndex(newLines))
        Array.Copy(newLines, Lines, StringHelper.HighestIndex(newLines) + 1)
        ' LineKeys is rebuilt for every line so it stays parallel to Lines after the shift. Text
        ' with "=" past its first character keeps its lowercased name without spaces or tabs plus
        ' "="; anything else, headers included, keeps its trimmed lowercase text without tabs.
        For lineIndex = 0 To StringHelper.HighestIndex(Lines)
            If InStr(Lines(lineIndex), "=") > 1 Then
                LineKeys(lineIndex) = Split(StringHelper.ReplaceAll(StringHelper.ReplaceAll(Lines(lineIndex).ToLower(), vbTab, ""), " ", ""), "=")(0) & "="
            Else
                LineKeys(lineIndex) = StringHelper.InLowerCase(StringHelper.TrimmedText(StringHelper.ReplaceAll(Lines(lineIndex), vbTab, "")))
            End If
        Next
        ' Every section starting after the insertion point moves down one line, including the end
        ' marker. SectionKeys does not change.
        For startIndex = 0 To SectionOffsets.Count - 1 Step 1
            If (Convert.ToInt32(SectionOffsets(startIndex)) > startLine) Then SectionOffsets(startIndex) = Convert.ToInt32(SectionOffsets(startIndex)) + 1
        Next
        If Not (ValueCache Is Nothing) Then ValueCache.Add(header.ToLower() & key.Trim().ToLower(), value)
        IsDirty = True
        Return True
    End Function

    Public Function GetValue(ByVal section As String, ByVal key As String) As String
        Return Me.GetString(section, key, "")
    End Function

    Public Function GetLong(ByVal section As String, ByVal key As String, ByVal defaultValue As Long) As Long
        Dim value As String = Me.GetString(section, key, defaultValue.ToString())
        If Not IsNumeric(value) Then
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
    ''' Boolean.Parse accepts "True" or "False" in any letter case, which is the same text
    ''' defaultValue.ToString produces for a missing key.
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
    ''' The key is lowercased and trimmed before anything else, so the stored line and the cache key
    ''' both use the lowercase name, while the section keeps its case in the written header.
    ''' </summary>
    Public Function SetString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Dim lastIndex As Integer = Nothing
        Dim newLines As String()
        key = key.Trim().ToLower()
        section = section.Trim()
        If (Me.SetInExistingSection(section, key, value)) Then Return True
        IsDirty = True
        ' Four extra slots hold the new header, the pair and two blank lines appended after the
        ' existing lines. When HighestIndex reports -1 for an empty Lines, the new array holds
        ' exactly those four lines.
        newLines = New String(StringHelper.HighestIndex(Lines) + 4) {}
        lastIndex = StringHelper.HighestIndex(Lines)
        Array.Copy(Lines, newLines, StringHelper.HighestIndex(Lines) + 1)
        newLines(lastIndex + 1) = "[" & section & "]"
        newLines(lastIndex + 2) = (key & "=") & value
        newLines(lastIndex + 3) = ""
        newLines(lastIndex + 4) = ""
        ValueCache.Add(("[" & section & "]").ToLower() & key.Trim().ToLower(), value)
        ReDim Lines(StringHelper.HighestIndex(newLines))
        ReDim LineKeys(StringHelper.HighestIndex(newLines))
        Array.Copy(newLines, Lines, StringHelper.HighestIndex(newLines) + 1)
        For lineIndex = 0 To StringHelper.HighestIndex(Lines) Step 1
            If InStr(Lines(lineIndex), "=") > 1 Then
                LineKeys(lineIndex) = Split(StringHelper.ReplaceAll(StringHelper.ReplaceAll(Lines(lineIndex).ToLower(), vbTab, ""), " ", ""), "=")(0) & "="
            Else
                LineKeys(lineIndex) = StringHelper.InLowerCase(StringHelper.TrimmedText(StringHelper.ReplaceAll(Lines(lineIndex), vbTab, "")))
            End If
        Next
        ' Sections and SectionOffsets are rebuilt from all lines. lineNumber is incremented before
        ' the header test, so each stored offset is the index of the line after its header, and
        ' the marker offset is the last line's index. Example: after appending to an empty Lines,
        ' "[x]" gets offset 1 and the marker gets 3.
        Sections.Clear()
        SectionOffsets.Clear()

        Dim lineNumber As Integer = 0
        Dim trimmed As String = ""
        For Each line As String In Lines
            lineNumber += 1
            trimmed = line.Trim()
            If (trimmed.Length > 0) Then
                If (trimmed.IndexOf("[") = 0 AndAlso trimmed.IndexOf("]") = (trimmed.Length - 1)) Then
                    Sections.Add(trimmed.ToLower())
                    SectionOffsets.Add(lineNumber)
                End If
            End If
        Next
        Sections.Add("ZZZZZZZZZ")
        SectionOffsets.Add(lineNumber - 1)
        ' Must follow the rebuild so that SectionKeys matches the new Sections order used by the
        ' offset lookups.
        Me.UpdateSectionNames()
        Return True
    End Function

    ''' <summary>
    ''' Serialises every section except the end marker, because the loop stops at Count - 2. It
    ''' skips headers containing plugin_, internal, listtype_, list_type, setupwizard, setup_wizard
    ''' or list_ unless they also contain cache; for example, "[plugin_cache]" is kept and
    ''' "[list_games]" is not.
    ''' </summary>
    Public Function BuildText() As String
        Dim text As New StringBuilder()
        For sectionIndex = 0 To Sections.Count - 2 Step 1
            Dim header As String = SectionKeys(sectionIndex)
            Dim lowerHeader As String = header.ToLower()
            If ((Not lowerHeader.Contains("plugin_") AndAlso Not lowerHeader.Contains("internal")) AndAlso (Not lowerHeader.Contains("listtype_") AndAlso Not lowerHeader.Contains("list_type")) AndAlso (Not lowerHeader.Contains("setupwizard") AndAlso Not lowerHeader.Contains("setup_wizard")) AndAlso Not lowerHeader.Contains("list_")) OrElse lowerHeader.Contains("cache") Then
                Dim firstLine As Integer = Convert.ToInt32(SectionOffsets(sectionIndex))
                Dim lastLine As Integer
                ' A body ends two lines before the next section's offset, which is the line before
                ' that section's header; the last real section runs to the end of LineKeys.
                If sectionIndex < Sections.Count - 2 Then
                    lastLine = Convert.ToInt32(SectionOffsets((sectionIndex + 1))) - 2
                Else
                    lastLine = StringHelper.HighestIndex(LineKeys)
                End If
                text.Append(header & StringHelper.LineEnding)
                For lineIndex = firstLine To lastLine Step 1
                    ' Only name=value lines are emitted, so blank lines and text without "=" after
                    ' its first character are dropped.
                    If (InStr(LineKeys(lineIndex), "=") > 1) Then
                        text.Append(Lines(lineIndex) & StringHelper.LineEnding)
                    End If
                Next
            End If
        Next
        ' Internal sections were filtered out above; this writes a fresh one holding only
        ' Windowed, defaulting to False, with no trailing line ending.
        text.Append("[Internal]" & StringHelper.LineEnding)
        text.Append(("Windowed=" & Me.GetString("Internal", "Windowed", "False")))
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Reads text in the layout BuildText produces. Headers set the current section with their
    ''' brackets removed, and pairs before any header are skipped. The key is the text before the
    ''' first "=", trimmed, and the value is everything after it, untrimmed. Each pair goes through
    ''' SetString, and Save runs once at the end.
    ''' </summary>
    Public Sub ParseText(ByVal text As String)
        Dim section As String = ""
        Dim textLines As String() = Split(text, StringHelper.LineEnding)
        For Each textLine As String In textLines
            Dim line As String = (" " & textLine).Trim()
            If ((Mid(line, 1, 1) = "[") And (Right(line, 1) = "]")) Then
                section = StringHelper.ReplaceAll(StringHelper.ReplaceAll(line, "[", ""), "]", "")
            Else
                If (section <> "") Then
                    Dim equalsPos As Integer = InStr(line, "=")
                    If (equalsPos > 1) Then
                        Dim key As String = Mid(line, 1, (equalsPos - 1)).Trim()
                        Dim value As String = ""
                        If (Len(line) > equalsPos) Then value = Mid(line, (equalsPos + 1))
                        Me.SetString(section, key, value)
                    End If
                End If
            End If
        Next
        Me.Save()
    End Sub

    ''' <summary>
    ''' The dirty flag is cleared before writing and set again when the write fails, so a later Save
    ''' retries it. Returns False only when the write fails.
    ''' </summary>
    Public Function Save() As Boolean
        Dim writer As System.IO.StreamWriter = Nothing
        ' IsDirty is cleared before the empty check, so an empty Lines leaves the flag cleared and
        ' creates no file.
        If (Not IsDirty) Then Return True
        IsDirty = False
        If (StringHelper.HighestIndex(Lines) < 0) Then Return True
        Try
            ' File.Create truncates any existing file. Lines are joined with CRLF plus a trailing
            ' CRLF and written through Encoding.UTF8, which also emits a byte order mark.
            Dim fileStream As System.IO.Stream = System.IO.File.Create(m_FilePath)
            writer = New System.IO.StreamWriter(fileStream, Encoding.UTF8)
            writer.Write(String.Join(vbCrLf, Lines) & vbCrLf)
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
            Return True
        Catch
            IsDirty = True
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
    ''' Works like Save except that the final line terminator is Environment.NewLine, while the
    ''' lines in between stay CRLF; it returns False only when the write fails.
    ''' </summary>
    Public Function SaveSystemNewLines() As Boolean
        Dim writer As System.IO.StreamWriter = Nothing
        If (Not IsDirty) Then Return True
        IsDirty = False
        If (StringHelper.HighestIndex(Lines) < 0) Then Return True
        Try
            Dim fileStream As System.IO.Stream = System.IO.File.Create(m_FilePath)
            writer = New System.IO.StreamWriter(fileStream, Encoding.UTF8)
            writer.Write(String.Join(vbCrLf, Lines) & Environment.NewLine)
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
            Return True
        Catch
            IsDirty = True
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
    ''' Rebuilds ValueCache from Lines. A line with "=" after its first character, under a header,
    ''' is cached as the header plus its trimmed, lowercased name, with the value being everything
    ''' after the first "=" untrimmed. Lines before any header are skipped.
    ''' </summary>
    Public Sub BuildValueMap()
        Dim section As String = ""
        Dim rewrite As Boolean
        Dim trimmed As String
        If (Not ValueCache Is Nothing) Then ValueCache.Clear()
        If (ValueCache Is Nothing) Then ValueCache = New Dictionary(Of String, String)()
        Dim seenSections As New Dictionary(Of String, Integer)()
        Dim errorsFound As Boolean = False 'errors occurred, rewrite ini
        Dim fileName As String = StringHelper.InLowerCase(System.IO.Path.GetFileName(Me.FilePath))
        ' For these three file names, a duplicate key makes ValueCache.Add throw, which blanks
        ' that later line and triggers a save at the end. For other files the first occurrence
        ' wins and the duplicate stays in Lines.
        If (fileName = "gameex.ini") Or (fileName = "pinballx.ini") Or (fileName = "touchplay.ini") Then
            rewrite = True
        End If

        For lineIndex = 0 To StringHelper.HighestIndex(Lines)
            If (Lines(lineIndex).IndexOf("=") > 0) Then
                If Not section.Equals("") Then
                    Try
                        ValueCache.Add(section & Mid(Lines(lineIndex), 1, InStr(Lines(lineIndex), "=") - 1).Trim().ToLower(), Mid(Lines(lineIndex), (InStr(Lines(lineIndex), "=") + 1)))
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
                            ' seenSections.Add throws on a header already met, and the empty Catch
                            ' then skips the reassignment of section.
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
        ' ToArray(GetType(String)) copies Sections into a String array; call this after any change
        ' to Sections so that SectionKeys stays aligned with SectionOffsets.
        SectionKeys = Sections.ToArray(GetType(String))
    End Sub

    Public Function SetLong(ByVal section As String, ByVal key As String, ByVal value As Long) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function

    ''' <summary>
    ''' A Nothing array is stored as an empty value, written as "key=", through SetString.
    ''' </summary>
    Public Function SetBytes(ByVal section As String, ByVal key As String, ByVal value() As Byte) As Boolean
        If (value Is Nothing) Then Return Me.SetString(section, key, Nothing)
        Return Me.SetBytes(section, key, value, 0, value.Length())
    End Function

    ''' <summary>
    ''' The bytes from offset for length are stored as Base64 text; Convert.ToBase64String throws
    ''' when that range falls outside the array.
    ''' </summary>
    Public Function SetBytes(ByVal section As String, ByVal key As String, ByVal value() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        If (value Is Nothing) Then Return Me.SetString(section, key, Nothing)
        Return Me.SetString(section, key, Convert.ToBase64String(value, offset, length))
    End Function

    Public Function SetBool(ByVal section As String, ByVal key As String, ByVal value As Boolean) As Boolean
        Return Me.SetString(section, key, value.ToString())
    End Function
End Class
