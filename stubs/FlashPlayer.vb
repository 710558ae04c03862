' Stand-in for the Flash movie player (Headsoft.SWF), a renderer: only the members the program
' calls. There is no Flash here, so loading a movie fails with NotSupportedException and nothing
' is drawn; the program's own error handling takes over.
Namespace Headsoft

    Public Class SWF
        Public Enum SizeOption
            GrowAndShrink
        End Enum

        Private Initialized As Boolean

        Public ReadOnly Property SwfWidth As Integer
        Public ReadOnly Property SwfHeight As Integer

        Public Sub Initialize()
            Initialized = True
        End Sub

        Public Sub ReleaseInterfaces()
            Initialized = False
        End Sub

        Public Sub LoadMovie(ByVal path As String, ByVal width As Integer, ByVal height As Integer, ByVal size As SizeOption)
            If Not Initialized Then Throw New InvalidOperationException("The player is not initialized.")
            Throw New NotSupportedException("No Flash player here: " & path)
        End Sub

        Public Sub Play()
        End Sub

        Public Sub CreateBuffer()
        End Sub

        Public Sub Update()
        End Sub

        Public Sub [Stop]()
        End Sub

        Public Sub GetHBITMAP(ByRef bitmap As IntPtr)
            Throw New NotSupportedException("No Flash player here.")
        End Sub
    End Class

End Namespace
