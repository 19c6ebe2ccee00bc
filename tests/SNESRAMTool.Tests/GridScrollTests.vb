''' <summary>
''' Checks that the hex grid fills the rows scrolled into view with live WRAM, and that Ctrl+G jumps
''' to a typed SNES address while refusing an out-of-range or non-hex one.
''' </summary>
Public Class GridScrollTests
    <Fact>
    Public Sub RefreshFillsTheRowsScrolledIntoViewAndCtrlGJumpsThere()
        Using emulator As New Emulator(), form = AttachedForm1()
            Dim grid = form.DataGridViewHex
            grid.CurrentCell = grid.Rows(&H200).Cells(1)
            Pump(300)
            Dim first As Integer = FirstShownRow(grid)
            Dim last As Integer = first + grid.DisplayedRowCount(False) - 1
            ' Selecting row 0x200 scrolls it into view, below the top shown row.
            Assert.InRange(&H200, first + 1, last)
            For Each row In {first, last}
                Dim ram = emulator.Probe.ReadWRAM(row * 16, 16)
                ' Row r shows the 16 bytes at offset r*16 as two hex digits per cell in columns 1
                ' to 16.
                Assert.Equal(BitConverter.ToString(ram).Replace("-", ""),
                             String.Concat(Enumerable.Range(1, 16).Select(Function(c) grid.Rows(row).Cells(c).Value)))
            Next

            Dim ctrlG As Action = Sub() Raise(form, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.G))
            ' 7E1234 is offset 0x1234, so row 0x123 and column 4 + 1 = 5.
            Modals(ctrlG, Enter("7E1234"))
            Assert.True(grid.Rows(&H123).Cells(5).Selected)
            emulator.Probe.WriteWRAMByte(&H1234, &H77)
            Pump(300)
            first = FirstShownRow(grid)
            Assert.InRange(&H123, first, first + grid.DisplayedRowCount(False) - 1)
            Assert.Equal("77", grid.Rows(&H123).Cells(5).Value)
            ' Index 1 is the message that follows the answered input box.
            Assert.StartsWith("Invalid Address: Address out of range!", Modals(ctrlG, Enter("800000"))(1))
            Assert.StartsWith("Parse Error: Invalid Hexadecimal", Modals(ctrlG, Enter("7E12G4"))(1))
        End Using
    End Sub
End Class
