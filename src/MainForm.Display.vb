Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Direct3D Video File Functions"

    ''' <summary>
    ''' Both textures are released only when pGameVideo exists; pStillImage alone is left as is.
    ''' </summary>
    Public Sub ReleaseImages()
        If Not pGameVideo Is Nothing Then
            DisposeAndClear(pGameVideo)
            DisposeAndClear(pStillImage)
        End If
    End Sub

#End Region

#Region "Display Functions"

    Private Sub SetFullScreenMode(fullScreen As Boolean)
        UpdateDisplayFrame(False, False, False, fullScreen)
    End Sub

    Private Sub ResetDisplay()
        ' All seven flags are False.
        UpdateDisplayFrame(False, False, False, False)
    End Sub

    Private Sub ApplyDisplayOptions(firstOption As Boolean, secondOption As Boolean, thirdOption As Boolean, fullScreen As Boolean)
        UpdateDisplayFrame(firstOption, secondOption, thirdOption, fullScreen)
    End Sub

    ''' <summary>
    ''' Lists only the folder's top level. Directory.GetFiles throws if the folder does not exist.
    ''' </summary>
    Private Function GetFilesMatching(folder As String, pattern As String) As String()
        Return Directory.GetFiles(folder, pattern)
    End Function

    Private Function GetAllFiles(folder As String) As String()
        Return Directory.GetFiles(folder)
    End Function

#End Region

End Class
