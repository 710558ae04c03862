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

    ''' <summary>A font or family name in the form that names are compared in.</summary>
    Public Shared Function bbx(ByVal name As String) As String
        Return LCase(name)
    End Function

    Public Shared Function b(ByVal name As String) As String
        Return Trim(name)
    End Function
End Class
