''' <summary>
''' More short names for the Visual Basic string and date functions, as the list loader LoadGameList,
''' the game image code and the window code call them.
''' </summary>
Public NotInheritable Class StringHelper2
    ''' <summary>UBound; an array that was never made counts as empty (-1).</summary>
    Public Shared Function BackwardsCompatibleArrayBound(ByVal items As Array) As Integer
        If items Is Nothing Then
            Return -1
        End If
        Return UBound(items)
    End Function

    Public Shared Function ToLowerCase(ByVal text As String) As String
        Return LCase(text)
    End Function

    Public Shared Function StringBeginsWith(ByVal text As String, ByVal prefix As String) As Boolean
        Return text IsNot Nothing AndAlso text.StartsWith(prefix)
    End Function
End Class
