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

    Public Shared Function RightPart(ByVal text As String, ByVal length As Integer) As String
        Return Right(text, length)
    End Function

    Public Shared Function InStrPos(ByVal text As String, ByVal find As String) As Integer
        Return InStr(text, find)
    End Function

    Public Shared Function MidPart(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function

    Public Shared Function LengthOf(ByVal text As String) As Integer
        Return Len(text)
    End Function

    Public Shared Function SplitAt(ByVal text As String, ByVal delimiter As String) As String()
        Return Split(text, delimiter)
    End Function

    Public Shared Function TrimPart(ByVal text As String) As String
        Return Trim(text)
    End Function

    Public Shared Function StringBeginsWith(ByVal text As String, ByVal prefix As String) As Boolean
        Return text IsNot Nothing AndAlso text.StartsWith(prefix)
    End Function

    Public Shared Function IsNumber(ByVal value As Object) As Boolean
        Return IsNumeric(value)
    End Function

    Public Shared Function CurrentTime() As Date
        Return Now
    End Function

    Public Shared Function DateAddValue(ByVal interval As DateInterval, ByVal number As Double, ByVal dateValue As Date) As Date
        Return DateAdd(interval, number, dateValue)
    End Function

    Public Shared Function DateDiffValue(ByVal interval As DateInterval, ByVal date1 As Date, ByVal date2 As Date, ByVal dayOfWeek As FirstDayOfWeek, ByVal weekOfYear As FirstWeekOfYear) As Long
        Return DateDiff(interval, date1, date2, dayOfWeek, weekOfYear)
    End Function
End Class
