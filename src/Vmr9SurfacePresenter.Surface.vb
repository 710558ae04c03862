Partial Public Class Vmr9SurfacePresenter
  ''' <summary>
  ''' Sizes reported by the VMR9 in InitializeDevice: the surface, the video, its native size and its
  ''' aspect ratio.
  ''' </summary>
  Private m_SourceVideoSize As System.Drawing.Size
  Private m_VideoSize As System.Drawing.Size
  Private m_VideoSizeNative As System.Drawing.Size
  Private m_VideoArRatio As System.Drawing.Size

  ''' <summary>
  ''' Hands the VMR9 the surface it renders the next frame into, and marks that slot allocated.
  ''' </summary>
  Public Function GetSurface(ByVal dwUserID As IntPtr, ByVal SurfaceIndex As Integer, ByVal SurfaceFlags As Integer, ByRef lplpSurface As IntPtr) As Integer Implements DirectShowLib.IVMRSurfaceAllocator9.GetSurface
    SyncLock m_SyncRoot
      If SurfaceIndex < 0 Or SurfaceIndex > UBound(m_SurfaceIntPtrs) Or Not IsReady Then
        lplpSurface = IntPtr.Zero
        Return E_FAIL
      End If
      lplpSurface = m_SurfaceIntPtrs(SurfaceIndex)
      m_SurfaceAllocated(SurfaceIndex) = True
      IsRenderTargetSet = True
      Return 0
    End SyncLock
  End Function
End Class
