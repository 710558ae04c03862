''' <summary>
''' Short names for the Visual Basic string functions that the program calls.
''' </summary>
Public NotInheritable Class StringHelper
    Public Const aut As String = vbCrLf
    Public Const auv As String = vbTab

    Public Shared Function t(ByVal code As Integer) As String
        Return Chr(code)
    End Function

    Public Shared Function ac(ByVal text As String, ByVal find As String) As Integer
        Return InStr(text, find)
    End Function

    Public Shared Function af(ByVal text As String, ByVal find As String) As Integer
        Return InStr(text, find)
    End Function

    Public Shared Function ad(ByVal text As String) As Integer
        Return Len(text)
    End Function

    Public Shared Function ae(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function

    Public Shared Function al(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function

    Public Shared Function ak(ByVal text As String, ByVal start As Integer) As String
        Return Mid(text, start)
    End Function

    Public Shared Function aj(ByVal text As String, ByVal length As Integer) As String
        Return Left(text, length)
    End Function

    Public Shared Function an(ByVal text As String, ByVal length As Integer) As String
        Return Right(text, length)
    End Function

    Public Shared Function ah(ByVal text As String) As String
        Return LCase(text)
    End Function

    Public Shared Function aq(ByVal text As String) As String
        Return Trim(text)
    End Function

    Public Shared Function am(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        Return Replace(text, find, replacement)
    End Function

    Public Shared Function ao(ByVal text As String, ByVal delimiter As String) As String()
        Return Split(text, delimiter)
    End Function

    Public Shared Function ag(ByVal text As String, ByVal delimiter As String) As String()
        Return Split(text, delimiter)
    End Function

    Public Shared Function ap(ByVal text As String) As Boolean
        Return IsNumeric(text)
    End Function

    Public Shared Function ax(ByVal items As Array) As Integer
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
    Public Shared Function CheckString(ByVal argument As String) As String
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
    Public Shared Function g(ByVal alpha As Integer) As Byte
        Return CByte(alpha)
    End Function

    Public Shared Function i(ByVal alpha As Double) As Byte
        Return CByte(alpha)
    End Function

    ''' <summary>DateAdd with the interval given as its DateInterval number: 9 seconds, 2 months, 4 days, 7 hours.</summary>
    Public Shared Function ba(ByVal interval As Integer, ByVal number As Double, ByVal dateValue As Date) As Date
        Return DateAdd(CType(interval, DateInterval), number, dateValue)
    End Function

    Public Shared Function az(ByVal value As Object) As Boolean
        Return CBool(value)
    End Function

    ''' <summary>A font or family name in the form that names are compared in.</summary>
    Public Shared Function bbx(ByVal name As String) As String
        Return LCase(name)
    End Function

    Public Shared Function b(ByVal name As String) As String
        Return Trim(name)
    End Function
End Class
