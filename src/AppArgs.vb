''' <summary>
''' The display layout the drawing and media code follows. At the start Rotation is read from the
''' settings and the screen size from the window; nothing sets the cabinet and vertical flags.
''' </summary>
Public NotInheritable Class AppArgs
    ''' <summary>The screen rotation in degrees: 0, 90 or 270.</summary>
    Public Shared Rotation As Integer
    ''' <summary>Cabinet layout; with IsVertical or a rotation the screen is not a plain horizontal one.</summary>
    Public Shared IsCabinet As Boolean
    Public Shared IsVertical As Boolean
    Public Shared RotateLeft As Boolean
    Public Shared RotateRight As Boolean
    ''' <summary>The output resolution.</summary>
    Public Shared ScreenWidth As Integer
    Public Shared ScreenHeight As Integer
    ''' <summary>The two values given to MainForm's second constructor.</summary>
    Public Shared DrawingWidth As Integer
    Public Shared DrawingHeight As Integer
End Class

''' <summary>
''' The display layout under the names LoadGameList and the game image code use. The names it shares with AppArgs read the same
''' values; Windowed and the render and display widths are its own.
''' </summary>
Public NotInheritable Class DisplayConfig
    ''' <summary>The main window runs in a window rather than full screen.</summary>
    Public Shared Windowed As Boolean
    ''' <summary>The size of the render target.</summary>
    Public Shared RENDERWIDTH As Integer
    Public Shared RENDERHEIGHT As Integer
    ''' <summary>The width of the display (AppArgs.DrawingWidth); the information text is scaled by it against 1920.</summary>
    Public Shared ReadOnly Property DisplayWidth As Integer
        Get
            Return AppArgs.DrawingWidth
        End Get
    End Property

    Public Shared ReadOnly Property ScreenWidth As Integer
        Get
            Return AppArgs.ScreenWidth
        End Get
    End Property

    Public Shared ReadOnly Property ScreenHeight As Integer
        Get
            Return AppArgs.ScreenHeight
        End Get
    End Property

    Public Shared ReadOnly Property ScreenRotate As Integer
        Get
            Return AppArgs.Rotation
        End Get
    End Property

    Public Shared ReadOnly Property FirstDisplayOrientation As Integer
        Get
            Return AppArgs.Rotation
        End Get
    End Property

    Public Shared ReadOnly Property ListOrientation As Boolean
        Get
            Return AppArgs.IsCabinet
        End Get
    End Property

    Public Shared ReadOnly Property ShowMediaOnDesktopWhenVerticalAndHorizontal As Boolean
        Get
            Return AppArgs.IsVertical
        End Get
    End Property

    Public Shared ReadOnly Property DesktopMode As Boolean
        Get
            Return AppArgs.RotateLeft
        End Get
    End Property

    Public Shared ReadOnly Property ForceDesktop As Boolean
        Get
            Return AppArgs.RotateRight
        End Get
    End Property
End Class
