''' <summary>
''' Key codes as stored in the settings.
''' </summary>
Public NotInheritable Class AppState
    ''' <summary>A stored key code is the Keys value itself.</summary>
    Public Shared Function bdq(ByVal code As Integer) As Integer
        Return code
    End Function
End Class
