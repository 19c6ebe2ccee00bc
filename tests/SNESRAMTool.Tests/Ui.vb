Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's windows as a user would: pumps messages, raises input events and
''' answers the modal windows that a step opens.
''' </summary>
Public Module Ui
    Public Sub Pump(milliseconds As Integer)
        Dim until As Date = Date.Now.AddMilliseconds(milliseconds)
        Do While Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Calls a control's protected On... method, as the input it stands for would.</summary>
    Public Sub Raise(target As Control, onMethod As String, e As EventArgs)
        target.GetType().GetMethod(onMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public,
                                   Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    Public Function PrivateField(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    ''' <summary>The modal windows answered so far, by this call or by one it runs inside.</summary>
    Private ReadOnly handled As New HashSet(Of Form)

    ''' <summary>
    ''' Runs a step and gives each modal window it opens, in turn, the next answer (a window with
    ''' no answer left is closed). Returns each window's caption and message.
    ''' </summary>
    Public Function Modals(stepAction As Action, ParamArray answers() As Action(Of Form)) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible AndAlso Not handled.Contains(x)).ToList()
                    handled.Add(f)
                    Dim message = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    seen.Add(f.Text & ": " & If(message?.GetValue(f), String.Join(" ", f.Controls.Cast(Of Control)().Where(Function(c) TypeOf c Is Label OrElse TypeOf c Is TextBox).Select(Function(c) c.Text))))
                    Dim index As Integer = seen.Count - 1
                    If index < answers.Length Then answers(index)(f) Else f.Close()
                Next
            End Sub
        timer.Start()
        Try
            stepAction()
            Pump(100)
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Answers an input box or a file dialog with text and confirms it.</summary>
    Public Function Enter(text As String) As Action(Of Form)
        Return Sub(f)
                   Dim box As Control = f.Controls.OfType(Of TextBox)().FirstOrDefault()
                   ' A file dialog's file name box is the combo box that lists no file types.
                   If box Is Nothing Then box = f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso
                       Not c.Items.Cast(Of Object)().Any(Function(i) i.ToString().Contains("*.")))
                   box.Text = text
                   f.Controls.OfType(Of Button)().First(Function(b) {"OK", "Open", "Save"}.Contains(b.Text)).PerformClick()
               End Sub
    End Function

    Public Function ShownForm1() As Form1
        Dim form As New Form1()
        form.Show()
        Pump(100)
        Return form
    End Function

    Public Function AttachedForm1() As Form1
        Dim form = ShownForm1()
        form.ButtonRefreshProcs.PerformClick()
        Assert.Equal("snes9x-x64.exe", form.ComboBoxProcesses.SelectedItem)
        Assert.Empty(Modals(Sub() form.ButtonAttach.PerformClick()))
        Pump(300)
        Return form
    End Function

    Public Function Cell(form As Form1, offset As Integer) As DataGridViewCell
        Return form.DataGridViewHex.Rows(offset \ 16).Cells(offset Mod 16 + 1)
    End Function

    ''' <summary>The first row shown below the column headers.</summary>
    Public Function FirstShownRow(grid As DataGridView) As Integer
        Return grid.HitTest(1, grid.ColumnHeadersHeight + 1).RowIndex
    End Function
End Module

''' <summary>Starts the emulator stand-in from stubs/ and stops it; Probe reads and writes its work RAM.</summary>
Public Class Emulator
    Implements IDisposable

    Public ReadOnly Process As Process
    Public ReadOnly Probe As New SnesMemory()

    Public Sub New()
        Dim folder As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.Directory.Exists(IO.Path.Combine(folder.FullName, "stubs"))
            folder = folder.Parent
        Loop
        Process = Process.Start(New ProcessStartInfo(IO.Path.Combine(folder.FullName, "stubs", "snes9x-x64")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Process.StandardOutput.ReadLine()
        Probe.AttachById(Process.Id)
        Probe.WramBaseAddress = New IntPtr(5380840484)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        Process.WaitForExit()
    End Sub
End Class
