''' <summary>
''' Holds one set of render toggles, a line spacing value and a content size, read and written by
''' the rest of the program through public fields and one pair of accessors. The constructor runs
''' ResetDefaults, so a new instance starts with sizes and spacing at zero and its flags False.
''' </summary>
Public NotInheritable Class RenderState

    Public _autoEnabled As Boolean
    ''' <summary>
    ''' Toggles is a structure, so copying _flags into a variable copies its values; set its members
    ''' through this field for the change to stay on the instance.
    ''' </summary>
    Public _flags As Toggles = New Toggles()
    Public _clipEnabled As Boolean
    Public _wrapEnabled As Boolean
    Public _shadowEnabled As Boolean
    Public _outlineEnabled As Boolean
    Public _italicEnabled As Boolean
    Private _contentWidth As Integer
    Private _contentHeight As Integer
    Public _underlineEnabled As Boolean
    Public _strikeEnabled As Boolean
    Public _kerningEnabled As Boolean
    Public _visibleEnabled As Boolean
    Public _lineSpacing As Integer
    Public _isLocked As Boolean

    Public Sub New()
        ResetDefaults()
    End Sub

    Public Function GetContentWidth() As Integer
        Return _contentWidth
    End Function

    Public Sub SetContentWidth(value As Integer)
        _contentWidth = value
    End Sub

    Public Function GetContentHeight() As Integer
        Return _contentHeight
    End Function

    Public Sub SetContentHeight(value As Integer)
        _contentHeight = value
    End Sub

    ''' <summary>
    ''' _autoEnabled and _visibleEnabled are not reset here, so calling this on a used instance
    ''' leaves them as they were.
    ''' </summary>
    Public Sub ResetDefaults()
        _clipEnabled = False
        _wrapEnabled = False
        _underlineEnabled = False
        _contentWidth = 0
        _contentHeight = 0
        _lineSpacing = 0
        _isLocked = False
        _italicEnabled = False
        _shadowEnabled = False
        _outlineEnabled = False
        _flags._secondary = False
        _flags._tertiary = False
        _flags._quaternary = False
        _flags._primary = False
        _strikeEnabled = False
        _kerningEnabled = False
    End Sub

    Public Structure Toggles
        Public _primary As Boolean
        Public _secondary As Boolean
        Public _tertiary As Boolean
        Public _quaternary As Boolean
    End Structure

End Class
