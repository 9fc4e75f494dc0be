<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGlobalSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkKeepTrafficLog = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTrafficLogFolder = New System.Windows.Forms.TextBox()
        Me.btnBrowseFolder = New System.Windows.Forms.Button()
        Me.chkSaveAcks = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudKeepLogs = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboLogLevel = New System.Windows.Forms.ComboBox()
        Me.chkRestrictCPU = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboPriority = New System.Windows.Forms.ComboBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        CType(Me.nudKeepLogs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkKeepTrafficLog
        '
        Me.chkKeepTrafficLog.AutoSize = True
        Me.chkKeepTrafficLog.Location = New System.Drawing.Point(12, 12)
        Me.chkKeepTrafficLog.Name = "chkKeepTrafficLog"
        Me.chkKeepTrafficLog.TabIndex = 0
        Me.chkKeepTrafficLog.Text = "Keep a traffic log"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Traffic logs folder"
        '
        'txtTrafficLogFolder
        '
        Me.txtTrafficLogFolder.Location = New System.Drawing.Point(210, 39)
        Me.txtTrafficLogFolder.Name = "txtTrafficLogFolder"
        Me.txtTrafficLogFolder.Size = New System.Drawing.Size(210, 20)
        Me.txtTrafficLogFolder.TabIndex = 1
        '
        'btnBrowseFolder
        '
        Me.btnBrowseFolder.Location = New System.Drawing.Point(426, 37)
        Me.btnBrowseFolder.Name = "btnBrowseFolder"
        Me.btnBrowseFolder.Size = New System.Drawing.Size(30, 24)
        Me.btnBrowseFolder.TabIndex = 2
        Me.btnBrowseFolder.Text = "..."
        '
        'chkSaveAcks
        '
        Me.chkSaveAcks.AutoSize = True
        Me.chkSaveAcks.Location = New System.Drawing.Point(12, 72)
        Me.chkSaveAcks.Name = "chkSaveAcks"
        Me.chkSaveAcks.TabIndex = 3
        Me.chkSaveAcks.Text = "Log the HL7 acknowledgements"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Purge log files older than (days)"
        '
        'nudKeepLogs
        '
        Me.nudKeepLogs.Location = New System.Drawing.Point(210, 101)
        Me.nudKeepLogs.Maximum = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.nudKeepLogs.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudKeepLogs.Name = "nudKeepLogs"
        Me.nudKeepLogs.Size = New System.Drawing.Size(80, 20)
        Me.nudKeepLogs.TabIndex = 4
        Me.nudKeepLogs.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 134)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "System log level"
        '
        'cboLogLevel
        '
        Me.cboLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLogLevel.Items.AddRange(New Object() {"None", "Simple (startup, shutdown and errors)", "Maximum (HL7 message data is logged)"})
        Me.cboLogLevel.Location = New System.Drawing.Point(210, 131)
        Me.cboLogLevel.Name = "cboLogLevel"
        Me.cboLogLevel.Size = New System.Drawing.Size(246, 21)
        Me.cboLogLevel.TabIndex = 5
        '
        'chkRestrictCPU
        '
        Me.chkRestrictCPU.AutoSize = True
        Me.chkRestrictCPU.Location = New System.Drawing.Point(12, 164)
        Me.chkRestrictCPU.Name = "chkRestrictCPU"
        Me.chkRestrictCPU.TabIndex = 6
        Me.chkRestrictCPU.Text = "Restrict the listeners' CPU use"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 196)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Process priority"
        '
        'cboPriority
        '
        Me.cboPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPriority.Items.AddRange(New Object() {"Normal", "Above Normal", "High", "Real Time"})
        Me.cboPriority.Location = New System.Drawing.Point(210, 193)
        Me.cboPriority.Name = "cboPriority"
        Me.cboPriority.Size = New System.Drawing.Size(160, 21)
        Me.cboPriority.TabIndex = 7
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(300, 232)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 26)
        Me.OK_Button.TabIndex = 8
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(381, 232)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 26)
        Me.Cancel_Button.TabIndex = 9
        Me.Cancel_Button.Text = "Cancel"
        '
        'frmGlobalSettings
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(468, 270)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkKeepTrafficLog, Me.Label1, Me.txtTrafficLogFolder, Me.btnBrowseFolder, Me.chkSaveAcks, Me.Label2, Me.nudKeepLogs, Me.Label3, Me.cboLogLevel, Me.chkRestrictCPU, Me.Label4, Me.cboPriority, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGlobalSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Global Settings"
        CType(Me.nudKeepLogs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkKeepTrafficLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTrafficLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseFolder As System.Windows.Forms.Button
    Friend WithEvents chkSaveAcks As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nudKeepLogs As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboLogLevel As System.Windows.Forms.ComboBox
    Friend WithEvents chkRestrictCPU As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboPriority As System.Windows.Forms.ComboBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
