''' <summary>
''' Modal editor for a list of SNES cheat codes that works on WorkingCheatList, a set of CheatCode
''' objects built from the caller's cheats, and gives that list back through GetUpdatedCheats. Every
''' edit (add, update, delete, remove all, import) changes WorkingCheatList first and then calls
''' RefreshList, which rebuilds the ListView in list order. As a result, row i always stands for
''' WorkingCheatList(i), and the selection, checkbox and OK handlers all index the list by row
''' number. ParseCodeInput turns typed or imported text into an offset and value bytes, and
''' FormatCode turns those back into a normalized code string. Export and import use a "cheatN_key =
''' value" text format.
''' </summary>
Public Class CheatEntryForm
    Inherits System.Windows.Forms.Form

    Private lvCheats As System.Windows.Forms.ListView
    Private lblCode As System.Windows.Forms.Label
    Private txtCode As System.Windows.Forms.TextBox
    Private lblDesc As System.Windows.Forms.Label
    Private txtDesc As System.Windows.Forms.TextBox
    Private btnAdd, btnUpdate, btnClear, btnDelete, btnRemoveAll, btnExport, btnImport, btnSearchDatabase, btnOK, btnCancel As System.Windows.Forms.Button

    ''' <summary>
    ''' Kept in the same order as the ListView rows. GetUpdatedCheats returns this same instance, so
    ''' the caller sees every edit made here, including those made before Cancel.
    ''' </summary>
    Public WorkingCheatList As New List(Of CheatCode)

    ''' <summary>
    ''' Each existing cheat is copied field by field into a new CheatCode, so renaming or deleting
    ''' here leaves the caller's objects alone. The Value array is assigned, not cloned, so both
    ''' objects point at the same bytes. A Nothing argument gives an empty list.
    ''' </summary>
    Public Sub New(existingCheats As List(Of CheatCode))
        If existingCheats IsNot Nothing Then
            For Each cheat In existingCheats
                Dim newCheat As New CheatCode()
                newCheat.Name = cheat.Name
                newCheat.CodeString = cheat.CodeString
                newCheat.Address = cheat.Address
                newCheat.Value = cheat.Value
                newCheat.IsEnabled = cheat.IsEnabled
                WorkingCheatList.Add(newCheat)
            Next
        End If

        ' InitializeUI must run first because RefreshList fills lvCheats, which is Nothing until
        ' InitializeUI creates it.
        InitializeUI()
        RefreshList()
    End Sub

    Private Sub InitializeUI()
        Me.Text = "SNES Cheat Editor"
        Me.ClientSize = New System.Drawing.Size(620, 440)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lvCheats = New System.Windows.Forms.ListView()
        lvCheats.Location = New System.Drawing.Point(12, 12)
        lvCheats.Size = New System.Drawing.Size(465, 245)
        lvCheats.View = System.Windows.Forms.View.Details
        lvCheats.FullRowSelect = True
        lvCheats.GridLines = False
        ' Checkboxes show and set each cheat's IsEnabled flag, through the ItemChecked handler
        ' below and again in OKClicked.
        lvCheats.CheckBoxes = True
        lvCheats.HideSelection = False

        lvCheats.Columns.Add("Code", 150)
        lvCheats.Columns.Add("Description", 290)

        AddHandler lvCheats.SelectedIndexChanged, AddressOf OnListSelectionChanged
        ' Uses the row index straight as a list index, which holds only while RefreshList adds
        ' items in WorkingCheatList order.
        AddHandler lvCheats.ItemChecked, Sub(s, e) WorkingCheatList(e.Item.Index).IsEnabled = e.Item.Checked

        ' Side buttons stack in one column 35 pixels apart, starting at y = 12, so the eighth one
        ' (Search) lands at 12 + 35 * 7 = 257.
        Dim btnX As Integer = 490
        Dim btnY As Integer = 12
        Dim btnSpacing As Integer = 35

        btnAdd = CreateButton("Add", btnX, btnY)
        btnUpdate = CreateButton("Update", btnX, btnY + btnSpacing)
        btnClear = CreateButton("Clear", btnX, btnY + btnSpacing * 2)
        btnDelete = CreateButton("Delete", btnX, btnY + btnSpacing * 3)
        btnRemoveAll = CreateButton("Remove All", btnX, btnY + btnSpacing * 4)
        btnExport = CreateButton("Export Cheats", btnX, btnY + btnSpacing * 5)
        btnImport = CreateButton("Import Cheats", btnX, btnY + btnSpacing * 6)
        btnSearchDatabase = CreateButton("Search", btnX, btnY + btnSpacing * 7)
        btnSearchDatabase.Size = New System.Drawing.Size(110, 28)

        lblCode = New System.Windows.Forms.Label()
        lblCode.Text = "Enter Cheat Code (e.g., 7E0012 00FF):"
        lblCode.Location = New System.Drawing.Point(12, 268)
        lblCode.AutoSize = True

        txtCode = New System.Windows.Forms.TextBox()
        txtCode.Location = New System.Drawing.Point(12, 288)
        txtCode.Size = New System.Drawing.Size(465, 23)
        txtCode.Font = New System.Drawing.Font("Consolas", 9)

        lblDesc = New System.Windows.Forms.Label()
        lblDesc.Text = "Cheat Description:"
        lblDesc.Location = New System.Drawing.Point(12, 318)
        lblDesc.AutoSize = True

        txtDesc = New System.Windows.Forms.TextBox()
        txtDesc.Location = New System.Drawing.Point(12, 338)
        txtDesc.Size = New System.Drawing.Size(465, 23)

        btnOK = New System.Windows.Forms.Button()
        btnOK.Text = "OK"
        btnOK.Location = New System.Drawing.Point(382, 395)
        btnOK.Size = New System.Drawing.Size(95, 28)

        btnCancel = New System.Windows.Forms.Button()
        btnCancel.Text = "Cancel"
        btnCancel.Location = New System.Drawing.Point(490, 395)
        btnCancel.Size = New System.Drawing.Size(110, 28)

        AddHandler btnAdd.Click, AddressOf AddClicked
        AddHandler btnUpdate.Click, AddressOf UpdateClicked
        AddHandler btnClear.Click, AddressOf ClearClicked
        AddHandler btnDelete.Click, AddressOf DeleteClicked
        AddHandler btnRemoveAll.Click, AddressOf RemoveAllClicked
        AddHandler btnExport.Click, AddressOf ExportClicked
        AddHandler btnImport.Click, AddressOf ImportClicked
        AddHandler btnSearchDatabase.Click, AddressOf SearchDatabaseClicked

        AddHandler btnOK.Click, AddressOf OKClicked
        ' Cancel only closes the form and never sets DialogResult to OK. Edits already made to
        ' WorkingCheatList stay in it, so the caller has to check the dialog result before using
        ' GetUpdatedCheats.
        AddHandler btnCancel.Click, Sub() Me.Close()

        Me.Controls.AddRange({lvCheats, btnAdd, btnUpdate, btnClear, btnDelete, btnRemoveAll, btnExport, btnImport, btnSearchDatabase,
                              lblCode, txtCode, lblDesc, txtDesc, btnOK, btnCancel})
    End Sub

    Private Function CreateButton(btnText As String, x As Integer, y As Integer) As System.Windows.Forms.Button
        Dim b As New System.Windows.Forms.Button()
        b.Text = btnText
        b.Location = New System.Drawing.Point(x, y)
        b.Size = New System.Drawing.Size(110, 28)
        Return b
    End Function

    ''' <summary>
    ''' Rebuilds every row from WorkingCheatList: column one is CodeString, column two is Name, and
    ''' the checkbox is IsEnabled. Clearing the items also drops any selection.
    ''' </summary>
    Private Sub RefreshList()
        lvCheats.Items.Clear()
        For Each cheat In WorkingCheatList
            Dim item As New System.Windows.Forms.ListViewItem(cheat.CodeString)
            item.SubItems.Add(cheat.Name)
            item.Checked = cheat.IsEnabled
            lvCheats.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Loads the first selected cheat into the text boxes for editing. When the selection becomes
    ''' empty, the boxes keep their last text.
    ''' </summary>
    Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
        If lvCheats.SelectedIndices.Count > 0 Then
            Dim idx As Integer = lvCheats.SelectedIndices(0)
            txtCode.Text = WorkingCheatList(idx).CodeString
            txtDesc.Text = WorkingCheatList(idx).Name
        End If
    End Sub

    Private Sub ClearClicked(sender As Object, e As EventArgs)
        txtCode.Text = ""
        txtDesc.Text = ""
        ' Clearing the selection means a following Update or Delete does nothing until a row is
        ' picked again.
        lvCheats.SelectedIndices.Clear()
    End Sub

    ''' <summary>
    ''' Returns True only when both the offset and the value bytes parse. For example, "7E0012 00FF"
    ''' gives addr = &amp;H12 and val = {&amp;H00, &amp;HFF}. On False, addr may already have been
    ''' set, so callers ignore both outputs.
    ''' </summary>
    Private Function ParseCodeInput(input As String, ByRef addr As Integer, ByRef val As Byte()) As Boolean
        Try
            ' Dashes become spaces, so "7E0012-00FF" splits the same way as "7E0012 00FF".
            Dim cleaned As String = input.Trim().Replace("-", " ")
            Dim Parts() As String = cleaned.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

            Dim addrStr As String = ""
            Dim valStr As String = ""

            ' Needs at least two tokens: the address and the value. Any tokens after the second
            ' are ignored.
            If Parts.Length >= 2 Then
                addrStr = Parts(0)
                valStr = Parts(1)
            Else
                Return False
            End If

            Dim rawAddr As UInteger
            If Not UInteger.TryParse(addrStr, Globalization.NumberStyles.HexNumber, Nothing, rawAddr) Then Return False

            ' A bank 7E address keeps only its low 16 bits, so 7E0012 becomes &H0012. A bare
            ' number below &H20000 is taken as the offset itself. Anything else is rejected,
            ' including 7F0012, since &H7F0012 is neither bank 7E nor below &H20000.
            If (rawAddr And &HFF0000UI) = &H7E0000UI Then
                addr = CInt(rawAddr And &HFFFFUI)
            ElseIf rawAddr < &H20000UI Then
                addr = CInt(rawAddr)
            Else
                Return False
            End If

            If addr < 0 OrElse addr >= &H20000 Then Return False

            If valStr.Length = 0 Then valStr = "00"
            ' An odd-length value gets a leading zero so it splits into whole bytes: "5" becomes
            ' "05", and "123" becomes "0123", which gives {&H01, &H23}.
            If valStr.Length Mod 2 <> 0 Then valStr = "0" & valStr

            Dim tempBytes As New List(Of Byte)
            ' Reads two hex digits per byte, left to right. A non-hex pair such as "ZZ" makes
            ' Convert.ToByte throw, and the Catch below returns False.
            For i As Integer = 0 To valStr.Length - 1 Step 2
                tempBytes.Add(Convert.ToByte(valStr.Substring(i, 2), 16))
            Next

            val = tempBytes.ToArray()
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function FormatCode(addr As Integer, val As Byte()) As String
        ' The stored code is rebuilt from the parsed values. BitConverter gives "00-FF" and the
        ' dashes are removed, so "7e0012-00ff" is saved as "7E0012 00FF". An offset of &H10000 or
        ' more keeps the bare form that ParseCodeInput reads back, so "1f000 5" is saved as "1F000 05".
        Return If(addr < &H10000, "7E" & addr.ToString("X4"), addr.ToString("X5")) & " " & BitConverter.ToString(val).Replace("-", "")
    End Function

    ''' <summary>
    ''' Parses the code box, stores the normalized string from FormatCode instead of the raw text,
    ''' and appends the new cheat at the end with IsEnabled True. It then rebuilds the list and
    ''' empties the inputs. On a parse error it shows a message and leaves the list unchanged.
    ''' </summary>
    Private Sub AddClicked(sender As Object, e As EventArgs)
        Dim parsedAddr As Integer
        Dim parsedVal() As Byte = Nothing

        If Not ParseCodeInput(txtCode.Text, parsedAddr, parsedVal) Then
            MessageBox.Show("Invalid Code Format! Example format: 7E0012 00FF", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim displayCode As String = FormatCode(parsedAddr, parsedVal)
        ' A blank or whitespace-only description is saved as "Untitled Cheat".
        Dim displayName As String = If(String.IsNullOrWhiteSpace(txtDesc.Text), "Untitled Cheat", txtDesc.Text)

        Dim newCheat As New CheatCode()
        newCheat.Name = displayName
        newCheat.CodeString = displayCode
        newCheat.Address = parsedAddr
        newCheat.Value = parsedVal
        newCheat.IsEnabled = True

        WorkingCheatList.Add(newCheat)
        RefreshList()
        ClearClicked(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rewrites the first selected cheat in place and keeps its IsEnabled state. With no selection
    ''' it does nothing and shows no message. RefreshList then recreates the rows, so the selection
    ''' is gone afterwards while the text boxes still hold the edited text.
    ''' </summary>
    Private Sub UpdateClicked(sender As Object, e As EventArgs)
        If lvCheats.SelectedIndices.Count > 0 Then
            Dim targetAddr As Integer
            Dim targetVal() As Byte = Nothing

            If Not ParseCodeInput(txtCode.Text, targetAddr, targetVal) Then
                MessageBox.Show("Invalid Code Format!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim displayCode As String = FormatCode(targetAddr, targetVal)

            Dim idx As Integer = lvCheats.SelectedIndices(0)
            WorkingCheatList(idx).Name = If(String.IsNullOrWhiteSpace(txtDesc.Text), "Untitled Cheat", txtDesc.Text)
            WorkingCheatList(idx).CodeString = displayCode
            WorkingCheatList(idx).Address = targetAddr
            WorkingCheatList(idx).Value = targetVal

            RefreshList()
        End If
    End Sub

    ''' <summary>
    ''' Removes the first selected cheat. Later cheats move down one index, and RefreshList rebuilds
    ''' the rows so each row still matches its list index.
    ''' </summary>
    Private Sub DeleteClicked(sender As Object, e As EventArgs)
        If lvCheats.SelectedIndices.Count > 0 Then
            WorkingCheatList.RemoveAt(lvCheats.SelectedIndices(0))
            RefreshList()
            ClearClicked(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Clears every cheat only after the user answers Yes. Any other answer leaves the list as it
    ''' is.
    ''' </summary>
    Private Sub RemoveAllClicked(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure you want to remove all cheats?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            WorkingCheatList.Clear()
            RefreshList()
            ClearClicked(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Writes a "cheats = N" header, then a name line, a code line and an enable line for each
    ''' cheat, numbered from 0 in list order, with a blank line after each group. For example, cheat
    ''' 0 becomes: cheat0_name = "Inf Lives", cheat0_code = "7E0012 00FF", cheat0_enable = true.
    ''' </summary>
    Private Sub ExportClicked(sender As Object, e As EventArgs)
        Using sfd As New System.Windows.Forms.SaveFileDialog()
            sfd.Title = "Export Cheat File (.cht)"
            sfd.Filter = "Cheat Files (*.cht)|*.cht|Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
            sfd.FileName = "game.cht"
            If sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Try
                    Dim lines As New List(Of String)
                    lines.Add("cheats = " & WorkingCheatList.Count.ToString())
                    lines.Add("")
                    For i As Integer = 0 To WorkingCheatList.Count - 1
                        Dim cheat As CheatCode = WorkingCheatList(i)
                        lines.Add(String.Format("cheat{0}_name = ""{1}""", i, cheat.Name))
                        lines.Add(String.Format("cheat{0}_code = ""{1}""", i, cheat.CodeString))
                        ' Boolean.ToString gives "True" or "False". Lowering it writes "true" or
                        ' "false", which Boolean.TryParse reads back on import.
                        lines.Add(String.Format("cheat{0}_enable = {1}", i, cheat.IsEnabled.ToString().ToLower()))
                        lines.Add("")
                    Next
                    System.IO.File.WriteAllLines(sfd.FileName, lines)
                    MessageBox.Show("Cheats successfully exported to .cht file!", "Export Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Failed to export .cht file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds the file's cheats after the existing ones rather than replacing them. Entries are
    ''' grouped by the number in each key, and a cheat is added only if its code parses.
    ''' </summary>
    Private Sub ImportClicked(sender As Object, e As EventArgs)
        Using ofd As New System.Windows.Forms.OpenFileDialog()
            ofd.Title = "Import Cheat File (.cht)"
            ofd.Filter = "Cheat Files (*.cht)|*.cht|Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Try
                    Dim fileLines() As String = System.IO.File.ReadAllLines(ofd.FileName)
                    Dim tempDict As New Dictionary(Of Integer, CheatCode)

                    For Each line In fileLines
                        line = line.Trim()
                        ' The "cheats = N" header is skipped, so the count written in the file is
                        ' never used. The number of entries comes from the keys themselves.
                        If String.IsNullOrEmpty(line) OrElse line.StartsWith("cheats") Then Continue For

                        Dim Parts() As String = line.Split("="c)
                        ' A line is used only if it has exactly one "=", so a value that contains
                        ' "=" drops the whole line.
                        If Parts.Length = 2 Then
                            Dim keyName As String = Parts(0).Trim().ToLower()
                            Dim valName As String = Parts(1).Trim().Trim(""""c)

                            Dim underscoreIndex As Integer = keyName.IndexOf("_"c)
                            ' The index is read from position 5 up to the first underscore, so
                            ' "cheat12_code" gives "12". The first five characters are not checked
                            ' against "cheat"; only their position matters.
                            If underscoreIndex > 5 Then
                                Dim indexStr As String = keyName.Substring(5, underscoreIndex - 5)
                                Dim parsedIndex As Integer
                                If Integer.TryParse(indexStr, parsedIndex) Then
                                    ' The first key seen for an index creates the entry with
                                    ' defaults (Name "Untitled", empty code, enabled). Later keys
                                    ' for that index overwrite single fields, and a repeated key
                                    ' keeps its last value.
                                    If Not tempDict.ContainsKey(parsedIndex) Then tempDict(parsedIndex) = New CheatCode With {.Name = "Untitled", .CodeString = "", .IsEnabled = True}
                                    If keyName.EndsWith("_name") Then
                                        tempDict(parsedIndex).Name = valName
                                    ElseIf keyName.EndsWith("_code") Then
                                        tempDict(parsedIndex).CodeString = valName
                                    ElseIf keyName.EndsWith("_enable") Then
                                        Dim enableState As Boolean = True
                                        ' If TryParse cannot read the text (for example "1"), it
                                        ' sets enableState to False. So an unreadable value
                                        ' disables the cheat instead of keeping the True default.
                                        Boolean.TryParse(valName, enableState)
                                        tempDict(parsedIndex).IsEnabled = enableState
                                    End If
                                End If
                            End If
                        End If
                    Next

                    Dim importedCount As Integer = 0
                    ' Cheats are added in ascending index order, and gaps in the numbering are
                    ' fine. Entries with no code, or whose code fails ParseCodeInput, are left out
                    ' without a message and do not count toward importedCount.
                    For Each kvp In tempDict.OrderBy(Function(x) x.Key)
                        Dim cheat As CheatCode = kvp.Value
                        If Not String.IsNullOrEmpty(cheat.CodeString) Then
                            Dim parsedAddr As Integer
                            Dim parsedVal() As Byte = Nothing

                            If ParseCodeInput(cheat.CodeString, parsedAddr, parsedVal) Then
                                cheat.Address = parsedAddr
                                cheat.Value = parsedVal
                                ' The code string is kept as written in the file, not rebuilt into
                                ' the form used by Add and Update.
                                WorkingCheatList.Add(cheat)
                                importedCount += 1
                            End If
                        End If
                    Next

                    RefreshList()
                    MessageBox.Show($"Successfully imported {importedCount} cheat(s) from .cht file!", "Import Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Failed to import .cht file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only shows a message. The cheat list is not changed.
    ''' </summary>
    Private Sub SearchDatabaseClicked(sender As Object, e As EventArgs)
        MessageBox.Show("Database search feature coming soon!", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Copies every row's checkbox into IsEnabled, marks the dialog result OK and closes. Callers
    ''' then read the list through GetUpdatedCheats.
    ''' </summary>
    Private Sub OKClicked(sender As Object, e As EventArgs)
        ' Item i maps to WorkingCheatList(i) because RefreshList adds items in list order.
        ' Checkbox changes are copied back to IsEnabled as they happen, and again here.
        For i As Integer = 0 To lvCheats.Items.Count - 1
            WorkingCheatList(i).IsEnabled = lvCheats.Items(i).Checked
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns the working list itself, not a copy, so later changes by the caller affect this
    ''' form's list too.
    ''' </summary>
    Public Function GetUpdatedCheats() As List(Of CheatCode)
        Return WorkingCheatList
    End Function
End Class
