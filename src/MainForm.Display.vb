' Collects small display helpers for the form: releasing the instruction textures, redrawing the
' frame through UpdateDisplayFrame with fixed or caller-chosen flags, and listing a folder's files
' with Directory.GetFiles.
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Direct3D Video File Functions"

    ''' <summary>
    ''' Both textures are released only when InstructionCard exists; InstructionShade alone is left as is.
    ''' </summary>
    Public Sub ReleaseImages()
        If Not InstructionCard Is Nothing Then
            DisposeAndClear(InstructionCard)
            DisposeAndClear(InstructionShade)
        End If
    End Sub

#End Region

#Region "Display Functions"

    ''' <summary>
    ''' Passes False for the looping, centering and opacity flags, so only forceDraw varies.
    ''' </summary>
    Private Sub DrawPlainFrame(forceDraw As Boolean)
        UpdateDisplayFrame(False, False, False, forceDraw)
    End Sub

    ''' <summary>
    ''' Same as the other overload but never forces the redraw.
    ''' </summary>
    Private Sub DrawPlainFrame()
        UpdateDisplayFrame(False, False, False, False)
    End Sub

    Private Sub ApplyDisplayOptions(videoLoops As Boolean, drawCentered As Boolean, fullOpacity As Boolean, forceDraw As Boolean)
        UpdateDisplayFrame(videoLoops, drawCentered, fullOpacity, forceDraw)
    End Sub

    ''' <summary>
    ''' Directory.GetFiles accepts the * and ? wildcards in pattern and throws if the folder does
    ''' not exist.
    ''' </summary>
    Private Function GetFilesMatching(folder As String, pattern As String) As String()
        Return Directory.GetFiles(folder, pattern)
    End Function

    Private Function GetAllFiles(folder As String) As String()
        Return Directory.GetFiles(folder)
    End Function

#End Region

End Class
