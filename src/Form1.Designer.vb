<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        DataGridViewHex = New DataGridView()
        ComboBoxProcesses = New ComboBox()
        ButtonRefreshProcs = New Button()
        ButtonAttach = New Button()
        TimerRefresh = New Timer(components)
        TextBoxSearchValue = New TextBox()
        ButtonFirstScan = New Button()
        ButtonNextScan = New Button()
        ListBoxSearchResults = New ListBox()
        LabelSearchCount = New Label()
        ButtonGreaterThan = New Button()
        ButtonLessThan = New Button()
        ButtonUnknownValue = New Button()
        LabelByteInfo = New Label()
        GroupBoxDataSize = New GroupBox()
        RadioButton4 = New RadioButton()
        RadioButton3 = New RadioButton()
        RadioButton2 = New RadioButton()
        RadioButton1 = New RadioButton()
        MenuStrip1 = New MenuStrip()
        CheatsToolStripMenuItem = New ToolStripMenuItem()
        AboutToolStripMenuItem = New ToolStripMenuItem()
        CType(DataGridViewHex, ComponentModel.ISupportInitialize).BeginInit()
        GroupBoxDataSize.SuspendLayout()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' DataGridViewHex
        ' 
        DataGridViewHex.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewHex.Location = New Point(12, 186)
        DataGridViewHex.Name = "DataGridViewHex"
        DataGridViewHex.RowHeadersWidth = 51
        DataGridViewHex.Size = New Size(795, 424)
        DataGridViewHex.TabIndex = 0
        ' 
        ' ComboBoxProcesses
        ' 
        ComboBoxProcesses.FormattingEnabled = True
        ComboBoxProcesses.Location = New Point(12, 74)
        ComboBoxProcesses.Name = "ComboBoxProcesses"
        ComboBoxProcesses.Size = New Size(151, 28)
        ComboBoxProcesses.TabIndex = 1
        ' 
        ' ButtonRefreshProcs
        ' 
        ButtonRefreshProcs.Location = New Point(12, 39)
        ButtonRefreshProcs.Name = "ButtonRefreshProcs"
        ButtonRefreshProcs.Size = New Size(151, 29)
        ButtonRefreshProcs.TabIndex = 2
        ButtonRefreshProcs.Text = "Refresh"
        ButtonRefreshProcs.UseVisualStyleBackColor = True
        ' 
        ' ButtonAttach
        ' 
        ButtonAttach.Location = New Point(169, 39)
        ButtonAttach.Name = "ButtonAttach"
        ButtonAttach.Size = New Size(151, 29)
        ButtonAttach.TabIndex = 4
        ButtonAttach.Text = "Attach"
        ButtonAttach.UseVisualStyleBackColor = True
        ' 
        ' TimerRefresh
        ' 
        TimerRefresh.Interval = 200
        ' 
        ' TextBoxSearchValue
        ' 
        TextBoxSearchValue.Location = New Point(637, 40)
        TextBoxSearchValue.Name = "TextBoxSearchValue"
        TextBoxSearchValue.Size = New Size(126, 27)
        TextBoxSearchValue.TabIndex = 5
        ' 
        ' ButtonFirstScan
        ' 
        ButtonFirstScan.Location = New Point(326, 39)
        ButtonFirstScan.Name = "ButtonFirstScan"
        ButtonFirstScan.Size = New Size(130, 29)
        ButtonFirstScan.TabIndex = 6
        ButtonFirstScan.Text = "First Scan"
        ButtonFirstScan.UseVisualStyleBackColor = True
        ' 
        ' ButtonNextScan
        ' 
        ButtonNextScan.Location = New Point(462, 39)
        ButtonNextScan.Name = "ButtonNextScan"
        ButtonNextScan.Size = New Size(152, 29)
        ButtonNextScan.TabIndex = 7
        ButtonNextScan.Text = "Next Scan"
        ButtonNextScan.UseVisualStyleBackColor = True
        ' 
        ' ListBoxSearchResults
        ' 
        ListBoxSearchResults.FormattingEnabled = True
        ListBoxSearchResults.Location = New Point(813, 186)
        ListBoxSearchResults.Name = "ListBoxSearchResults"
        ListBoxSearchResults.Size = New Size(238, 424)
        ListBoxSearchResults.TabIndex = 8
        ' 
        ' LabelSearchCount
        ' 
        LabelSearchCount.AutoSize = True
        LabelSearchCount.Location = New Point(813, 163)
        LabelSearchCount.Name = "LabelSearchCount"
        LabelSearchCount.Size = New Size(100, 20)
        LabelSearchCount.TabIndex = 9
        LabelSearchCount.Text = " Search Count"
        ' 
        ' ButtonGreaterThan
        ' 
        ButtonGreaterThan.Location = New Point(326, 74)
        ButtonGreaterThan.Name = "ButtonGreaterThan"
        ButtonGreaterThan.Size = New Size(130, 29)
        ButtonGreaterThan.TabIndex = 10
        ButtonGreaterThan.Text = "Greater Than"
        ButtonGreaterThan.UseVisualStyleBackColor = True
        ' 
        ' ButtonLessThan
        ' 
        ButtonLessThan.Location = New Point(462, 74)
        ButtonLessThan.Name = "ButtonLessThan"
        ButtonLessThan.Size = New Size(152, 29)
        ButtonLessThan.TabIndex = 11
        ButtonLessThan.Text = "Less Than"
        ButtonLessThan.UseVisualStyleBackColor = True
        ' 
        ' ButtonUnknownValue
        ' 
        ButtonUnknownValue.Location = New Point(169, 73)
        ButtonUnknownValue.Name = "ButtonUnknownValue"
        ButtonUnknownValue.Size = New Size(151, 29)
        ButtonUnknownValue.TabIndex = 12
        ButtonUnknownValue.Text = "Unknown Value"
        ButtonUnknownValue.UseVisualStyleBackColor = True
        ' 
        ' LabelByteInfo
        ' 
        LabelByteInfo.AutoSize = True
        LabelByteInfo.Location = New Point(12, 163)
        LabelByteInfo.Name = "LabelByteInfo"
        LabelByteInfo.Size = New Size(85, 20)
        LabelByteInfo.TabIndex = 13
        LabelByteInfo.Text = "RAM Editor"
        ' 
        ' GroupBoxDataSize
        ' 
        GroupBoxDataSize.Controls.Add(RadioButton4)
        GroupBoxDataSize.Controls.Add(RadioButton3)
        GroupBoxDataSize.Controls.Add(RadioButton2)
        GroupBoxDataSize.Controls.Add(RadioButton1)
        GroupBoxDataSize.Location = New Point(813, 8)
        GroupBoxDataSize.Name = "GroupBoxDataSize"
        GroupBoxDataSize.Size = New Size(108, 152)
        GroupBoxDataSize.TabIndex = 14
        GroupBoxDataSize.TabStop = False
        GroupBoxDataSize.Text = "Data Size"
        ' 
        ' RadioButton4
        ' 
        RadioButton4.AutoSize = True
        RadioButton4.Checked = True
        RadioButton4.Location = New Point(6, 116)
        RadioButton4.Name = "RadioButton4"
        RadioButton4.Size = New Size(71, 24)
        RadioButton4.TabIndex = 3
        RadioButton4.TabStop = True
        RadioButton4.Text = "4 byte"
        RadioButton4.UseVisualStyleBackColor = True
        ' 
        ' RadioButton3
        ' 
        RadioButton3.AutoSize = True
        RadioButton3.Location = New Point(6, 86)
        RadioButton3.Name = "RadioButton3"
        RadioButton3.Size = New Size(71, 24)
        RadioButton3.TabIndex = 2
        RadioButton3.Text = "3 byte"
        RadioButton3.UseVisualStyleBackColor = True
        ' 
        ' RadioButton2
        ' 
        RadioButton2.AutoSize = True
        RadioButton2.Location = New Point(6, 56)
        RadioButton2.Name = "RadioButton2"
        RadioButton2.Size = New Size(71, 24)
        RadioButton2.TabIndex = 1
        RadioButton2.Text = "2 byte"
        RadioButton2.UseVisualStyleBackColor = True
        ' 
        ' RadioButton1
        ' 
        RadioButton1.AutoSize = True
        RadioButton1.Location = New Point(6, 26)
        RadioButton1.Name = "RadioButton1"
        RadioButton1.Size = New Size(71, 24)
        RadioButton1.TabIndex = 0
        RadioButton1.Text = "1 byte"
        RadioButton1.UseVisualStyleBackColor = True
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(20, 20)
        MenuStrip1.Items.AddRange(New ToolStripItem() {CheatsToolStripMenuItem, AboutToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(1176, 28)
        MenuStrip1.TabIndex = 15
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' CheatsToolStripMenuItem
        ' 
        CheatsToolStripMenuItem.Name = "CheatsToolStripMenuItem"
        CheatsToolStripMenuItem.Size = New Size(14, 24)
        CheatsToolStripMenuItem.Text = "Cheats"
        ' 
        ' AboutToolStripMenuItem
        ' 
        AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        AboutToolStripMenuItem.Size = New Size(64, 24)
        AboutToolStripMenuItem.Text = "About"
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(1176, 658)
        Controls.Add(GroupBoxDataSize)
        Controls.Add(LabelByteInfo)
        Controls.Add(ButtonUnknownValue)
        Controls.Add(ButtonLessThan)
        Controls.Add(ButtonGreaterThan)
        Controls.Add(LabelSearchCount)
        Controls.Add(ListBoxSearchResults)
        Controls.Add(ButtonNextScan)
        Controls.Add(ButtonFirstScan)
        Controls.Add(TextBoxSearchValue)
        Controls.Add(ButtonAttach)
        Controls.Add(ButtonRefreshProcs)
        Controls.Add(ComboBoxProcesses)
        Controls.Add(DataGridViewHex)
        Controls.Add(MenuStrip1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = MenuStrip1
        MaximizeBox = False
        Name = "Form1"
        Text = "SNES9x 1.63 x64 Memory Editor"
        CType(DataGridViewHex, ComponentModel.ISupportInitialize).EndInit()
        GroupBoxDataSize.ResumeLayout(False)
        GroupBoxDataSize.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents DataGridViewHex As System.Windows.Forms.DataGridView
    Friend WithEvents ComboBoxProcesses As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonRefreshProcs As System.Windows.Forms.Button
    Friend WithEvents ButtonAttach As System.Windows.Forms.Button
    Friend WithEvents TimerRefresh As System.Windows.Forms.Timer
    Friend WithEvents TextBoxSearchValue As System.Windows.Forms.TextBox
    Friend WithEvents ButtonFirstScan As System.Windows.Forms.Button
    Friend WithEvents ButtonNextScan As System.Windows.Forms.Button
    Friend WithEvents ListBoxSearchResults As System.Windows.Forms.ListBox
    Friend WithEvents LabelSearchCount As System.Windows.Forms.Label
    Friend WithEvents ButtonGreaterThan As System.Windows.Forms.Button
    Friend WithEvents ButtonLessThan As System.Windows.Forms.Button
    Friend WithEvents ButtonUnknownValue As System.Windows.Forms.Button
    Friend WithEvents LabelByteInfo As System.Windows.Forms.Label
    Friend WithEvents GroupBoxDataSize As GroupBox
    Friend WithEvents RadioButton4 As RadioButton
    Friend WithEvents RadioButton3 As RadioButton
    Friend WithEvents RadioButton2 As RadioButton
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents CheatsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
End Class
