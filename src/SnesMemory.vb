Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Partial Public Class SnesMemory

    ' -----------------------------------------------------------------------
    ' Win32 API calls for reading/writing external process memory
    ' -----------------------------------------------------------------------
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function OpenProcess(
        dwDesiredAccess As UInteger,
        bInheritHandle As Boolean,
        dwProcessId As Integer
    ) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(
        hObject As IntPtr
    ) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function ReadProcessMemory(
        hProcess As IntPtr,
        lpBaseAddress As IntPtr,
        lpBuffer As Byte(),
        nSize As Integer,
        ByRef lpNumberOfBytesRead As IntPtr
    ) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WriteProcessMemory(
        hProcess As IntPtr,
        lpBaseAddress As IntPtr,
        lpBuffer As Byte(),
        nSize As Integer,
        ByRef lpNumberOfBytesWritten As IntPtr
    ) As Boolean
    End Function

    ' Access constants
    Private Const PROCESS_ALL_ACCESS As UInteger = &H1F0FFF
    ''' <summary>
    ''' &amp;H30 combines the read (&amp;H10) and write (&amp;H20) process access rights.
    ''' </summary>
    Private Const PROCESS_VM_READ_WRITE As UInteger = &H30

    ' Handle to the target SNES process
    Private m_hProcess As IntPtr = IntPtr.Zero

    ' We track the System.Diagnostics.Process for reference, though not strictly needed
    Private targetProcess As Process

    ' We'll store a base address for the SNES emu's WRAM. In a real scenario,
    ' you'd figure this from the emulator memory map or do signature scanning, etc.
    Public Property WramBaseAddress As IntPtr = IntPtr.Zero

    ' -----------------------------------------------------------------------
    ' Attach methods
    ' -----------------------------------------------------------------------
    Public Function Attach(processName As String) As Boolean
        ' Strip out ".exe" if present
        Dim cleanName As String = processName.Replace(".exe", "")

        ' Get running processes
        Dim procs() As Process = Process.GetProcessesByName(cleanName)
        If procs.Length = 0 Then
            Return False
        End If

        ' Only the first process with that name is used when several are running, and
        ' GetProcessesByName returns them in no set order.
        Return AttachById(procs(0).Id)
    End Function

    ' -----------------------------------------------------------------------
    ' Reading from SNES WRAM
    ' -----------------------------------------------------------------------
    Public Function ReadWRAM(snesOffset As Integer, size As Integer) As Byte()
        If Not IsAttached Then Return Nothing
        ' A size of zero or less would give an empty or invalid buffer, so it is rejected.
        If snesOffset < 0 OrElse size <= 0 Then Return Nothing

        ' Make sure we don't read beyond 0x20000
        If snesOffset + size > &H20000 Then
            ' &H20000 is the 128 KB of WRAM. For example, offset &H1FFFF with size 2 ends at
            ' &H20001 and is rejected.
            Return Nothing
        End If

        ' VB gives the upper index, so size - 1 makes exactly size bytes.
        Dim buffer(size - 1) As Byte
        Dim bytesRead As IntPtr = IntPtr.Zero

        ' Compute the actual host address for this SNES address
        Dim hostAddr As New IntPtr(WramBaseAddress.ToInt64() + snesOffset)

        ' Any failed read, including one that copies only part of the range, returns Nothing
        ' rather than a partial buffer.
        If ReadProcessMemory(m_hProcess, hostAddr, buffer, size, bytesRead) Then
            ' Return what we got
            Return buffer
        Else
            ' Error reading memory
            Return Nothing
        End If
    End Function

    ' -----------------------------------------------------------------------
    ' Writing to SNES WRAM
    ' -----------------------------------------------------------------------
    Public Sub WriteWRAMByte(snesOffset As Integer, val As Byte)
        If Not IsAttached Then Return
        ' A single byte may go at offsets 0 to &H1FFFF.
        If snesOffset < 0 OrElse snesOffset >= &H20000 Then Return
        WriteWRAMBytes(snesOffset, New Byte() {val})
    End Sub

    ''' <summary>
    ''' Writes the whole array starting at snesOffset, or writes nothing if any byte would fall
    ''' outside WRAM.
    ''' </summary>
    Public Sub WriteWRAMBytes(snesOffset As Integer, data As Byte())
        If Not IsAttached OrElse data Is Nothing Then Return
        ' The whole span must fit. Four bytes at &H1FFFC pass, while four at &H1FFFD are rejected.
        If snesOffset < 0 OrElse (snesOffset + data.Length) > &H20000 Then Return

        Dim bytesWritten As IntPtr = IntPtr.Zero

        ' Compute the actual host address for this SNES address
        Dim hostAddr As New IntPtr(WramBaseAddress.ToInt64() + snesOffset)

        ' The caller gets no result, so a failed write cannot be detected here.
        WriteProcessMemory(m_hProcess, hostAddr, data, data.Length, bytesWritten)
    End Sub

End Class
