''' <summary>
''' The running main window and the path conventions of the program.
''' </summary>
Public NotInheritable Class AppConstants
    Public Shared MainForm As MainForm
    ''' <summary>The directory separator that replaces "\" in the paths the program builds.</summary>
    Public Shared ReadOnly an As String = IO.Path.DirectorySeparatorChar

    Public Shared Function b(ByVal path As String) As String
        Return path
    End Function
End Class
