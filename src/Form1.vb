''' <summary>
''' Implements the main window of a live WRAM viewer and editor for an attached process. It lists
''' running processes and attaches through SnesMemory, after which a 100 ms timer redraws only the
''' visible part of an 8192-row by 16-byte hex grid that maps offsets 0 to 1FFFF onto addresses
''' 7E0000 to 7FFFFF. Each tick first reapplies the frozen bytes held by MemorySearcher and the
''' enabled cheats, then reads one block of memory for the visible rows. The scan buttons drive
''' MemorySearcher and list up to 500 matches as lines that begin with the address, which
''' double-click and Copy parse back out. Grid edits, the edit dialog and the context menu write
''' single bytes through SnesMemory and keep the freeze cache in step, while the shared
''' isUpdatingGrid flag keeps the timer's own cell updates from being written back.
''' </summary>
Public Class Form1
    ' Initialize variables

    Dim mem As New SnesMemory()
    ''' <summary>
    ''' Built in Form1_Load around the shared mem instance. It holds the frozen offsets and the
    ''' current scan matches that the timer, the grid handlers and the results list all read.
    ''' </summary>
    Private searcher As MemorySearcher
    ''' <summary>
    ''' 8192 rows of 16 bytes is 131072 bytes, exactly the span 7E0000 to 7FFFFF. Every row index
    ''' from a jump, a list double-click or the timer is bounded by this value.
    ''' </summary>
    Const TOTAL_ROWS As Integer = 8192
    ''' <summary>
    ''' Set by TimerRefresh_Tick while it writes cells. CellValueChanged returns early while it is
    ''' True, so refreshed values are not written back to memory, and a tick that finds it set skips
    ''' its work.
    ''' </summary>
    Private isUpdatingGrid As Boolean = False
    ''' <summary>
    ''' Assigned to mem.WramBaseAddress after a successful attach. The scan buttons treat a zero
    ''' base as not attached.
    ''' </summary>
    Private Const SNES_WRAM_BASE_ADDRESS As ULong = 5380840484
    Private hexContextMenu As New ContextMenuStrip()
    Private listContextMenu As New ContextMenuStrip()
    ''' <summary>
    ''' Row and column of the last right-clicked byte cell, read by the Freeze, Unfreeze and Show
    ''' Info handlers. Column 1 is the first byte column, because column 0 holds the row address.
    ''' </summary>
    Private selectedRowIndex As Integer = 0
    Private selectedColIndex As Integer = 1
    ''' <summary>The cheat list that CheatEntryForm edits.</summary>
    Private cheats As New List(Of CheatCode)
    ''' <summary>
    ''' The searcher must exist before the grid and lists are built. The timer interval is set here,
    ''' but the timer only starts once ButtonAttach succeeds.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The form sees key presses before the focused control does, so Ctrl+G works even while
        ' the grid has focus.
        Me.KeyPreview = True
        ' Initialize the shared memory searcher engine
        searcher = New MemorySearcher(mem)

        ' Set up the 8192x16 virtual hex grid layout
        SetupHexGrid()

        ' Set up context menu with items
        SetupContextMenu()

        ' List running processes and preselect the emulator automatically
        RefreshProcessList()

        ' Add Copy context menu item for search results list
        listContextMenu.Items.Add("Copy Address", Nothing, AddressOf CopySelectedAddress_Click)
        ListBoxSearchResults.ContextMenuStrip = listContextMenu

        ' Initialize Data Size Radio Buttons to be unchecked, then check 1 byte as default
        Dim rb1 As Control = Me.Controls.Find("RadioButton1Byte", True).FirstOrDefault()
        ' Each size button is looked up by two possible control names. A name that matches nothing
        ' leaves the variable Nothing, and that button is skipped below.
        If rb1 Is Nothing Then rb1 = Me.Controls.Find("RadioButton1", True).FirstOrDefault()
        Dim rb2 As Control = Me.Controls.Find("RadioButton2Bytes", True).FirstOrDefault()
        If rb2 Is Nothing Then rb2 = Me.Controls.Find("RadioButton2", True).FirstOrDefault()
        Dim rb3 As Control = Me.Controls.Find("RadioButton3Bytes", True).FirstOrDefault()
        If rb3 Is Nothing Then rb3 = Me.Controls.Find("RadioButton3", True).FirstOrDefault()
        Dim rb4 As Control = Me.Controls.Find("RadioButton4Bytes", True).FirstOrDefault()
        If rb4 Is Nothing Then rb4 = Me.Controls.Find("RadioButton4", True).FirstOrDefault()

        ' The other sizes are cleared before 1 byte is checked, so only 1 byte is selected among
        ' the buttons found, even if they sit in different containers.
        If rb2 IsNot Nothing Then CType(rb2, RadioButton).Checked = False
        If rb3 IsNot Nothing Then CType(rb3, RadioButton).Checked = False
        If rb4 IsNot Nothing Then CType(rb4, RadioButton).Checked = False
        If rb1 IsNot Nothing Then CType(rb1, RadioButton).Checked = True

        ' Add CheckedChanged handlers for Data Size radio buttons
        For Each ctrl As Control In Me.Controls
            ' Handlers are attached only after the defaults above are set, so those initial
            ' Checked changes do not call OnDataSizeChanged.
            AttachRadioButtonRecursive(ctrl)
        Next

        ' Populate list box with snes addresses for offsets 0 - 65535 in steps of 16
        PopulateDefaultAddressList()

        ' Refresh memory viewport quickly
        TimerRefresh.Interval = 100
    End Sub
    ''' <summary>
    ''' Fills the results list before any scan with 4096 placeholder lines, one per 16-byte step.
    ''' The values show "??" because nothing is read here.
    ''' </summary>
    Private Sub PopulateDefaultAddressList()
        ListBoxSearchResults.Items.Clear()
        ListBoxSearchResults.BeginUpdate()
        ' The header and the dash line use the same layout as UpdateSearchResultsList. The copy
        ' and double-click handlers skip them by spotting "Address" and "---", and take the
        ' address from the first token of every other line.
        ListBoxSearchResults.Items.Add("Address".PadRight(16) & "HEX".PadRight(12) & "DEC")
        ListBoxSearchResults.Items.Add(New String("-"c, 38))

        Dim wOffset As Integer = 0
        ' wOffset steps 0, 16, 32 and so on up to FFF0, which gives 65536 / 16 = 4096 entries
        ' covering the first 64 KiB of the grid's range.
        Do While wOffset <= &HFFFF
            Dim snesAddr As String = MemorySearcher.OffsetToSnesAddress(wOffset)
            ListBoxSearchResults.Items.Add($"{snesAddr.PadRight(16)}{"??".PadRight(12)}{"??"}")
            wOffset += 16
        Loop

        ListBoxSearchResults.EndUpdate()
    End Sub
    ''' <summary>
    ''' Walks the children of the given control and descends into nested containers. Every
    ''' RadioButton found gets OnDataSizeChanged, not just the size buttons.
    ''' </summary>
    Private Sub AttachRadioButtonRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is RadioButton Then
                AddHandler CType(ctrl, RadioButton).CheckedChanged, AddressOf OnDataSizeChanged
            ElseIf ctrl.HasChildren Then
                AttachRadioButtonRecursive(ctrl)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the first checked size in the order 1, 2, 3, 4. If no button is found or none is
    ''' checked, it falls back to 1 byte.
    ''' </summary>
    Private Function GetSelectedDataSize() As Integer
        Dim rb1 As Control = Me.Controls.Find("RadioButton1Byte", True).FirstOrDefault()
        If rb1 Is Nothing Then rb1 = Me.Controls.Find("RadioButton1", True).FirstOrDefault()
        If rb1 IsNot Nothing AndAlso CType(rb1, RadioButton).Checked Then Return 1

        Dim rb2 As Control = Me.Controls.Find("RadioButton2Bytes", True).FirstOrDefault()
        If rb2 Is Nothing Then rb2 = Me.Controls.Find("RadioButton2", True).FirstOrDefault()
        If rb2 IsNot Nothing AndAlso CType(rb2, RadioButton).Checked Then Return 2

        Dim rb3 As Control = Me.Controls.Find("RadioButton3Bytes", True).FirstOrDefault()
        If rb3 Is Nothing Then rb3 = Me.Controls.Find("RadioButton3", True).FirstOrDefault()
        If rb3 IsNot Nothing AndAlso CType(rb3, RadioButton).Checked Then Return 3

        Dim rb4 As Control = Me.Controls.Find("RadioButton4Bytes", True).FirstOrDefault()
        If rb4 Is Nothing Then rb4 = Me.Controls.Find("RadioButton4", True).FirstOrDefault()
        If rb4 IsNot Nothing AndAlso CType(rb4, RadioButton).Checked Then Return 4

        Return 1
    End Function
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.G Then
            ' Suppressing the key press keeps the G from also reaching the grid, where it could
            ' start a cell edit under EditOnKeystrokeOrF2.
            e.SuppressKeyPress = True
            ShowGotoAddressDialog()
        End If
    End Sub
    Private Sub ShowGotoAddressDialog()
        Dim input As String = InputBox("Enter SNES Address to jump to (e.g. 7E0000 or $7FA300):", "Go to RAM Address", "7E0000")
        If String.IsNullOrWhiteSpace(input) Then Return

        ' Strips "$", "0x"/"0X" and spaces so that "$7FA300", "0x7FA300" and "7F A3 00" all parse
        ' as the same hex number.
        Dim hexAddr As String = input.Trim().Replace("$", "").Replace("0x", "").Replace("0X", "").Replace(" ", "")
        Dim intAddr As Integer
        If Integer.TryParse(hexAddr, System.Globalization.NumberStyles.HexNumber, Nothing, intAddr) Then
            ' Worked example: 7FA300 - 7E0000 = 1A300 (107264). That gives row 107264 \ 16 = 6704
            ' and column (107264 Mod 16) + 1 = 1, the first byte column.
            If intAddr >= &H7E0000 AndAlso intAddr <= &H7FFFFF Then
                Dim wOffset As Integer = intAddr - &H7E0000
                Dim rowIndex As Integer = wOffset \ 16
                Dim colIndex As Integer = (wOffset Mod 16) + 1

                ' Any address that passes the range check above gives a row from 0 to 8191, so
                ' this test holds for all of them.
                If rowIndex >= 0 AndAlso rowIndex < TOTAL_ROWS Then
                    ' The target is placed two rows below the top of the view, for context. At
                    ' rows 0 and 1 this clamps to 0.
                    DataGridViewHex.FirstDisplayedScrollingRowIndex = Math.Max(0, rowIndex - 2)
                    ' Mono's grid does not scroll on FirstDisplayedScrollingRowIndex; a current cell out of
                    ' view is scrolled into it on both.
                    DataGridViewHex.CurrentCell = DataGridViewHex.Rows(rowIndex).Cells(colIndex)
                    DataGridViewHex.ClearSelection()
                    DataGridViewHex.Rows(rowIndex).Cells(colIndex).Selected = True
                End If
            Else
                MessageBox.Show("Address out of range! Please enter an address between 7E0000 and 7FFFFF.", "Invalid Address", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Else
            MessageBox.Show("Invalid Hexadecimal address format!", "Parse Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' All three items act on selectedRowIndex and selectedColIndex, which are set by the
    ''' right-click handler just before the menu opens.
    ''' </summary>
    Private Sub SetupContextMenu()
        hexContextMenu.Items.Clear()
        Dim freezeItem As New ToolStripMenuItem("Freeze Value", Nothing, AddressOf OnContextMenuFreezeClick)
        Dim unfreezeItem As New ToolStripMenuItem("Unfreeze Value", Nothing, AddressOf OnContextMenuUnfreezeClick)
        Dim infoItem As New ToolStripMenuItem("Show Info", Nothing, AddressOf OnContextMenuShowInfoClick)
        hexContextMenu.Items.Add(freezeItem)
        hexContextMenu.Items.Add(unfreezeItem)
        hexContextMenu.Items.Add(New ToolStripSeparator())
        hexContextMenu.Items.Add(infoItem)
    End Sub

    ''' <summary>
    ''' Each name gets ".exe" added and is listed once, even if several processes share it.
    ''' ButtonAttach strips the suffix again before attaching.
    ''' </summary>
    Private Sub RefreshProcessList()
        ComboBoxProcesses.Items.Clear()
        Dim allProcs = Process.GetProcesses()
        Dim uniqueNames = allProcs.Where(Function(p) Not String.IsNullOrEmpty(p.ProcessName)).Select(Function(p) p.ProcessName & ".exe").Distinct()
        Dim sortedList = uniqueNames.OrderBy(Function(name) name).ToList()
        For Each name As String In sortedList
            ComboBoxProcesses.Items.Add(name)
        Next

        ' Automatically pre-select "snes9x-x64.exe"
        Dim snesIdx As Integer = ComboBoxProcesses.FindStringExact("snes9x-x64.exe")
        ' If the preferred name is absent, the first name in alphabetical order is selected. With
        ' an empty list, nothing is selected.
        If snesIdx >= 0 Then
            ComboBoxProcesses.SelectedIndex = snesIdx
        ElseIf ComboBoxProcesses.Items.Count > 0 Then
            ComboBoxProcesses.SelectedIndex = 0
        End If
    End Sub
    Private Sub ButtonRefreshProcs_Click(sender As Object, e As EventArgs) Handles ButtonRefreshProcs.Click
        RefreshProcessList()
    End Sub
    ''' <summary>
    ''' Column layout: index 0 is the read-only row address, 1 to 16 are the editable bytes 00 to
    ''' 0F, and 17 is the ASCII text. The rest of the form relies on this layout, using column =
    ''' offset Mod 16 + 1 and reading ASCII from Cells(17).
    ''' </summary>
    Private Sub SetupHexGrid()
        DataGridViewHex.Columns.Clear()
        DataGridViewHex.Rows.Clear()
        DataGridViewHex.ReadOnly = False
        DataGridViewHex.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        DataGridViewHex.RowHeadersVisible = False
        DataGridViewHex.Font = New Font("Consolas", 10, FontStyle.Regular)
        DataGridViewHex.Columns.Add("Addr", "Offset (h)")
        DataGridViewHex.Columns("Addr").ReadOnly = True
        DataGridViewHex.Columns("Addr").Width = 90
        DataGridViewHex.Columns("Addr").DefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240)
        DataGridViewHex.Columns("Addr").DefaultCellStyle.ForeColor = Color.DarkBlue
        ' Each byte column's header and name are the hex digit of its position within the row,
        ' from 00 to 0F.
        For c As Integer = 0 To 15
            Dim header As String = c.ToString("X2")
            DataGridViewHex.Columns.Add(header, header)
            DataGridViewHex.Columns(header).Width = 32
            DataGridViewHex.Columns(header).ReadOnly = False
            DataGridViewHex.Columns(header).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next
        DataGridViewHex.Columns.Add("ASCII", "ASCII")
        DataGridViewHex.Columns("ASCII").ReadOnly = True
        DataGridViewHex.Columns("ASCII").Width = 140
        DataGridViewHex.Columns("ASCII").DefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)
        DataGridViewHex.Columns("ASCII").DefaultCellStyle.ForeColor = Color.DarkGreen
        ' Populate the rows with WRAM memory addresses starting at $7E0000 to 7FFFFF (8192 rows)
        DataGridViewHex.SuspendLayout()
        ' Row r is labelled 7E0000 + r * 16. For example, row 1 is 7E0010 and row 8191 is 7FFFF0.
        ' Only the address cell is filled here; the timer fills the byte cells.
        For r As Integer = 0 To TOTAL_ROWS - 1
            Dim snesAddressInt As Integer = &H7E0000 + (r * 16)
            DataGridViewHex.Rows.Add(snesAddressInt.ToString("X6"))
        Next
        DataGridViewHex.ResumeLayout()
    End Sub
    Private Sub ButtonAttach_Click(sender As Object, e As EventArgs) Handles ButtonAttach.Click
        If ComboBoxProcesses.SelectedItem Is Nothing Then
            MessageBox.Show("Please select an .exe process from the list first!", "Selection Missing", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Removes the ".exe" that RefreshProcessList added, turning the list entry back into the
        ' bare process name passed to mem.Attach.
        Dim processName As String = ComboBoxProcesses.SelectedItem.ToString().Replace(".exe", "")
        Dim success As Boolean = mem.Attach(processName)
        If success Then
            mem.WramBaseAddress = SNES_WRAM_BASE_ADDRESS
            ' Starting the timer is what begins the live refresh of the grid, along with the
            ' reapplying of freezes and cheats.
            TimerRefresh.Start()
        Else
            MessageBox.Show($"Could not attach to process '{processName}'. Ensure Snes9x is running and try running as Administrator!", "Attach Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub DataGridViewHex_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewHex.CellMouseClick
        ' Show custom context menu for right-clicked Hex columns (column index 1 to 16)
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 1 AndAlso e.ColumnIndex <= 16 Then
            ' Stores the clicked cell for the context menu handlers. Left clicks and the address
            ' and ASCII columns are ignored, so those fields keep their previous values.
            selectedRowIndex = e.RowIndex
            selectedColIndex = e.ColumnIndex
            ' Set selection to clicked cell to ensure context menu target is clear to user
            DataGridViewHex.ClearSelection()
            DataGridViewHex.Rows(selectedRowIndex).Cells(selectedColIndex).Selected = True

            ' Show context menu at mouse location
            Dim cellRect As Rectangle = DataGridViewHex.GetCellDisplayRectangle(selectedColIndex, selectedRowIndex, True)
            ' e.X and e.Y are relative to the clicked cell, so the cell's display rectangle is
            ' added to place the menu in grid coordinates.
            hexContextMenu.Show(DataGridViewHex, cellRect.Left + e.X, cellRect.Top + e.Y)
        End If
    End Sub

    ''' <summary>
    ''' Freezes the byte at the value the cell currently shows, which ApplyFreezes then writes back
    ''' on every tick. If the cell text is not valid hex, such as before the first refresh, nothing
    ''' is frozen.
    ''' </summary>
    Private Sub OnContextMenuFreezeClick(sender As Object, e As EventArgs)
        If selectedRowIndex < 0 OrElse selectedColIndex < 1 OrElse selectedColIndex > 16 Then Return

        ' Example: row 3, column 5 gives offset 3 * 16 + (5 - 1) = 52 (hex 34).
        Dim offset As Integer = (selectedRowIndex * 16) + (selectedColIndex - 1)
        Dim cell As DataGridViewCell = DataGridViewHex.Rows(selectedRowIndex).Cells(selectedColIndex)

        Dim currentVal As Byte
        If Byte.TryParse(cell.Value?.ToString(), System.Globalization.NumberStyles.HexNumber, Nothing, currentVal) Then
            searcher.FrozenAddresses(offset) = currentVal

            ' Update Cell style directly for immediate visual feedback
            cell.Style.BackColor = Color.Crimson
            ' The colours give immediate feedback. On every tick, the timer recolours each visible
            ' cell from IsFrozen anyway.
            cell.Style.ForeColor = Color.White
        End If
    End Sub

    Private Sub OnContextMenuUnfreezeClick(sender As Object, e As EventArgs)
        If selectedRowIndex < 0 OrElse selectedColIndex < 1 OrElse selectedColIndex > 16 Then Return

        Dim offset As Integer = (selectedRowIndex * 16) + (selectedColIndex - 1)
        Dim cell As DataGridViewCell = DataGridViewHex.Rows(selectedRowIndex).Cells(selectedColIndex)

        ' Only an offset that is currently frozen is removed and recoloured. Unfreezing an
        ' unfrozen byte does nothing.
        If searcher.IsFrozen(offset) Then
            searcher.FrozenAddresses.Remove(offset)
            ' Revert cell style
            cell.Style.BackColor = Color.White
            cell.Style.ForeColor = Color.Black
        End If
    End Sub

    Private Sub OnContextMenuShowInfoClick(sender As Object, e As EventArgs)
        If selectedRowIndex < 0 OrElse selectedColIndex < 1 OrElse selectedColIndex > 16 Then Return

        Dim cell As DataGridViewCell = DataGridViewHex.Rows(selectedRowIndex).Cells(selectedColIndex)
        ' An empty cell is treated as "00", and text that fails to parse leaves byteVal at 0. The
        ' dialog therefore shows 0 for those cases.
        Dim val As String = If(cell.Value?.ToString(), "00").Trim()
        Dim byteVal As Byte = 0
        Byte.TryParse(val, System.Globalization.NumberStyles.HexNumber, Nothing, byteVal)

        Dim offset As Integer = (selectedRowIndex * 16) + (selectedColIndex - 1)
        Dim snesAddr As String = MemorySearcher.OffsetToSnesAddress(offset)

        Dim infoText As String = $"SNES Address: {snesAddr}" & vbCrLf &
                                $"Hexadecimal {byteVal:X2} = {byteVal} Decimal"

        ' A throwaway modal dialog built in code. Using disposes it after ShowDialog returns.
        Using infoForm As New Form()
            infoForm.Text = "Byte Information"
            infoForm.Size = New Size(320, 150)
            infoForm.StartPosition = FormStartPosition.CenterParent
            infoForm.FormBorderStyle = FormBorderStyle.FixedDialog
            infoForm.MaximizeBox = False
            infoForm.MinimizeBox = False

            Dim txt As New TextBox()
            txt.Multiline = True
            txt.ReadOnly = True
            txt.Text = infoText
            txt.Dock = DockStyle.Fill
            txt.Font = New Font("Consolas", 10, FontStyle.Regular)
            txt.BackColor = Color.White
            infoForm.Controls.Add(txt)

            infoForm.ShowDialog(Me)
        End Using
    End Sub
    Private Sub CopySelectedAddress_Click(sender As Object, e As EventArgs)
        If ListBoxSearchResults.SelectedIndex < 0 Then Return
        Dim selectedItem As String = ListBoxSearchResults.SelectedItem.ToString()

        If selectedItem.Contains("Address") OrElse selectedItem.Contains("---") Then Return

        ' Extract the snes memory address from the beginning of the string
        Dim parts() As String = selectedItem.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        ' Result lines start with the padded address, so the first whitespace-separated token is
        ' the address text, copied as it appears in the list.
        Dim addrString As String = parts(0)

        If Not String.IsNullOrEmpty(addrString) Then
            Clipboard.SetText(addrString)
        End If
    End Sub
    Private Sub DataGridViewHex_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewHex.CellDoubleClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 1 AndAlso e.ColumnIndex <= 16 Then
            ' Determine the y, x coordinates in the Hex Grid directly
            Dim cell As DataGridViewCell = DataGridViewHex.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim currentVal As String = cell.Value?.ToString()

            ' Show an input dialog for the user to change the hex byte value
            Dim newValStr As String = InputBox("Enter new Hex Byte value (e.g. FF or 80):", "Edit RAM Byte", currentVal)
            Dim newByte As Byte
            ' Cancelling the InputBox returns an empty string, and text over FF such as "100"
            ' overflows a Byte. Both fail TryParse, so nothing is written.
            If Byte.TryParse(newValStr, System.Globalization.NumberStyles.HexNumber, Nothing, newByte) Then
                ' Calculate the local offset within the WRAM window page
                Dim offset As Integer = (e.RowIndex * 16) + (e.ColumnIndex - 1)

                ' Write directly to the RAM process!
                mem.WriteWRAMByte(offset, newByte)

                ' If the address is frozen, update the freeze cache value immediately
                If searcher.IsFrozen(offset) Then
                    ' Keeps the freeze cache equal to the new value. Otherwise the next
                    ' ApplyFreezes would put back the old frozen byte.
                    searcher.FrozenAddresses(offset) = newByte
                End If
            End If
        End If
    End Sub
    Private Sub ButtonFirstScan_Click(sender As Object, e As EventArgs) Handles ButtonFirstScan.Click
        If mem.WramBaseAddress = IntPtr.Zero Then
            MessageBox.Show("Please attach to Snes9x first!", "Not Connected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim scanValStr As String = TextBoxSearchValue.Text.Trim()
        Dim dataSize As Integer = GetSelectedDataSize()

        ' An empty search box turns First Scan into the same unknown-value snapshot as the Unknown
        ' Value button.
        If String.IsNullOrWhiteSpace(scanValStr) Then
            ' If the search value text box is empty, create an unknown snapshot instead
            Dim snapshotCount As Integer = searcher.FirstScanUnknown(dataSize)
            ' FirstScanUnknown returns -1 when the memory read fails. The results list is left
            ' unchanged in that case.
            If snapshotCount = -1 Then
                MessageBox.Show("Could not read Snes9x memory! Check that Snes9x is running.", "Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                LabelSearchCount.Text = "Scan failed: Invalid memory read"
                Return
            End If
            UpdateSearchResultsList()
            LabelSearchCount.Text = $"Snapshot Created: {snapshotCount} addresses"
            Return
        End If

        Dim searchVal As UInteger = 0
        ' A "0x" or "$" prefix means hex, so "$1F" becomes 31. Any other text is read as decimal.
        ' If parsing fails, searchVal stays 0 and the scan looks for zero.
        If scanValStr.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse scanValStr.StartsWith("$") Then
            Dim cleanHex As String = scanValStr.Replace("0x", "").Replace("0X", "").Replace("$", "")
            UInteger.TryParse(cleanHex, System.Globalization.NumberStyles.HexNumber, Nothing, searchVal)
        Else
            UInteger.TryParse(scanValStr, System.Globalization.NumberStyles.Integer, Nothing, searchVal)
        End If
        ' dataSize sets how many bytes each candidate value spans in the search, from 1 to 4.
        Dim count As Integer = searcher.FirstScan(searchVal, dataSize)
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Found: {count} addresses ({dataSize} byte/s)"
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the current values at the selected size. The greater-than and less-than
    ''' filters need a snapshot or an earlier scan to narrow.
    ''' </summary>
    Private Sub ButtonUnknownValue_Click(sender As Object, e As EventArgs) Handles ButtonUnknownValue.Click
        If mem.WramBaseAddress = IntPtr.Zero Then
            MessageBox.Show("Please attach to Snes9x first!", "Not Connected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim snapCount As Integer = searcher.FirstScanUnknown(GetSelectedDataSize())
        If snapCount = -1 Then
            MessageBox.Show("Could not read Snes9x memory! Ensure Snes9x is attached.", "Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LabelSearchCount.Text = "Scan failed: Invalid memory read"
            Return
        End If
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Snapshot Created: {snapCount} addresses"
    End Sub
    Private Sub ButtonNextScan_Click(sender As Object, e As EventArgs) Handles ButtonNextScan.Click
        If mem.WramBaseAddress = IntPtr.Zero Then
            MessageBox.Show("Please attach to Snes9x first!", "Not Connected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim scanValStr As String = TextBoxSearchValue.Text.Trim()
        Dim dataSize As Integer = GetSelectedDataSize()

        Dim searchVal As UInteger = 0

        If scanValStr.StartsWith("0x", StringComparison.OrdinalIgnoreCase) OrElse scanValStr.StartsWith("$") Then
            Dim cleanHex As String = scanValStr.Replace("0x", "").Replace("0X", "").Replace("$", "")
            UInteger.TryParse(cleanHex, System.Globalization.NumberStyles.HexNumber, Nothing, searchVal)
        Else
            UInteger.TryParse(scanValStr, System.Globalization.NumberStyles.Integer, Nothing, searchVal)
        End If

        ' Narrows the current matches to those equal to the typed value, which is parsed with the
        ' same hex or decimal rule as First Scan.
        Dim filteredCount As Integer = searcher.NextScanExact(searchVal, dataSize)
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Exact): {filteredCount} addresses ({dataSize} byte/s)"
    End Sub
    Private Sub ButtonGreaterThan_Click(sender As Object, e As EventArgs) Handles ButtonGreaterThan.Click
        If mem.WramBaseAddress = IntPtr.Zero Then
            MessageBox.Show("Please attach to Snes9x first!", "Not Connected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim dataSize As Integer = GetSelectedDataSize()
        ' No typed value is passed. The comparison is done inside MemorySearcher on the current
        ' matches at the selected size.
        Dim filteredCount As Integer = searcher.NextScanGreaterThan(dataSize)
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Greater Than): {filteredCount} addresses"
    End Sub

    Private Sub ButtonLessThan_Click(sender As Object, e As EventArgs) Handles ButtonLessThan.Click
        If mem.WramBaseAddress = IntPtr.Zero Then
            MessageBox.Show("Please attach to Snes9x first!", "Not Connected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim dataSize As Integer = GetSelectedDataSize()
        ' This filter keeps equal values as well as smaller ones, unlike the strictly greater
        ' filter above.
        Dim filteredCount As Integer = searcher.NextScanLessThanOrEqual(dataSize)
        UpdateSearchResultsList()
        LabelSearchCount.Text = $"Filtered (Less Than / Equal): {filteredCount} addresses"
    End Sub
    ''' <summary>
    ''' Rebuilds the results list from searcher.MatchingResults. Each value is read live from WRAM,
    ''' so the list shows the current value, not the one captured at scan time.
    ''' </summary>
    Private Sub UpdateSearchResultsList()
        ListBoxSearchResults.Items.Clear()

        ' Add column headers and separator rows
        ListBoxSearchResults.BeginUpdate()
        ListBoxSearchResults.Items.Add("Address".PadRight(16) & "HEX".PadRight(12) & "DEC")
        ListBoxSearchResults.Items.Add(New String("-"c, 38))

        ' Only the first 500 matches are listed. The count label still reports the full count
        ' returned by the scan.
        Dim maxItems As Integer = Math.Min(searcher.MatchingResults.Count, 500)
        ' The display width follows the size button currently checked, which may differ from the
        ' size used for the scan. OnDataSizeChanged rebuilds the list when it changes.
        Dim size As Integer = GetSelectedDataSize()

        For i As Integer = 0 To maxItems - 1
            Dim matchOffset As Integer = searcher.MatchingResults(i).Offset
            Dim snesAddress As String = MemorySearcher.OffsetToSnesAddress(matchOffset)

            Dim hexStr As String = "??"
            Dim decStr As String = "??"

            ' If the read fails or returns fewer than size bytes, the line shows "??" for both
            ' values.
            Dim bytes As Byte() = mem.ReadWRAM(matchOffset, size)
            If bytes IsNot Nothing AndAlso bytes.Length >= size Then
                If size = 1 Then
                    hexStr = bytes(0).ToString("X2")
                    decStr = bytes(0).ToString()
                ElseIf size = 2 Then
                    ' BitConverter uses the machine's byte order, which is little-endian on x86
                    ' and x64, so the byte at the lower address is the low byte.
                    Dim v As UShort = BitConverter.ToUInt16(bytes, 0)
                    hexStr = v.ToString("X4")
                    decStr = v.ToString()
                ElseIf size = 3 Then
                    ' Three bytes are assembled little-endian by hand because BitConverter has no
                    ' 24-bit reader. Bytes 12 34 56 become 563412, which is 5649426 in decimal.
                    Dim v As UInteger = CUInt(bytes(0)) Or (CUInt(bytes(1)) << 8) Or (CUInt(bytes(2)) << 16)
                    hexStr = v.ToString("X6")
                    decStr = v.ToString()
                ElseIf size = 4 Then
                    Dim v As UInteger = BitConverter.ToUInt32(bytes, 0)
                    hexStr = v.ToString("X8")
                    decStr = v.ToString()
                End If
            End If

            ListBoxSearchResults.Items.Add($"{snesAddress.PadRight(16)}{hexStr.PadRight(12)}{decStr}")
        Next

        ListBoxSearchResults.EndUpdate()
    End Sub

    ''' <summary>
    ''' Jumps the hex grid to the address on the double-clicked result line, using the same row and
    ''' column arithmetic as the Ctrl+G dialog.
    ''' </summary>
    Private Sub ListBoxSearchResults_DoubleClick(sender As Object, e As EventArgs) Handles ListBoxSearchResults.DoubleClick
        If ListBoxSearchResults.SelectedIndex < 0 Then Return

        Dim selectedItem As String = ListBoxSearchResults.SelectedItem.ToString()

        ' Ignore if the user double-clicks on the column header or separator dash row
        If selectedItem.Contains("Address") OrElse selectedItem.Contains("---") Then Return

        ' Extract the memory address from the beginning of the string by splitting at the first space or tab
        Dim parts() As String = selectedItem.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        ' A leading "$" is removed so the token parses as plain hex.
        Dim addrString As String = parts(0).Replace("$", "").Trim()
        Dim intAddress As Integer = Convert.ToInt32(addrString, 16)

        ' Convert the address $7Exxxx to a local offset from $7E0000
        Dim offset As Integer = intAddress - &H7E0000
        ' Example: 7E0123 gives offset 291, row 291 \ 16 = 18 and column 291 Mod 16 + 1 = 4. An
        ' address beyond 7FFFFF gives a row of 8192 or more, which the check below rejects.
        Dim rowIndex As Integer = offset \ 16
        Dim colIndex As Integer = (offset Mod 16) + 1 ' Add 1 to account for the address column header at index 0

        ' Scroll the DataGridView to the row index and select/highlight that exact cell!
        If rowIndex >= 0 AndAlso rowIndex < TOTAL_ROWS Then
            DataGridViewHex.FirstDisplayedScrollingRowIndex = Math.Max(0, rowIndex - 2)
            DataGridViewHex.CurrentCell = DataGridViewHex.Rows(rowIndex).Cells(colIndex)
            DataGridViewHex.ClearSelection()
            DataGridViewHex.Rows(rowIndex).Cells(colIndex).Selected = True
        End If
    End Sub
    Private Sub OnDataSizeChanged(sender As Object, e As EventArgs)
        Dim rb As RadioButton = TryCast(sender, RadioButton)
        ' CheckedChanged fires for the button being cleared as well as the one being checked.
        ' Acting only on the checked one gives one rebuild per switch.
        If rb IsNot Nothing AndAlso rb.Checked Then
            ' If scan results are active, update the right-hand results list box to show new format alignment
            If searcher IsNot Nothing AndAlso searcher.MatchingResults IsNot Nothing AndAlso searcher.MatchingResults.Count > 0 Then
                UpdateSearchResultsList()
            End If
        End If
    End Sub
    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        ' The first row shown is the one just below the column headers. Mono's
        ' FirstDisplayedScrollingRowIndex does not follow the scroll bar, so it is not read.
        Dim firstVisibleRow As Integer = DataGridViewHex.HitTest(1, DataGridViewHex.ColumnHeadersHeight + 1).RowIndex
        ' A row index below 0 means no data row lies under the header, so there is nothing to
        ' draw.
        If isUpdatingGrid OrElse firstVisibleRow < 0 Then Return
        ' Raised before any cell is assigned, so CellValueChanged ignores the values written in
        ' this tick.
        isUpdatingGrid = True
        ' Reapply any frozen cheat values so they persist even if the game code writes to them
        searcher.ApplyFreezes()
        ' Enabled cheats are forced the same way on every refresh.
        For Each cheat In cheats.Where(Function(c) c.IsEnabled)
            mem.WriteWRAMBytes(cheat.Address, cheat.Value)
        Next
        ' One extra row covers a partly visible row at the bottom, capped at the end of the grid.
        ' Example: at first row 8185 with 20 rows displayed, Min(21, 8192 - 8185) = 7.
        Dim rowCount As Integer = Math.Min(DataGridViewHex.DisplayedRowCount(True) + 1, TOTAL_ROWS - firstVisibleRow)

        ' Read memory starting at the first visible row's offset
        Dim readSize As Integer = rowCount * 16
        ' Offset of the first visible byte. The whole visible window is read in one call and
        ' indexed as r * 16 + c below.
        Dim baseOffset As Integer = firstVisibleRow * 16
        ' Freezes and cheats are written before this read, so the grid shows the forced values
        ' rather than what the game last wrote.
        Dim data As Byte() = mem.ReadWRAM(baseOffset, readSize)

        For r As Integer = 0 To rowCount - 1
            Dim rowIndex As Integer = firstVisibleRow + r
            Dim asciiChars(15) As Char

            For c As Integer = 0 To 15
                Dim memIdx As Integer = (r * 16) + c
                Dim val As Byte
                ' A failed read (Nothing) or a short block shows 00 for the bytes it does not
                ' cover.
                If data Is Nothing OrElse memIdx >= data.Length Then
                    val = 0
                Else
                    val = data(memIdx)
                End If
                Dim hex As String = val.ToString("X2")

                Dim globalOffset As Integer = (rowIndex * 16) + c

                ' Update cell value ONLY if not in edit mode AND cell value has actually changed to minimize flicker
                Dim cell As DataGridViewCell = DataGridViewHex.Rows(rowIndex).Cells(c + 1)
                ' A cell being edited is not overwritten, so the user's typing survives the 100 ms
                ' refresh.
                If Not cell.IsInEditMode Then
                    ' The cell is assigned only when its text differs, which limits flicker and
                    ' redraws.
                    If cell.Value?.ToString() <> hex Then
                        cell.Value = hex
                    End If
                End If

                ' Apply Frozen highlight style matching Cheat Engine frozen addresses
                If searcher.IsFrozen(globalOffset) Then
                    ' The style is set on every tick for every visible byte, so freeze changes
                    ' made anywhere show up within one refresh.
                    cell.Style.BackColor = Color.Crimson
                    cell.Style.ForeColor = Color.White
                Else
                    cell.Style.BackColor = Color.White
                    cell.Style.ForeColor = Color.Black
                End If

                ' Guard ASCII boundaries cleanly: only print visible printable standard chars (0x20-0x7E)
                If val >= &H20 AndAlso val <= &H7E Then
                    asciiChars(c) = Chr(val)
                Else
                    asciiChars(c) = "."c
                End If
            Next

            ' Update ASCII column value directly, only if changed to minimize flicker
            Dim asciiStr As String = New String(asciiChars)
            ' Column 17 is the ASCII column set up in SetupHexGrid.
            Dim asciiCell As DataGridViewCell = DataGridViewHex.Rows(rowIndex).Cells(17)
            If asciiCell.Value?.ToString() <> asciiStr Then
                asciiCell.Value = asciiStr
            End If
        Next
        ' Cleared at the end so that user edits raise writes again.
        isUpdatingGrid = False
    End Sub
    Private Sub DataGridViewHex_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewHex.CellValueChanged
        ' Skips changes made by the timer, as well as changes to the address and ASCII columns.
        ' Offset uses the same row * 16 + column - 1 arithmetic as the other handlers.
        If isUpdatingGrid OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 1 OrElse e.ColumnIndex > 16 Then Return
        Dim rowIdx As Integer = e.RowIndex
        Dim colIdx As Integer = e.ColumnIndex - 1
        Dim offset As Integer = (rowIdx * 16) + colIdx

        Dim hexStr As String = DataGridViewHex.Rows(rowIdx).Cells(e.ColumnIndex).Value?.ToString()
        Dim bVal As Byte
        ' Text that is not one hex byte (empty, "G1" or over FF) is not written. The grid cell
        ' keeps the typed text until the next refresh replaces it.
        If Byte.TryParse(hexStr, System.Globalization.NumberStyles.HexNumber, Nothing, bVal) Then
            ' Write user edits directly back to WRAM context of the process
            mem.WriteWRAMByte(offset, bVal)
            ' If we edit a frozen cell manually, update its frozen value cache to match
            If searcher.IsFrozen(offset) Then
                searcher.FrozenAddresses(offset) = bVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' The editor receives the current list. Only OK replaces cheats with its result, and the timer
    ''' applies the new list on its next tick.
    ''' </summary>
    Private Sub CheatsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CheatsToolStripMenuItem.Click
        Using editor As New CheatEntryForm(cheats)
            ' Cancel leaves the list as it was.
            If editor.ShowDialog(Me) = DialogResult.OK Then cheats = editor.GetUpdatedCheats()
        End Using
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim msg As String = "SNES9x 1.63 x64 Memory Editor" & vbCrLf &
                            "A live tool to search, inspect, and modify SNES WRAM with multi-byte scanning and memory freezing." & vbCrLf & vbCrLf &
                            "Created By Nornevan" & vbCrLf &
                            "Enjoy ^_^"
        MessageBox.Show(msg, "About", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
