Partial Class Form1
	Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCommunication = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFirmwareUpgrade = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetDateTime = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSupportSite = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsslStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tss_UserPrompt = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tabDTMF = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DataGridViewOutput = New System.Windows.Forms.DataGridView()
        Me.clmOutput = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.clmInitState = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmFunction = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmPulseDurration = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmWaitForInput = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmMaxInputDelay = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmErrorMessage = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.clmDTMF = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DataGridViewInput = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column8 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Column13 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.cmbInterDigit = New System.Windows.Forms.ComboBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.lblFirmwareVersion = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.lblHardwareVersion = New System.Windows.Forms.Label()
        Me.btnRead = New System.Windows.Forms.Button()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstEventLog = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsb_ReadLog = New System.Windows.Forms.ToolStripButton()
        Me.tsb_toText = New System.Windows.Forms.ToolStripButton()
        Me.srlPort = New System.IO.Ports.SerialPort(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.tabDTMF.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.DataGridViewOutput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuCommunication, Me.mnuAbout})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1000, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuSave, Me.mnuPrint})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(152, 22)
        Me.mnuOpen.Text = "&Open"
        '
        'mnuSave
        '
        Me.mnuSave.Name = "mnuSave"
        Me.mnuSave.Size = New System.Drawing.Size(152, 22)
        Me.mnuSave.Text = "&Save"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(152, 22)
        Me.mnuPrint.Text = "&Print"
        '
        'mnuCommunication
        '
        Me.mnuCommunication.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFirmwareUpgrade, Me.mnuSetDateTime})
        Me.mnuCommunication.Name = "mnuCommunication"
        Me.mnuCommunication.Size = New System.Drawing.Size(106, 20)
        Me.mnuCommunication.Text = "&Communication"
        '
        'mnuFirmwareUpgrade
        '
        Me.mnuFirmwareUpgrade.Name = "mnuFirmwareUpgrade"
        Me.mnuFirmwareUpgrade.Size = New System.Drawing.Size(172, 22)
        Me.mnuFirmwareUpgrade.Text = "&Firmware Upgrade"
        '
        'mnuSetDateTime
        '
        Me.mnuSetDateTime.Name = "mnuSetDateTime"
        Me.mnuSetDateTime.Size = New System.Drawing.Size(172, 22)
        Me.mnuSetDateTime.Text = "Set &Date/Time"
        '
        'mnuAbout
        '
        Me.mnuAbout.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSupportSite})
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(52, 20)
        Me.mnuAbout.Text = "&About"
        '
        'mnuSupportSite
        '
        Me.mnuSupportSite.Name = "mnuSupportSite"
        Me.mnuSupportSite.Size = New System.Drawing.Size(152, 22)
        Me.mnuSupportSite.Text = "&Support Site"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsslStatus, Me.tss_UserPrompt})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 588)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1000, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsslStatus
        '
        Me.tsslStatus.Name = "tsslStatus"
        Me.tsslStatus.Size = New System.Drawing.Size(120, 17)
        Me.tsslStatus.Text = "Status: Disconnected"
        '
        'tss_UserPrompt
        '
        Me.tss_UserPrompt.Name = "tss_UserPrompt"
        Me.tss_UserPrompt.Size = New System.Drawing.Size(0, 17)
        '
        'tabDTMF
        '
        Me.tabDTMF.Controls.Add(Me.TabPage1)
        Me.tabDTMF.Controls.Add(Me.TabPage2)
        Me.tabDTMF.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabDTMF.Location = New System.Drawing.Point(0, 24)
        Me.tabDTMF.Name = "tabDTMF"
        Me.tabDTMF.SelectedIndex = 0
        Me.tabDTMF.Size = New System.Drawing.Size(1000, 564)
        Me.tabDTMF.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.DataGridViewOutput)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.DataGridViewInput)
        Me.TabPage1.Controls.Add(Me.Label22)
        Me.TabPage1.Controls.Add(Me.cmbInterDigit)
        Me.TabPage1.Controls.Add(Me.Label23)
        Me.TabPage1.Controls.Add(Me.lblFirmwareVersion)
        Me.TabPage1.Controls.Add(Me.Label24)
        Me.TabPage1.Controls.Add(Me.lblHardwareVersion)
        Me.TabPage1.Controls.Add(Me.btnRead)
        Me.TabPage1.Controls.Add(Me.btnWrite)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(992, 538)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Parameters"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Outputs"
        '
        'DataGridViewOutput
        '
        Me.DataGridViewOutput.AllowUserToAddRows = False
        Me.DataGridViewOutput.AllowUserToDeleteRows = False
        Me.DataGridViewOutput.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewOutput.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.clmOutput, Me.clmInitState, Me.clmFunction, Me.clmPulseDurration, Me.clmWaitForInput, Me.clmMaxInputDelay, Me.clmErrorMessage, Me.clmDTMF})
        Me.DataGridViewOutput.Location = New System.Drawing.Point(8, 24)
        Me.DataGridViewOutput.Name = "DataGridViewOutput"
        Me.DataGridViewOutput.RowHeadersVisible = False
        Me.DataGridViewOutput.Size = New System.Drawing.Size(976, 232)
        Me.DataGridViewOutput.TabIndex = 1
        '
        'clmOutput
        '
        Me.clmOutput.HeaderText = "Output"
        Me.clmOutput.Name = "clmOutput"
        Me.clmOutput.ReadOnly = True
        Me.clmOutput.Width = 60
        '
        'clmInitState
        '
        Me.clmInitState.HeaderText = "Initial State"
        Me.clmInitState.Name = "clmInitState"
        '
        'clmFunction
        '
        Me.clmFunction.HeaderText = "Function"
        Me.clmFunction.Name = "clmFunction"
        '
        'clmPulseDurration
        '
        Me.clmPulseDurration.HeaderText = "Pulse Duration (ms)"
        Me.clmPulseDurration.Name = "clmPulseDurration"
        Me.clmPulseDurration.Width = 130
        '
        'clmWaitForInput
        '
        Me.clmWaitForInput.HeaderText = "Wait For Input"
        Me.clmWaitForInput.Name = "clmWaitForInput"
        Me.clmWaitForInput.Width = 110
        '
        'clmMaxInputDelay
        '
        Me.clmMaxInputDelay.HeaderText = "Max Input Delay (ms)"
        Me.clmMaxInputDelay.Name = "clmMaxInputDelay"
        Me.clmMaxInputDelay.Width = 140
        '
        'clmErrorMessage
        '
        Me.clmErrorMessage.HeaderText = "Error Message"
        Me.clmErrorMessage.Name = "clmErrorMessage"
        Me.clmErrorMessage.Width = 110
        '
        'clmDTMF
        '
        Me.clmDTMF.HeaderText = "DTMF Code"
        Me.clmDTMF.Name = "clmDTMF"
        Me.clmDTMF.Width = 200
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 262)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Inputs"
        '
        'DataGridViewInput
        '
        Me.DataGridViewInput.AllowUserToAddRows = False
        Me.DataGridViewInput.AllowUserToDeleteRows = False
        Me.DataGridViewInput.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewInput.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.Column5, Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12, Me.Column13})
        Me.DataGridViewInput.Location = New System.Drawing.Point(8, 280)
        Me.DataGridViewInput.Name = "DataGridViewInput"
        Me.DataGridViewInput.RowHeadersVisible = False
        Me.DataGridViewInput.Size = New System.Drawing.Size(976, 210)
        Me.DataGridViewInput.TabIndex = 3
        '
        'Column1
        '
        Me.Column1.HeaderText = "Input"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 50
        '
        'Column2
        '
        Me.Column2.HeaderText = "Function"
        Me.Column2.Name = "Column2"
        Me.Column2.Width = 140
        '
        'Column3
        '
        Me.Column3.HeaderText = "Active Level"
        Me.Column3.Name = "Column3"
        Me.Column3.Width = 90
        '
        'Column4
        '
        Me.Column4.HeaderText = "TB1-1"
        Me.Column4.Name = "Column4"
        Me.Column4.Width = 50
        '
        'Column5
        '
        Me.Column5.HeaderText = "TB1-2"
        Me.Column5.Name = "Column5"
        Me.Column5.Width = 50
        '
        'Column6
        '
        Me.Column6.HeaderText = "TB1-3"
        Me.Column6.Name = "Column6"
        Me.Column6.Width = 50
        '
        'Column7
        '
        Me.Column7.HeaderText = "TB1-4"
        Me.Column7.Name = "Column7"
        Me.Column7.Width = 50
        '
        'Column8
        '
        Me.Column8.HeaderText = "TB1-5"
        Me.Column8.Name = "Column8"
        Me.Column8.Width = 50
        '
        'Column9
        '
        Me.Column9.HeaderText = "TB1-6"
        Me.Column9.Name = "Column9"
        Me.Column9.Width = 50
        '
        'Column10
        '
        Me.Column10.HeaderText = "TB1-7"
        Me.Column10.Name = "Column10"
        Me.Column10.Width = 50
        '
        'Column11
        '
        Me.Column11.HeaderText = "TB1-8"
        Me.Column11.Name = "Column11"
        Me.Column11.Width = 50
        '
        'Column12
        '
        Me.Column12.HeaderText = "Message"
        Me.Column12.Name = "Column12"
        Me.Column12.Width = 90
        '
        'Column13
        '
        Me.Column13.HeaderText = "Repeat Delay (s)"
        Me.Column13.Name = "Column13"
        Me.Column13.Width = 120
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(8, 505)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(112, 13)
        Me.Label22.TabIndex = 4
        Me.Label22.Text = "Inter-digit Delay (sec.):"
        '
        'cmbInterDigit
        '
        Me.cmbInterDigit.FormattingEnabled = True
        Me.cmbInterDigit.Location = New System.Drawing.Point(140, 501)
        Me.cmbInterDigit.Name = "cmbInterDigit"
        Me.cmbInterDigit.Size = New System.Drawing.Size(80, 21)
        Me.cmbInterDigit.TabIndex = 5
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(250, 505)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(90, 13)
        Me.Label23.TabIndex = 6
        Me.Label23.Text = "Firmware Version:"
        '
        'lblFirmwareVersion
        '
        Me.lblFirmwareVersion.AutoSize = True
        Me.lblFirmwareVersion.Location = New System.Drawing.Point(350, 505)
        Me.lblFirmwareVersion.Name = "lblFirmwareVersion"
        Me.lblFirmwareVersion.Size = New System.Drawing.Size(0, 13)
        Me.lblFirmwareVersion.TabIndex = 7
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(420, 505)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(93, 13)
        Me.Label24.TabIndex = 8
        Me.Label24.Text = "Hardware Version:"
        '
        'lblHardwareVersion
        '
        Me.lblHardwareVersion.AutoSize = True
        Me.lblHardwareVersion.Location = New System.Drawing.Point(520, 505)
        Me.lblHardwareVersion.Name = "lblHardwareVersion"
        Me.lblHardwareVersion.Size = New System.Drawing.Size(0, 13)
        Me.lblHardwareVersion.TabIndex = 9
        '
        'btnRead
        '
        Me.btnRead.Location = New System.Drawing.Point(808, 499)
        Me.btnRead.Name = "btnRead"
        Me.btnRead.Size = New System.Drawing.Size(85, 27)
        Me.btnRead.TabIndex = 10
        Me.btnRead.Text = "Read"
        Me.btnRead.UseVisualStyleBackColor = True
        '
        'btnWrite
        '
        Me.btnWrite.Location = New System.Drawing.Point(899, 499)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(85, 27)
        Me.btnWrite.TabIndex = 11
        Me.btnWrite.Text = "Write"
        Me.btnWrite.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lstEventLog)
        Me.TabPage2.Controls.Add(Me.ToolStrip1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(992, 538)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Event Log"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lstEventLog
        '
        Me.lstEventLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        Me.lstEventLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstEventLog.FullRowSelect = True
        Me.lstEventLog.GridLines = True
        Me.lstEventLog.Location = New System.Drawing.Point(3, 28)
        Me.lstEventLog.Name = "lstEventLog"
        Me.lstEventLog.Size = New System.Drawing.Size(986, 507)
        Me.lstEventLog.TabIndex = 1
        Me.lstEventLog.UseCompatibleStateImageBehavior = False
        Me.lstEventLog.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Event ID"
        Me.ColumnHeader1.Width = 67
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Event Description"
        Me.ColumnHeader2.Width = 131
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Date/Time"
        Me.ColumnHeader3.Width = 145
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Additional Information"
        Me.ColumnHeader4.Width = 152
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Inputs/Outputs"
        Me.ColumnHeader5.Width = 113
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "EventString"
        Me.ColumnHeader6.Width = 127
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsb_ReadLog, Me.tsb_toText})
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 3)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(986, 25)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tsb_ReadLog
        '
        Me.tsb_ReadLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsb_ReadLog.Name = "tsb_ReadLog"
        Me.tsb_ReadLog.Size = New System.Drawing.Size(58, 22)
        Me.tsb_ReadLog.Text = "Read Log"
        '
        'tsb_toText
        '
        Me.tsb_toText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsb_toText.Name = "tsb_toText"
        Me.tsb_toText.Size = New System.Drawing.Size(72, 22)
        Me.tsb_toText.Text = "Save as Text"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 610)
        Me.Controls.Add(Me.tabDTMF)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.tabDTMF.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.DataGridViewOutput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents srlPort As System.IO.Ports.SerialPort
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lstEventLog As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCommunication As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFirmwareUpgrade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tabDTMF As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsb_ReadLog As System.Windows.Forms.ToolStripButton
    Friend WithEvents dlgSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ListView7 As System.Windows.Forms.ListView
    Friend WithEvents ListView8 As System.Windows.Forms.ListView
    Friend WithEvents TableLayoutPanel6 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SplitContainer5 As System.Windows.Forms.SplitContainer
    Friend WithEvents ListView11 As System.Windows.Forms.ListView
    Friend WithEvents ListView12 As System.Windows.Forms.ListView
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents lstDetails72 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader91 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader92 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lstDetails21 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader69 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader70 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader71 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader72 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lstDetails62 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader85 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader86 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lstDetails82 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader97 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader98 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lstDetails31 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader63 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader64 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader65 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader66 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents lblHardwareVersion As System.Windows.Forms.Label
    Friend WithEvents lblFirmwareVersion As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmbInterDigit As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents btnRead As System.Windows.Forms.Button
    Friend WithEvents btnWrite As System.Windows.Forms.Button

End Class
