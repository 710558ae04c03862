''' <summary>
''' Visual Basic string comparison: 0 when equal, Nothing counts as "".
''' </summary>
Public NotInheritable Class TextCompare
    Public Shared Function Compare(ByVal left As String, ByVal right As String, ByVal textCompare As Boolean) As Integer
        Return CompilerServices.Operators.CompareString(left, right, textCompare)
    End Function
End Class
