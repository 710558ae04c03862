' Hides and shows the Windows taskbar by finding the top-level window of class Shell_TrayWnd and
' calling ShowWindow on it with command 0 to hide or 1 to show. No handle is cached, so each call
' looks the window up again.
Imports System.Runtime.InteropServices

Public Class ShellInterop

  Public Class TaskbarControl

    <DllImport("user32.dll", EntryPoint:="FindWindow")>
    Private Shared Function FindWindow(ByVal className As String, ByVal windowName As String) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow")>
    Private Shared Function ShowWindow(ByVal windowHandle As Integer, ByVal command As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="FindWindowEx")>
    Public Shared Function FindWindowEx(ByVal parentHandle As Integer, ByVal childAfter As Integer, ByVal className As String, ByVal windowName As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
    Private Shared Function GetDesktopWindow() As Integer
    End Function

    Protected Shared ReadOnly Property TrayWindowHandle() As Integer
      Get
        ' An empty window-name string is passed as is; the result is 0 when no window matches.
        Return FindWindow("Shell_TrayWnd", "")
      End Get
    End Property

    Protected Shared ReadOnly Property TrayButtonHandle() As Integer
      Get
        Dim desktopHandle As Integer = GetDesktopWindow()
        ' Searches the desktop's children from the first one (childAfter 0) for class "button";
        ' passing 0 as the window name matches any title.
        Dim buttonHandle As Integer = FindWindowEx(desktopHandle, 0, "button", 0)
        Return buttonHandle
      End Get
    End Property

    ''' <summary>
    ''' The private constructor keeps callers on the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub ShowTaskbar()
      ' Command 1 shows the window in its normal state; HideTaskbar passes 0 to hide it.
      ShowWindow(TrayWindowHandle, 1)
    End Sub

    Public Shared Sub HideTaskbar()
      ShowWindow(TrayWindowHandle, 0)
    End Sub

  End Class

End Class
