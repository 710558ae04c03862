''' <summary>
''' One request waiting in MainForm.CommandQueue: a record (EnqueueRecord), a flag (EnqueueFlag) or
''' a clear (EnqueueClear). A Structure, so the fields a request does not set keep their defaults.
''' </summary>
Public Structure PendingCommand
    Public Text As String
    ''' <summary>Position of the matching game in MasterGameList, or -1.</summary>
    Public Index As Integer
    Public Size As Long
    Public Stamp As Date
    Public SortValue As Long
    Public Found As Boolean
    Public IsFlag As Boolean
    Public IsClear As Boolean
End Structure
