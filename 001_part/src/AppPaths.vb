''' <summary>
''' Program-wide switches.
''' </summary>
Public NotInheritable Class AppPaths
    ''' <summary>Controller input is ignored while arh is set and ark is not.</summary>
    Public Shared arh As Boolean
    Public Shared ark As Boolean
    ''' <summary>Held controller input waits the full repeat delay before every repeat.</summary>
    Public Shared aqz As Boolean
End Class
