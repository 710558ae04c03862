''' <summary>
''' Short names for the Visual Basic string functions that the program calls.
''' </summary>
Public NotInheritable Class StringHelper
    Public Const LineEnding As String = vbCrLf
    Public Const TabCharacter As String = vbTab

    Public Shared Function CharacterString(ByVal code As Integer) As String
        Return Chr(code)
    End Function

    Public Shared Function FindPosition(ByVal text As String, ByVal find As String) As Integer
        Return InStr(text, find)
    End Function

    Public Shared Function LengthOf(ByVal text As String) As Integer
        Return Len(text)
    End Function

    Public Shared Function PartOfText(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function

    Public Shared Function TextFrom(ByVal text As String, ByVal start As Integer) As String
        Return Mid(text, start)
    End Function

    Public Shared Function FirstCharacters(ByVal text As String, ByVal length As Integer) As String
        Return Left(text, length)
    End Function

    Public Shared Function LastCharacters(ByVal text As String, ByVal length As Integer) As String
        Return Right(text, length)
    End Function

    Public Shared Function InLowerCase(ByVal text As String) As String
        Return LCase(text)
    End Function

    Public Shared Function TrimmedText(ByVal text As String) As String
        Return Trim(text)
    End Function

    Public Shared Function ReplaceAll(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        Return Replace(text, find, replacement)
    End Function

    Public Shared Function SplitAt(ByVal text As String, ByVal delimiter As String) As String()
        Return Split(text, delimiter)
    End Function

    Public Shared Function IsNumericText(ByVal text As String) As Boolean
        Return IsNumeric(text)
    End Function

    Public Shared Function HighestIndex(ByVal items As Array) As Integer
        Return UBound(items)
    End Function

    Public Const LineBreak As String = vbCrLf
    ''' <summary>Stripped, together with spaces, from a database line before its tag is searched.</summary>
    Public Const Separator As String = vbTab

    Public Shared Function CharText(ByVal code As Integer) As Char
        Return Chr(code)
    End Function

    Public Shared Function CharToText(ByVal character As Char) As String
        Return CStr(character)
    End Function

    Public Shared Function TextToChar(ByVal text As String) As Char
        Return CChar(text)
    End Function

    Public Shared Function FindText(ByVal text As String, ByVal find As String) As Integer
        Return InStr(text, find)
    End Function

    Public Shared Function TextLength(ByVal text As String) As Integer
        Return Len(text)
    End Function

    Public Shared Function MidText(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function

    Public Shared Function RightText(ByVal text As String, ByVal length As Integer) As String
        Return Right(text, length)
    End Function

    Public Shared Function LowerText(ByVal text As String) As String
        Return LCase(text)
    End Function

    Public Shared Function TrimText(ByVal text As String) As String
        Return Trim(text)
    End Function

    Public Shared Function ReplaceText(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        Return Replace(text, find, replacement)
    End Function

    Public Shared Function SplitText(ByVal text As String, ByVal delimiter As String) As String()
        Return Split(text, delimiter)
    End Function

    Public Shared Function UpperBound(ByVal items As Array) As Integer
        Return UBound(items)
    End Function

    ''' <summary>A command-line argument without surrounding spaces; Nothing gives "".</summary>
    Public Shared Function TrimmedArgument(ByVal argument As String) As String
        Return Trim(argument)
    End Function

    ''' <summary>One filter term matched with the Like operator, so "*" matches any text.</summary>
    Public Shared Function MatchesTerm(ByVal text As String, ByVal term As String) As Boolean
        Return text Like term
    End Function

    ''' <summary>A Visual Basic number text such as "&amp;H33"; bad text throws.</summary>
    Public Shared Function ToByte(ByVal text As String) As Byte
        Return CByte(text)
    End Function

    Public Shared Function RandomValue() As Single
        Return Rnd()
    End Function

    ''' <summary>A 0 to 255 alpha as the layers take it.</summary>
    Public Shared Function AlphaFromInteger(ByVal alpha As Integer) As Byte
        Return CByte(alpha)
    End Function

    Public Shared Function AlphaFromDouble(ByVal alpha As Double) As Byte
        Return CByte(alpha)
    End Function

    ''' <summary>DateAdd with the interval given as its DateInterval number: 9 seconds, 2 months, 4 days, 7 hours.</summary>
    Public Shared Function AddToDate(ByVal interval As Integer, ByVal number As Double, ByVal dateValue As Date) As Date
        Return DateAdd(CType(interval, DateInterval), number, dateValue)
    End Function

    Public Shared Function AsBoolean(ByVal value As Object) As Boolean
        Return CBool(value)
    End Function

    ''' <summary>A font or family name in the form that names are compared in.</summary>
    Public Shared Function FontNameKey(ByVal name As String) As String
        Return LCase(name)
    End Function

    Public Shared Function TrimmedName(ByVal name As String) As String
        Return Trim(name)
    End Function
End Class
