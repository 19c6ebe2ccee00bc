Partial Public Class SnesMemory

    ' -----------------------------------------------------------------------
    ' Attach by process id
    ' -----------------------------------------------------------------------
    Public Function AttachById(pid As Integer) As Boolean
        ' A handle held from an earlier attach is closed first.
        If m_hProcess <> IntPtr.Zero Then
            CloseHandle(m_hProcess)
            m_hProcess = IntPtr.Zero
        End If

        ' Full access is asked for first, and read/write access alone when that is refused.
        m_hProcess = OpenProcess(PROCESS_ALL_ACCESS, False, pid)
        If m_hProcess = IntPtr.Zero Then m_hProcess = OpenProcess(PROCESS_VM_READ_WRITE, False, pid)
        If m_hProcess = IntPtr.Zero Then Return False

        targetProcess = Process.GetProcessById(pid)
        Return True
    End Function

    ' -----------------------------------------------------------------------
    ' Attach state
    ' -----------------------------------------------------------------------
    Public ReadOnly Property IsAttached As Boolean
        Get
            Return m_hProcess <> IntPtr.Zero
        End Get
    End Property

End Class
