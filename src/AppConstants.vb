''' <summary>
''' The running main window, the video playback switches and the path conventions of the program.
''' </summary>
Public NotInheritable Class AppConstants
    Public Shared MainForm As MainForm
    ''' <summary>The directory separator that replaces "\" in the paths the program builds.</summary>
    Public Shared ReadOnly PathSeparator As String = IO.Path.DirectorySeparatorChar

    ''' <summary>Videos play through Media Foundation; cleared where Windows is too old for it.</summary>
    Public Shared MediaFoundationPlayback As Boolean
    ''' <summary>Videos play through the sample grabber (CapturePlayer).</summary>
    Public Shared SampleGrabberPlayback As Boolean
    ''' <summary>The sample grabber is used whatever MediaFoundationPlayback says.</summary>
    Public Shared SampleGrabberForced As Boolean
    ''' <summary>Set once the playback mode has been written to the log.</summary>
    Public Shared PlaybackModeWasLogged As Boolean
End Class
