''' <summary>
''' Short names for the Visual Basic string functions that the program calls.
''' </summary>
Public NotInheritable Class StringHelper
    Public Const LineEnding As String = vbCrLf

    Public Shared Function InLowerCase(ByVal text As String) As String
        Return LCase(text)
    End Function

    Public Shared Function TrimmedText(ByVal text As String) As String
        Return Trim(text)
    End Function

    Public Shared Function ReplaceAll(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        Return Replace(text, find, replacement)
    End Function

    Public Shared Function HighestIndex(ByVal items As Array) As Integer
        Return UBound(items)
    End Function

    ''' <summary>One filter term matched with the Like operator, so "*" matches any text.</summary>
    Public Shared Function MatchesTerm(ByVal text As String, ByVal term As String) As Boolean
        Return text Like term
    End Function

    ''' <summary>A Visual Basic number text such as "&amp;H33"; bad text throws.</summary>
    Public Shared Function ToByte(ByVal text As String) As Byte
        Return CByte(text)
    End Function

    ''' <summary>A 0 to 255 alpha as the layers take it.</summary>
    Public Shared Function AlphaFromInteger(ByVal alpha As Integer) As Byte
        Return CByte(alpha)
    End Function

    Public Shared Function AlphaFromDouble(ByVal alpha As Double) As Byte
        Return CByte(alpha)
    End Function

    ''' <summary>A font or family name in the form that names are compared in.</summary>
    Public Shared Function FontNameKey(ByVal name As String) As String
        Return LCase(name)
    End Function
End Class
