''' <summary>
''' Runs the program as Main does, on a base folder the test writes (the program folder), and hands
''' the running window to a test once it is up; the window is then closed.
''' </summary>
Friend Module ProgramRun
    ''' <summary>
    ''' Every helper below resolves paths under this folder, so all tests share one tree and rely on
    ''' WriteBaseFolder to clear what the previous test left.
    ''' </summary>
    Friend ReadOnly BaseFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Friend Sub WriteBaseFolder(ByVal settings As String)
        ' Deletes these folders recursively, then recreates only LOG and Config. Databases and
        ' Media come back through WriteFile and the media helpers, which create their own
        ' directories.
        For Each folder As String In {"Config", "LOG", "Databases", "Media"}
            If Directory.Exists(Path.Combine(BaseFolder, folder)) Then Directory.Delete(Path.Combine(BaseFolder, folder), True)
        Next
        Directory.CreateDirectory(Path.Combine(BaseFolder, "LOG"))
        Directory.CreateDirectory(Path.Combine(BaseFolder, "Config"))
        ' Writes to the path ConfigStore reports, so the settings land wherever the program itself
        ' reads them. Line ends become CRLF.
        IO.File.WriteAllText(New ConfigStore().FilePath, settings.Replace(vbLf, vbCrLf))
        ' Three games, the third with Enabled False, which is why StartTests expects a count of 2.
        WriteFile("Databases/Visual Pinball/Visual Pinball.xml",
            "<menu>" & vbLf &
            "<game name=""Space Race (Acme 1980)"">" & vbLf & "<description>Space Race (Acme 1980)</description>" & vbLf & "<manufacturer>Acme</manufacturer>" & vbLf & "<year>1980</year>" & vbLf & "<enabled>True</enabled>" & vbLf & "</game>" & vbLf &
            "<game name=""Comet (Orbit 1985)"">" & vbLf & "<description>Comet (Orbit 1985)</description>" & vbLf & "<manufacturer>Orbit</manufacturer>" & vbLf & "<year>1985</year>" & vbLf & "<enabled>True</enabled>" & vbLf & "</game>" & vbLf &
            "<game name=""Old Timer (Acme 1962)"">" & vbLf & "<description>Old Timer (Acme 1962)</description>" & vbLf & "<enabled>False</enabled>" & vbLf & "</game>" & vbLf &
            "</menu>" & vbLf)
    End Sub

    Friend Sub WriteFile(ByVal relativePath As String, ByVal text As String)
        Dim file As String = Path.Combine(BaseFolder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text.Replace(vbLf, vbCrLf))
    End Sub

    ''' <summary>
    ''' Section text with LF line ends; WriteBaseFolder converts them to CRLF.
    ''' </summary>
    Friend Const VisualPinballOnly As String = "[VisualPinball]" & vbLf & "Enabled=true" & vbLf & "[FuturePinball]" & vbLf & "Enabled=false" & vbLf & "[MFME]" & vbLf & "Enabled=false" & vbLf

    ''' <summary>Starts the program; action runs on its window thread once the window is up.</summary>
    Friend Sub Run(ByVal action As Action(Of MainForm))
        ' Held in the closure because an exception inside the tick handler would otherwise surface
        ' in the program's message loop, not here.
        Dim failure As Exception = Nothing
        ' A Windows Forms timer ticks on the thread that creates it, through the message loop the
        ' MainForm constructor below runs. The 300 ms interval lets the window come up first.
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   ' Stopped first so the action runs once, even when it pumps
                                   ' messages through PumpUntil or DoEvents.
                                   timer.Stop()
                                   Try
                                       action(AppConstants.MainForm)
                                   Catch ex As Exception
                                       failure = ex
                                   End Try
                                   ' Closes whether or not the action threw, so the constructor
                                   ' below can return.
                                   AppConstants.MainForm.Close()
                               End Sub
        timer.Start()
        ' Run relies on this constructor returning only after the window has closed; the checks
        ' after it assume that.
        Dim program As New MainForm()
        timer.Dispose()
        If failure IsNot Nothing Then Throw New Exception("The test failed inside the running program.", failure)
        Assert.False(program.Visible)
    End Sub

    ''' <summary>A private field of the window.</summary>
    Friend Function GetField(ByVal form As MainForm, ByVal name As String) As Object
        ' Only non-public instance fields are found. Any other name makes GetField return Nothing,
        ' and the call then throws NullReferenceException.
        Return GetType(MainForm).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
    End Function

    Friend Sub SetField(ByVal form As MainForm, ByVal name As String, ByVal value As Object)
        GetType(MainForm).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, value)
    End Sub

    ''' <summary>Calls a private method of the window.</summary>
    Friend Function CallMethod(ByVal form As MainForm, ByVal name As String, ParamArray args As Object()) As Object
        ' The args must match the method's parameters, for example four Booleans for
        ' UpdateDisplayFrame. An exception from the method arrives wrapped in
        ' TargetInvocationException.
        Return GetType(MainForm).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, args)
    End Function

    ''' <summary>Lets the window run its messages and timers until done, or for at most the given time.</summary>
    Friend Function PumpUntil(ByVal done As Func(Of Boolean), ByVal milliseconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' The condition is tested before the clock, so one that already holds returns True at
        ' once. The timeout is only checked between pumps.
        Do Until done()
            If watch.ElapsedMilliseconds > milliseconds Then Return False
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(2)
        Loop
        Return True
    End Function

    ''' <summary>A PNG of one colour in the base folder.</summary>
    Friend Sub WriteImage(ByVal relativePath As String, ByVal color As Drawing.Color, ByVal width As Integer, ByVal height As Integer)
        Dim file As String = Path.Combine(BaseFolder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using picture As New Drawing.Bitmap(width, height)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
                g.Clear(color)
            End Using
            picture.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub
End Module
