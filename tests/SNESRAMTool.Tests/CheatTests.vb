''' <summary>
''' Tests the cheat editor and the cheats it hands back. Helpers find the editor's code and
''' description boxes, its cheat list and its buttons, and press buttons through Modals, so each
''' message box a press opens is captured and closed. One test checks which code strings Add accepts
''' and how it rewrites them. One edits a cheat, exports the list to a .cht file, imports it into a
''' fresh editor and removes the cheats. One opens the editor from the main window's menu and checks
''' in the emulator's WRAM that only enabled cheats keep their bytes.
''' </summary>
Public Class CheatTests
    Private Shared Function Box(editor As Form, index As Integer) As TextBox
        ' Box 0 is the code box and box 1 the description box, by their order in the editor's
        ' Controls.
        Return editor.Controls.OfType(Of TextBox)()(index)
    End Function

    Private Shared Function CheatList(editor As Form) As ListView
        Return editor.Controls.OfType(Of ListView)().Single()
    End Function

    ''' <summary>
    ''' Returns one caption-and-message string per modal window the click opens, and windows beyond
    ''' the given answers are closed, so an empty list means the press raised no message.
    ''' </summary>
    Private Shared Function Press(editor As Form, caption As String, ParamArray answers() As Action(Of Form)) As List(Of String)
        Return Modals(Sub() editor.Controls.OfType(Of Button)().First(Function(b) b.Text = caption).PerformClick(), answers)
    End Function

    Private Shared Function Add(editor As Form, code As String, Optional description As String = "") As List(Of String)
        Box(editor, 0).Text = code
        Box(editor, 1).Text = description
        Return Press(editor, "Add")
    End Function

    Private Shared Function Rows(editor As Form) As String()
        ' Each row reads "code | description | checked", for example "7E0012 00FF | Lives | True".
        Return CheatList(editor).Items.Cast(Of ListViewItem)().
            Select(Function(i) i.Text & " | " & i.SubItems(1).Text & " | " & i.Checked).ToArray()
    End Function

    <Fact>
    Public Sub AddFollowsTheCodeRules()
        Using editor As New CheatEntryForm(Nothing)
            editor.Show()
            ' Accepted codes raise no message; "1F000 123" is kept as "1F000 0123", its odd-length
            ' value gaining a leading zero, and "7e0030-ab-cd" is shown upper-case as "7E0030 AB".
            Assert.Empty(Add(editor, "7E0012 00FF", "Lives"))
            Assert.Empty(Add(editor, "1F000 123"))
            Assert.Empty(Add(editor, "7e0030-ab-cd"))
            ' Each rejected code (a 7F bank, an empty box, a missing value and a non-hex digit)
            ' raises exactly one message.
            For Each badCode In {"7F0012 00", "", "7E0012", "7E0012 0G"}
                Assert.Equal("Error: Invalid Code Format! Example format: 7E0012 00FF", Assert.Single(Add(editor, badCode)))
            Next
            ' Added cheats start enabled, and a blank description becomes "Untitled Cheat".
            Assert.Equal({"7E0012 00FF | Lives | True", "1F000 0123 | Untitled Cheat | True", "7E0030 AB | Untitled Cheat | True"}, Rows(editor))
            Dim cheats = editor.GetUpdatedCheats()
            ' A 7E-bank address loses its bank, so 7E0012 gives offset 0x12, while the bankless
            ' 1F000 is taken as the offset itself.
            Assert.Equal({&H12, &H1F000, &H30}, cheats.Select(Function(c) c.Address))
            ' The padded value "0123" splits into the bytes 01 and 23.
            Assert.Equal(New Byte() {1, &H23}, cheats(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub ExportThenImportBringsTheCheatsBack()
        ' A fresh file name, so no earlier file is read back; the Finally block deletes it even
        ' when an assert fails.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".cht")
        Dim start As New List(Of CheatCode) From {
            New CheatCode With {.Name = "Lives", .CodeString = "7E0012 00FF", .Address = &H12, .Value = {0, &HFF}, .IsEnabled = True},
            New CheatCode With {.Name = "Time", .CodeString = "7E0040 09", .Address = &H40, .Value = {9}, .IsEnabled = False}}
        Try
            Using editor As New CheatEntryForm(start)
                editor.Show()
                ' Selecting a row loads its code into the code box.
                CheatList(editor).Items(1).Selected = True
                Assert.Equal("7E0040 09", Box(editor, 0).Text)
                ' Update swaps in the new code while the row keeps its name and unchecked state.
                Box(editor, 0).Text = "1F041 0A"
                Press(editor, "Update")
                Assert.Equal("1F041 0A | Time | False", Rows(editor)(1))
                ' Index 1 is the message that follows the save dialog, which Enter answered with
                ' the file path.
                Assert.Equal("Export Complete: Cheats successfully exported to .cht file!", Press(editor, "Export Cheats", Enter(file))(1))
            End Using
            ' Export writes a count line, then for each cheat a quoted name and code and a
            ' lower-case enable flag, each block followed by a blank line.
            Assert.Equal({"cheats = 2", "", "cheat0_name = ""Lives""", "cheat0_code = ""7E0012 00FF""", "cheat0_enable = true", "",
                          "cheat1_name = ""Time""", "cheat1_code = ""1F041 0A""", "cheat1_enable = false", ""}, IO.File.ReadAllLines(file))

            Using editor As New CheatEntryForm(Nothing)
                editor.Show()
                Assert.Equal("Import Complete: Successfully imported 2 cheat(s) from .cht file!", Press(editor, "Import Cheats", Enter(file))(1))
                Assert.Equal({"7E0012 00FF | Lives | True", "1F041 0A | Time | False"}, Rows(editor))
                ' The imported code 1F041 is parsed back to offset 0x1F041.
                Assert.Equal(&H1F041, editor.WorkingCheatList(1).Address)
                CheatList(editor).Items(0).Selected = True
                Press(editor, "Delete")
                Assert.Equal({"1F041 0A | Time | False"}, Rows(editor))
                ' Remove All asks for confirmation, answered here by clicking Yes.
                Press(editor, "Remove All", Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Yes").PerformClick())
                Assert.Empty(Rows(editor))
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub EnabledCheatsAreForcedIntoTheWorkRamAndDisabledOnesAreNot()
        Using emulator As New Emulator(), form = AttachedForm1()
            ' WRAM before any cheat, to compare the disabled cheat's byte against.
            Dim ram = emulator.Probe.ReadWRAM(0, &H400)
            ' The editor is modal, so it is opened and driven inside Modals; the nested Modals
            ' calls made by Add and Press share one record of handled windows, so the editor is
            ' not answered twice.
            Dim editCheats = Sub(edit As Action(Of Form)) Modals(Sub() form.CheatsToolStripMenuItem.PerformClick(), edit)
            editCheats(Sub(editor)
                           Add(editor, "7E0300 5A5B")
                           Add(editor, "7E0310 77")
                           CheatList(editor).Items(1).Checked = False
                           Press(editor, "OK")
                       End Sub)
            ' The byte is cleared, then pumping lets the main window run; only the enabled cheat's
            ' bytes come back.
            emulator.Probe.WriteWRAMByte(&H300, 0)
            Pump(300)
            Assert.Equal(New Byte() {&H5A, &H5B}, emulator.Probe.ReadWRAM(&H300, 2))
            Assert.Equal(ram(&H310), emulator.Probe.ReadWRAM(&H310, 1)(0))

            editCheats(Sub(editor)
                           ' The reopened editor shows the list kept by OK; replacing "Untitled
                           ' Cheat" leaves the descriptions blank.
                           Assert.Equal({"7E0300 5A5B |  | True", "7E0310 77 |  | False"}, Rows(editor).Select(Function(r) r.Replace("Untitled Cheat", "")))
                           CheatList(editor).Items(0).Checked = False
                           Press(editor, "OK")
                       End Sub)
            emulator.Probe.WriteWRAMByte(&H300, 0)
            Pump(300)
            ' Once its cheat is disabled, the cleared byte stays 0.
            Assert.Equal(0, emulator.Probe.ReadWRAM(&H300, 1)(0))

            ' Checking a cheat and then pressing Cancel drops the change, so 0x300 is still not
            ' forced.
            editCheats(Sub(editor)
                           CheatList(editor).Items(0).Checked = True
                           Press(editor, "Cancel")
                       End Sub)
            Pump(300)
            Assert.Equal(0, emulator.Probe.ReadWRAM(&H300, 1)(0))
        End Using
    End Sub
End Class
