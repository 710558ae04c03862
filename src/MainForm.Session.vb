' Shuffles folder-name arrays in place, moves a progress value to where the last message matches a
' game-list entry, releases animated layers, and closes the form during session initialization
' when a start, wheel or exit flag is set. Initialization logs any failure and rethrows it.
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Randomizes the order of the Folders
    ''' </summary>
    Function ShuffleStrings(folderNames As String()) As String()
        ' Empty arrays (UBound -1) and one-element arrays come back unchanged.
        If UBound(folderNames) <= 0 Then Return folderNames

        For i As Integer = 0 To UBound(folderNames) Step +1
            Dim swapIndex As Integer
            ' Rnd() is below 1, so with UBound 3 the product stays under 3.49 and rounds to an
            ' index from 0 to 3.
            swapIndex = Convert.ToInt32(Math.Round(Rnd() * (UBound(folderNames) + 0.49), 0))
            Dim swapValue = folderNames(swapIndex)
            folderNames(swapIndex) = folderNames(i)
            folderNames(i) = swapValue


        Next i
        Return folderNames
    End Function

    Private Sub FindMatchPosition()
        Dim load_string As String = ListEntryKey.FromText(LastMessage)
        Dim newindex As Integer
        ' An empty key leaves ProgressValue unchanged.
        If load_string = "" Then Return
        Dim count As Integer = -1
        ' The first scanned entry gives count 0.
        For i As Integer = ListPosition + 5 To GameList.Count - 1 Step 1
            count += 1
            Dim entryKey As String = GameList(i).Description & GameList(i).TableName & GameList(i).SystemSection
            If ListEntryKey.FromText(entryKey) = load_string Then
                ' The offset counts from five entries past ListPosition; with ProgressStep 10, a match
                ' at the third scanned entry gives 20.
                newindex = ProgressStep * count
                ProgressValue = newindex
                Return
            End If
        Next
    End Sub

    Private Sub DisposeAndClear(ByRef layerToRelease As AnimatedLayer)
        If layerToRelease Is Nothing Then Return
        ' ByRef lets this clear the caller's variable even when Release throws.
        Try
            layerToRelease.Release()
            layerToRelease = Nothing
        Catch
            layerToRelease = Nothing
        End Try
        Return
    End Sub

    Private Function IsCreated() As Boolean
        Return MyBase.Created
    End Function

    Private Function CloseForm() As Boolean
        MyBase.Close()
        ' The result is False whether or not the close succeeds.
        Return False
    End Function

    Public Sub InitializeSession(ByVal vk1 As Integer, ByVal vk2 As Integer)
        Try
            RemoveExit()
            CATVIEW = False
            Restore_MsgAlert()
            ' Startlist_Alert is set before closing, and a failed close is swallowed so it never
            ' reaches the outer handler.
            If Start_Game = True OrElse Wheel_Game = True OrElse Exit_Game = True Then
                Startlist_Alert = True
                Try
                    CloseForm()
                Catch

                End Try

            End If
        Catch ex As Exception
            ' The message and stack trace are logged before the exception goes back to the caller.
            LogMessage(ex.Message)
            LogMessage(ex.StackTrace)
            Throw ex
        End Try
    End Sub

End Class
