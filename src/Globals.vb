''' <summary>
''' The video mode switches shared by every video controller, and the main window they report to.
''' They are the same state as AppConstants' (MediaFoundationPlayback, SampleGrabberPlayback, SampleGrabberForced, PlaybackModeWasLogged and MainForm) under the names the
''' video controller uses.
''' </summary>
Public NotInheritable Class Globals
    Private Sub New()
    End Sub

    ''' <summary>Play through Media Foundation (AppConstants.MediaFoundationPlayback).</summary>
    Public Shared Property UseMediaFoundation As Boolean
        Get
            Return AppConstants.MediaFoundationPlayback
        End Get
        Set(ByVal value As Boolean)
            AppConstants.MediaFoundationPlayback = value
        End Set
    End Property

    ''' <summary>Play through the sample grabber (AppConstants.SampleGrabberPlayback).</summary>
    Public Shared Property UseSampleGrabber As Boolean
        Get
            Return AppConstants.SampleGrabberPlayback
        End Get
        Set(ByVal value As Boolean)
            AppConstants.SampleGrabberPlayback = value
        End Set
    End Property

    ''' <summary>Always use the sample grabber, whatever the device offers (AppConstants.SampleGrabberForced).</summary>
    Public Shared ReadOnly Property ForceSampleGrabber As Boolean
        Get
            Return AppConstants.SampleGrabberForced
        End Get
    End Property

    ''' <summary>Set once the chosen playback mode has been logged (AppConstants.PlaybackModeWasLogged).</summary>
    Public Shared Property PlaybackModeLogged As Boolean
        Get
            Return AppConstants.PlaybackModeWasLogged
        End Get
        Set(ByVal value As Boolean)
            AppConstants.PlaybackModeWasLogged = value
        End Set
    End Property

    ''' <summary>The running main window (AppConstants.MainForm).</summary>
    Public Shared ReadOnly Property Frontend As MainForm
        Get
            Return AppConstants.MainForm
        End Get
    End Property
End Class
