Imports System
Imports System.Collections.Generic

''' <summary>
''' Stores the offset in WRAM and the value found.
''' </summary>
Public Class ScanResult
    ''' <summary>
    ''' Zero-based byte offset from the start of WRAM.
    ''' </summary>
    Public Property Offset As Integer
    ''' <summary>
    ''' Value seen at the last scan. Each next scan overwrites it and compares against it.
    ''' </summary>
    Public Property LastValue As UInteger
End Class

''' <summary>
''' Handles searching SNES WRAM for specific values, plus supports "freezes."
''' </summary>
Public Class MemorySearcher
    Private mem As SnesMemory

    ' Current matching addresses
    Public Property MatchingResults As New List(Of ScanResult)

    ' Frozen addresses: SnesOffset -> FrozenValue
    Public Property FrozenAddresses As New Dictionary(Of Integer, Byte)

    Public Sub New(snesMem As SnesMemory)
        mem = snesMem
    End Sub

    ''' <summary>
    ''' Reads a value from a raw buffer based on specified offset &amp; size (1,2,3,4 bytes).
    ''' </summary>
    Public Shared Function ReadValueFromBuffer(buffer As Byte(), offset As Integer, dataSize As Integer) As UInteger
        ' A null buffer or a span past the end reads as 0, which looks the same as a real zero.
        If buffer Is Nothing OrElse offset < 0 OrElse (offset + dataSize) > buffer.Length Then
            Return 0UI
        End If

        ' Little-endian. Bytes 34 12 at size 2 give &H1234.
        Select Case dataSize
            Case 1
                Return buffer(offset)
            Case 2
                Return CUInt(buffer(offset)) Or (CUInt(buffer(offset + 1)) << 8)
            Case 3
                Return CUInt(buffer(offset)) Or (CUInt(buffer(offset + 1)) << 8) Or (CUInt(buffer(offset + 2)) << 16)
            Case 4
                Return CUInt(buffer(offset)) Or (CUInt(buffer(offset + 1)) << 8) Or (CUInt(buffer(offset + 2)) << 16) Or (CUInt(buffer(offset + 3)) << 24)
            Case Else
                ' A size outside 1–4 reads a single byte.
                Return buffer(offset)
        End Select
    End Function

    ''' <summary>
    ''' Utility to convert a WRAM offset to a 24-bit SNES address string, starting at $7E0000.
    ''' </summary>
    Public Shared Function OffsetToSnesAddress(offset As Integer) As String
        ' The WRAM banks start at $7E. Offset &H1234 gives "7E1234" and &H10000 gives "7F0000",
        ' with no $ prefix.
        Return String.Format("{0:X6}", &H7E0000 + offset)
    End Function

    ''' <summary>
    ''' Checks if an address is in our freeze list.
    ''' </summary>
    Public Function IsFrozen(offset As Integer) As Boolean
        Return FrozenAddresses.ContainsKey(offset)
    End Function

    ''' <summary>
    ''' Reapply freeze values in WRAM.
    ''' </summary>
    Public Sub ApplyFreezes()
        If mem Is Nothing OrElse FrozenAddresses.Count = 0 Then Return

        ' Writes one byte per entry on every call, so a wider value needs one entry for each of
        ' its bytes.
        For Each kvp In FrozenAddresses
            mem.WriteWRAMByte(kvp.Key, kvp.Value)
        Next
    End Sub

    ''' <summary>
    ''' Does a "scan" for an exact known value.
    ''' Fills MatchingResults.
    ''' </summary>
    Public Function FirstScan(targetValue As UInteger, dataSize As Integer) As Integer
        ' The list is cleared before the read, so a failed read leaves it empty and returns -1.
        ' This keeps failure apart from 0 matches.
        MatchingResults.Clear()
        Dim buffer = mem.ReadWRAM(0, &H20000)
        If buffer Is Nothing OrElse buffer.Length < &H20000 Then
            Return -1
        End If

        ' Last start offset where the whole value fits. Size 2 gives &H1FFFE, and the loop
        ' includes that offset.
        Dim limit As Integer = &H20000 - dataSize
        ' Every byte offset is tested, so matches may overlap and need not be aligned.
        For offset As Integer = 0 To limit
            Dim val = ReadValueFromBuffer(buffer, offset, dataSize)
            If val = targetValue Then
                MatchingResults.Add(New ScanResult() With {
                    .Offset = offset,
                    .LastValue = val
                })
            End If
        Next

        Return MatchingResults.Count
    End Function

    ''' <summary>
    ''' "Unknown Value" first scan - store everything so we can compare next time.
    ''' </summary>
    Public Function FirstScanUnknown(dataSize As Integer) As Integer
        MatchingResults.Clear()
        Dim buffer = mem.ReadWRAM(0, &H20000)
        If buffer Is Nothing OrElse buffer.Length < &H20000 Then
            Return -1
        End If

        For offset As Integer = 0 To &H1FFFF
            ' Stores all 131072 offsets, each with its value at dataSize, so the next scans compare
            ' values of the same size. The last few offsets read as 0 and those scans drop them.
            MatchingResults.Add(New ScanResult() With {
                .Offset = offset,
                .LastValue = ReadValueFromBuffer(buffer, offset, dataSize)
            })
        Next

        Return MatchingResults.Count
    End Function

    ''' <summary>
    ''' Next scan for an exact known target value, filtering MatchingResults.
    ''' </summary>
    Public Function NextScanExact(targetValue As UInteger, dataSize As Integer) As Integer
        Dim buffer = mem.ReadWRAM(0, &H20000)
        ' A failed read returns -1, as the first scan does, and leaves MatchingResults unchanged.
        If buffer Is Nothing Then Return -1

        Dim newResults As New List(Of ScanResult)
        Dim limit As Integer = &H20000 - dataSize

        ' Only entries that survived earlier scans are checked. The same ScanResult objects carry
        ' on with LastValue updated.
        For Each item In MatchingResults
            ' Entries too close to the end for dataSize are dropped.
            If item.Offset <= limit Then
                Dim currentVal As UInteger = ReadValueFromBuffer(buffer, item.Offset, dataSize)
                If currentVal = targetValue Then
                    item.LastValue = currentVal
                    newResults.Add(item)
                End If
            End If
        Next

        MatchingResults = newResults
        Return MatchingResults.Count
    End Function

    ''' <summary>
    ''' Next scan for "greater than last," e.g. used with "Unknown Value" logic.
    ''' </summary>
    Public Function NextScanGreaterThan(dataSize As Integer) As Integer
        Dim buffer = mem.ReadWRAM(0, &H20000)
        If buffer Is Nothing Then Return -1

        Dim newResults As New List(Of ScanResult)
        Dim limit As Integer = &H20000 - dataSize

        For Each item In MatchingResults
            If item.Offset <= limit Then
                Dim currentVal = ReadValueFromBuffer(buffer, item.Offset, dataSize)
                ' Strictly greater, so unchanged values are dropped.
                If currentVal > item.LastValue Then
                    item.LastValue = currentVal
                    newResults.Add(item)
                End If
            End If
        Next

        MatchingResults = newResults
        Return MatchingResults.Count
    End Function

    ''' <summary>
    ''' Next scan for "less than or equal to last," e.g. used with "Unknown Value" logic.
    ''' </summary>
    Public Function NextScanLessThanOrEqual(dataSize As Integer) As Integer
        Dim buffer = mem.ReadWRAM(0, &H20000)
        If buffer Is Nothing Then Return -1

        Dim newResults As New List(Of ScanResult)
        Dim limit As Integer = &H20000 - dataSize

        For Each item In MatchingResults
            If item.Offset <= limit Then
                Dim currentVal = ReadValueFromBuffer(buffer, item.Offset, dataSize)
                ' Less than or equal, so unchanged values survive.
                If currentVal <= item.LastValue Then
                    item.LastValue = currentVal
                    newResults.Add(item)
                End If
            End If
        Next

        MatchingResults = newResults
        Return MatchingResults.Count
    End Function
End Class
