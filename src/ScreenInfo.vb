''' <summary>
''' What the drawing code knows about the output screen: its height and rotation, and the
''' capability flags that choose how many outline copies DrawOutline and DrawShadow draw.
''' </summary>
Public Module ScreenInfo
    Public Height As Integer
    ''' <summary>Rotation of the screen in degrees (0, 90 or 270): AppArgs.Rotation.</summary>
    Public ReadOnly Property Rotation As Integer
        Get
            Return AppArgs.Rotation
        End Get
    End Property
    ''' <summary>0 for the full graphics level; higher values for weaker graphics.</summary>
    Public GpuLevel As Integer
    Public BasicRendering As Boolean
    Public FullOutline As Boolean
End Module
