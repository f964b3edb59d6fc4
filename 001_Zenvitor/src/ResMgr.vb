''' <summary>
''' Decides once per process whether the display runs at twice the standard 96 DPI or more, and
''' picks the matching update image. Reading Scaled first marks the process DPI aware and only then
''' queries the desktop DC. That order keeps Windows from reporting a virtualized DPI to an unaware
''' process. Both steps cache their outcome in shared flags.
''' </summary>
Friend Class ResMgr

    Private Shared dpiX As Single = 96.0
    Private Shared dpiY As Single = 96.0
    Public Shared ReadOnly Property Scaled As Boolean
        Get
            SetDpiAware()
            GetSystemDpi()
            Return m_Scaled
        End Get
    End Property

    Private Shared m_Scaled As Boolean = False
    Private Shared m_dpiAware As Boolean = False
    Private Shared m_isInited As Boolean = False

    Public Shared Sub SetDpiAware()
        If Not m_dpiAware Then
            ' SetProcessDPIAware exists only from Windows major version 6 on.
            If Environment.OSVersion.Version.Major >= 6 Then
                User32.SetProcessDPIAware()
            End If
            m_dpiAware = True
        End If
    End Sub

    Public Shared Sub GetSystemDpi()
        If Not m_isInited Then
            Dim desktop As IntPtr = User32.GetDC(System.IntPtr.Zero)
            ' If GetDC fails, the 96 defaults stay, Scaled is False, and the flag still blocks a
            ' retry.
            If Not desktop = IntPtr.Zero Then
                Try
                    dpiX = User32.GetDeviceCaps(desktop, User32.LOGPIXELSX)
                    dpiY = User32.GetDeviceCaps(desktop, User32.LOGPIXELSY)
                    ' E.g. 192 DPI gives 2.0 and counts as scaled; 144 DPI gives 1.5 and does not.
                    m_Scaled = dpiX / 96.0F >= 2.0F
                Finally
                    User32.ReleaseDC(System.IntPtr.Zero, desktop)
                End Try
            End If
            m_isInited = True
        End If
    End Sub

    Public Shared ReadOnly Property ImageUpdate As Image
        Get
            If Scaled Then
                Return My.Resources.update_2x
            Else
                Return My.Resources.update
            End If
        End Get
    End Property

End Class
