''' <summary>
''' Locked pixel memory of a layer, as AnimatedLayer.LockBuffer hands it out: the address of the
''' first row and the number of bytes up to the end of the last one (pitch times height). It is
''' valid until the layer's UnlockBuffer.
''' </summary>
Public Structure FrameBuffer
    Public Pointer As IntPtr
    Public Length As Long

    Public Sub New(ByVal pointer As IntPtr, ByVal length As Long)
        Me.Pointer = pointer
        Me.Length = length
    End Sub
End Structure
