Partial Public Class MainForm
    ''' <summary>
    ''' Held controller input repeats after agv milliseconds, at most once every agw milliseconds.
    ''' </summary>
    Friend agv As Integer
    Friend agw As Integer

    ''' <summary>
    ''' Shared, so that it also serves before any window exists.
    ''' </summary>
    Public Shared Function ed(ByVal path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    Public Shared Function ec(ByVal path As String) As IO.StreamReader
        Return IO.File.OpenText(path)
    End Function

    Friend Sub hk()
        Application.DoEvents()
    End Sub
End Class
