''' <summary>
''' The video mode switches shared by every video controller, and the main window they report to.
''' They are the same state as AppConstants' (at, ar, [as], av and MainForm) under the names the
''' video controller uses.
''' </summary>
Public NotInheritable Class Globals
    Private Sub New()
    End Sub

    ''' <summary>Play through Media Foundation (AppConstants.at).</summary>
    Public Shared Property UseMediaFoundation As Boolean
        Get
            Return AppConstants.at
        End Get
        Set(ByVal value As Boolean)
            AppConstants.at = value
        End Set
    End Property

    ''' <summary>Play through the sample grabber (AppConstants.ar).</summary>
    Public Shared Property UseSampleGrabber As Boolean
        Get
            Return AppConstants.ar
        End Get
        Set(ByVal value As Boolean)
            AppConstants.ar = value
        End Set
    End Property

    ''' <summary>Always use the sample grabber, whatever the device offers (AppConstants.as).</summary>
    Public Shared ReadOnly Property ForceSampleGrabber As Boolean
        Get
            Return AppConstants.[as]
        End Get
    End Property

    ''' <summary>Set once the chosen playback mode has been logged (AppConstants.av).</summary>
    Public Shared Property PlaybackModeLogged As Boolean
        Get
            Return AppConstants.av
        End Get
        Set(ByVal value As Boolean)
            AppConstants.av = value
        End Set
    End Property

    ''' <summary>The running main window (AppConstants.MainForm).</summary>
    Public Shared ReadOnly Property Frontend As MainForm
        Get
            Return AppConstants.MainForm
        End Get
    End Property
End Class
