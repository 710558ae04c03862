''' <summary>
''' One item of the popup menu that DrawMenuItems draws: a is the caption drawn centred, d the
''' optional text drawn at the left. A Structure, so an unfilled slot reads as empty text.
''' </summary>
Public Structure ShortcutSlot
    Public CaptionText As String
    Public SideText As String
End Structure
