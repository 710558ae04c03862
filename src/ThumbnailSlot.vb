''' <summary>
''' One of the three display slots, paired by index with MainForm.DisplayResources and DisplaySizes:
''' the media file the slot shows.
''' </summary>
Public Structure ThumbnailSlot
    Public Path As String
End Structure
