''' <summary>
''' The main settings file, Config\ under the program folder, loaded when the main window is
''' built. It is an IniFile; the members here are the other names the code reads and writes it by.
''' </summary>
Public Class ConfigStore
    Inherits IniFile

    Public Sub New()
        MyBase.New(AppPaths.BasePath & "\Config\PinballX.ini")
    End Sub

    ''' <summary>A key of a system's section, such as its tablepath; "" when it is missing.</summary>
    Public Function GetSystemValue(ByVal section As String, ByVal key As String) As String
        Return ReadString(section, key, "")
    End Function
End Class
