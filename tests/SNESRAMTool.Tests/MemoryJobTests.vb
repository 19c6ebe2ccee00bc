''' <summary>
''' Drives the main window against a running emulator and reads WRAM back through a separate
''' SnesMemory attachment. It covers the grid showing and following WRAM, cell edits and
''' double-click entry writing bytes, freezing a byte from the grid's context menu, and value scans
''' at one and two bytes narrowing the results list. Within each test the steps run in order, since
''' each relies on the WRAM and search state the step before left.
''' </summary>
Public Class MemoryJobTests
    ''' <summary>Types text into a byte's cell as a user does, and ends the edit.</summary>
    Private Shared Sub Type(form As Form1, offset As Integer, text As String)
        ' Making the cell current, editing and ending the edit sends the text through the grid's
        ' own edit handling, as typing would.
        form.DataGridViewHex.CurrentCell = Cell(form, offset)
        form.DataGridViewHex.BeginEdit(True)
        form.DataGridViewHex.EditingControl.Text = text
        form.DataGridViewHex.EndEdit()
    End Sub

    <Fact>
    Public Sub AttachShowsAndFollowsTheWorkRam()
        Using emulator As New Emulator(), form = AttachedForm1()
            ' Column 17 is the text column; row 0x10 starts at offset 0x100, whose byte 0x53 is
            ' the "S".
            Assert.StartsWith("SNES WORK RAM", form.DataGridViewHex.Rows(&H10).Cells(17).Value.ToString())
            Assert.Equal("53", Cell(form, &H100).Value)
            emulator.Probe.WriteWRAMBytes(&H100, New Byte() {&H41, &H9C})
            Pump(300)
            Assert.Equal("9C", Cell(form, &H101).Value)
            ' 0x41 shows as "A" and 0x9C as ".", followed by "ES" from the bytes after them.
            Assert.StartsWith("A.ES", form.DataGridViewHex.Rows(&H10).Cells(17).Value.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub EditingACellWritesHexAndIgnoresOtherText()
        Using emulator As New Emulator(), form = AttachedForm1()
            Type(form, &H20, "AB")
            Assert.Equal(CByte(&HAB), emulator.Probe.ReadWRAM(&H20, 1)(0))
            ' Text that is not hex leaves the byte as it was.
            Type(form, &H20, "ZZ")
            Assert.Equal(CByte(&HAB), emulator.Probe.ReadWRAM(&H20, 1)(0))
            ' Column 3 of row 0x13 is offset 0x13*16 + 2 = 0x132; the input box takes lower-case
            ' hex.
            Modals(Sub() Raise(form.DataGridViewHex, "OnCellDoubleClick", New DataGridViewCellEventArgs(3, &H13)), Enter("5a"))
            Assert.Equal(CByte(&H5A), emulator.Probe.ReadWRAM(&H132, 1)(0))
            Modals(Sub() Raise(form.DataGridViewHex, "OnCellDoubleClick", New DataGridViewCellEventArgs(3, &H13)), Enter("5g"))
            Assert.Equal(CByte(&H5A), emulator.Probe.ReadWRAM(&H132, 1)(0))
        End Using
    End Sub

    <Fact>
    Public Sub FreezeHoldsAByteUntilUnfrozenAndShowInfoTellsIt()
        Using emulator As New Emulator(), form = AttachedForm1()
            Dim menu = PrivateField(Of ContextMenuStrip)(form, "hexContextMenu")
            ' A right-click on column 5 of row 4 aims the menu at offset 4*16 + 4 = 0x44.
            Raise(form.DataGridViewHex, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(5, 4, 2, 2, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
            menu.Items(0).PerformClick()
            emulator.Probe.WriteWRAMByte(&H44, &H11)
            Pump(300)
            ' The frozen byte is put back over the 0x11: (0x44*7 >> 4) And 0xFF is 0x1D, the value
            ' the info message then reports.
            Assert.Equal(CByte((&H44 * 7 >> 4) And &HFF), emulator.Probe.ReadWRAM(&H44, 1)(0))
            ' A frozen cell is marked Crimson, and unfreezing turns it back to White.
            Assert.Equal(Color.Crimson, Cell(form, &H44).Style.BackColor)
            Dim seen = Modals(Sub() menu.Items(3).PerformClick())
            Assert.Equal("Byte Information: SNES Address: 7E0044" & vbCrLf & "Hexadecimal 1D = 29 Decimal", Assert.Single(seen))
            ' Menu item 1 unfreezes, so the next write of 0x11 stays.
            menu.Items(1).PerformClick()
            emulator.Probe.WriteWRAMByte(&H44, &H11)
            Pump(300)
            Assert.Equal(CByte(&H11), emulator.Probe.ReadWRAM(&H44, 1)(0))
            Assert.Equal(Color.White, Cell(form, &H44).Style.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ScansFilterTheResultsListAtTheChosenSize()
        Using emulator As New Emulator(), form = AttachedForm1()
            Dim list = form.ListBoxSearchResults
            Dim ram = emulator.Probe.ReadWRAM(0, &H20000)
            ' Every offset of all 0x20000 bytes that holds 0x53, the value searched for below.
            Dim matches = Enumerable.Range(0, &H20000).Where(Function(i) ram(i) = &H53).ToList()
            ' Decimal 83 and "0x53" both name 0x53 and find the same count.
            For Each searchText In {"83", "0x53"}
                form.TextBoxSearchValue.Text = searchText
                form.ButtonFirstScan.PerformClick()
                Assert.Equal($"Found: {matches.Count} addresses (1 byte/s)", form.LabelSearchCount.Text)
            Next
            Dim first As String = MemorySearcher.OffsetToSnesAddress(matches(0))
            ' Results start at item 2, after two heading lines, and each reads address, hex and
            ' decimal, ten spaces apart.
            Assert.Equal($"{first}          53          83", list.Items(2))

            ' Zeroing the first match drops it from the next exact scan, which here is typed with
            ' a "$" prefix.
            emulator.Probe.WriteWRAMByte(matches(0), 0)
            form.TextBoxSearchValue.Text = "$53"
            form.ButtonNextScan.PerformClick()
            Assert.Equal($"Filtered (Exact): {matches.Count - 1} addresses (1 byte/s)", form.LabelSearchCount.Text)
            Dim second As Integer = matches(1)
            Assert.StartsWith(MemorySearcher.OffsetToSnesAddress(second) & "          53          83", list.Items(2).ToString())
            form.RadioButton2.Checked = True
            ' At two bytes the value is read low byte first, so the next byte is the high part:
            ' 0x12 after 0x53 shows 1253.
            Assert.Equal((CInt(ram(second + 1)) << 8 Or &H53).ToString("X4"), list.Items(2).ToString().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)(1))

            ' Double-clicking a result selects its cell and scrolls its row into view; context
            ' menu item 0 then copies its address.
            list.SelectedIndex = 2
            Raise(list, "OnDoubleClick", EventArgs.Empty)
            Assert.True(Cell(form, second).Selected)
            Dim shown As Integer = FirstShownRow(form.DataGridViewHex)
            Assert.InRange(second \ 16, shown, shown + form.DataGridViewHex.DisplayedRowCount(False) - 1)
            list.ContextMenuStrip.Items(0).PerformClick()
            Assert.Equal(MemorySearcher.OffsetToSnesAddress(second), Clipboard.GetText())

            form.RadioButton1.Checked = True
            form.TextBoxSearchValue.Text = ""
            ' With an empty search value, First Scan snapshots all 131072 = 0x20000 offsets, as
            ' Unknown Value does.
            form.ButtonFirstScan.PerformClick()
            Assert.Equal("Snapshot Created: 131072 addresses", form.LabelSearchCount.Text)
            form.ButtonUnknownValue.PerformClick()
            Assert.Equal("Snapshot Created: 131072 addresses", form.LabelSearchCount.Text)
            ' Raising byte 0x200 by one puts it, and not the untouched 0x201, in the Greater Than
            ' results; 0xE1 is 225.
            emulator.Probe.WriteWRAMByte(&H200, CByte(ram(&H200) + 1))
            form.ButtonGreaterThan.PerformClick()
            Assert.StartsWith("Filtered (Greater Than): ", form.LabelSearchCount.Text)
            Assert.Contains("7E0200          E1          225", list.Items.Cast(Of String)())
            Assert.DoesNotContain(list.Items.Cast(Of String)(), Function(item) item.StartsWith("7E0201"))
            emulator.Probe.WriteWRAMByte(&H200, 5)
            form.ButtonLessThan.PerformClick()
            Assert.StartsWith("Filtered (Less Than / Equal): ", form.LabelSearchCount.Text)
            Assert.Contains("7E0200          05          5", list.Items.Cast(Of String)())

            form.RadioButton2.Checked = True
            form.ButtonUnknownValue.PerformClick()
            form.ButtonLessThan.PerformClick()
            ' Word 5 of "Filtered (Less Than / Equal): N ..." is N; with no write between the
            ' scans, the count stays within four of 0x20000.
            Assert.InRange(CInt(form.LabelSearchCount.Text.Split(" "c)(5)), &H20000 - 4, &H20000 - 1)
            form.ButtonUnknownValue.PerformClick()
            emulator.Probe.WriteWRAMByte(&H200, 6)
            form.ButtonGreaterThan.PerformClick()
            ' Word 3 of "Filtered (Greater Than): N ..." is N; byte 0x200 going from 5 to 6 raises
            ' the two-byte values at 0x1FF and 0x200, so N is at least 2.
            Assert.InRange(CInt(form.LabelSearchCount.Text.Split(" "c)(3)), 2, 4)
            Assert.Contains(list.Items.Cast(Of String)(), Function(item) item.StartsWith("7E0200"))
        End Using
    End Sub
End Class
