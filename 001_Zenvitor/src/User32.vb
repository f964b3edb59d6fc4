' Declares the Win32 calls used to measure screen DPI. GetDC and ReleaseDC bracket use of the
' desktop device context, GetDeviceCaps reads pixels per logical inch from it, and
' SetProcessDPIAware must come before that read.
Imports System.Runtime.InteropServices

Public Class User32
    <DllImport("user32.dll")>
    Public Shared Function ReleaseDC(ByVal hWnd As System.IntPtr, ByVal hDc As System.IntPtr) As System.IntPtr
    End Function
    Public Const LOGPIXELSX = 88
    Public Const LOGPIXELSY = 90
    ''' <summary>
    ''' Exported by gdi32, not user32.
    ''' </summary>
    <DllImport("gdi32.dll", SetLastError:=True)>
    Public Shared Function GetDeviceCaps(ByVal hdc As System.IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function GetDC(ByVal ptr As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Public Shared Function SetProcessDPIAware() As Boolean
    End Function
End Class
