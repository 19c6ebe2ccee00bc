''' <summary>
''' Checks the main window before any attach: the grid and results list layout, scan buttons that
''' refuse to run without a connection, a failed attach and the About box.
''' </summary>
Public Class MainWindowTests
    <Fact>
    Public Sub LoadSetsUpGridResultsListAndDataSize()
        Using form = ShownForm1()
            Dim grid = form.DataGridViewHex
            ' 8192 rows of 16 bytes cover 0x20000 bytes; the columns are the address, 16 bytes and
            ' a text column, 18 in all.
            Assert.Equal(8192, grid.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow))
            Assert.Equal(18, grid.Columns.Count)
            Assert.Equal("7E0000", grid.Rows(0).Cells(0).Value)
            ' Row 8191 starts at offset 0x1FFF0, and 7E0000 + 0x1FFF0 = 7FFFF0.
            Assert.Equal("7FFFF0", grid.Rows(8191).Cells(0).Value)
            Assert.NotEqual(0, form.ComboBoxProcesses.Items.Count)
            Dim list = form.ListBoxSearchResults
            ' Two heading lines come first, then 4096 placeholder rows 16 bytes apart, so item 3
            ' is 7E0010.
            Assert.Equal(2 + 4096, list.Items.Count)
            Assert.StartsWith("Address", list.Items(0).ToString())
            Assert.Equal("7E0010          ??          ??", list.Items(3).ToString())
            Assert.True(form.RadioButton1.Checked)
            Assert.False(form.RadioButton4.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub ScansBeforeAttachAndAttachWithNoEmulatorAndAboutShowTheirMessages()
        Using form = ShownForm1()
            For Each button In {form.ButtonFirstScan, form.ButtonUnknownValue, form.ButtonNextScan, form.ButtonGreaterThan, form.ButtonLessThan}
                Assert.Equal("Not Connected: Please attach to Snes9x first!", Assert.Single(Modals(Sub() button.PerformClick())))
            Next
            ' Items.Add returns the new item's index, and selecting it makes Attach aim at a
            ' process that does not exist.
            form.ComboBoxProcesses.SelectedIndex = form.ComboBoxProcesses.Items.Add("no-such-emulator.exe")
            Dim seen = Modals(Sub() form.ButtonAttach.PerformClick())
            Assert.StartsWith("Attach Error: Could not attach to process 'no-such-emulator'", Assert.Single(seen))
            ' A failed attach leaves the refresh timer off.
            Assert.False(form.TimerRefresh.Enabled)
            seen = Modals(Sub() form.AboutToolStripMenuItem.PerformClick())
            Assert.StartsWith("About: ", Assert.Single(seen))
        End Using
    End Sub
End Class
