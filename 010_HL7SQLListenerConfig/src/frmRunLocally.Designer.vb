<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRunLocally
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRunLocally))
        Me.Label13 = New System.Windows.Forms.Label()
        Me.RTF1 = New System.Windows.Forms.RichTextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DG1 = New System.Windows.Forms.DataGridView()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.ShowHeartbeatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HideHeartbeatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StartListenersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.StopListenersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CloseWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MyStatusTimer = New System.Windows.Forms.Timer(Me.components)
        Me.colProfileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colShortName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPortNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colReceived = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colACKSSent = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDisplayStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIsEnabled = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colThrottle = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colFileExtension = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colServiceInstance = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDataFolder = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colProfileID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(5, 4)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(102, 13)
        Me.Label13.TabIndex = 67
        Me.Label13.Text = "Event Trace Log"
        '
        'RTF1
        '
        Me.RTF1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.RTF1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.RTF1.ForeColor = System.Drawing.Color.Blue
        Me.RTF1.Location = New System.Drawing.Point(3, 20)
        Me.RTF1.Name = "RTF1"
        Me.RTF1.ReadOnly = True
        Me.RTF1.Size = New System.Drawing.Size(774, 219)
        Me.RTF1.TabIndex = 66
        Me.RTF1.TabStop = False
        Me.RTF1.Text = ""
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.Color.Blue
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 49)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.Color.White
        Me.SplitContainer1.Panel1.Controls.Add(Me.DG1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.BackColor = System.Drawing.Color.White
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label13)
        Me.SplitContainer1.Panel2.Controls.Add(Me.RTF1)
        Me.SplitContainer1.Size = New System.Drawing.Size(780, 411)
        Me.SplitContainer1.SplitterDistance = 165
        Me.SplitContainer1.TabIndex = 68
        '
        'DG1
        '
        Me.DG1.AllowUserToAddRows = False
        Me.DG1.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DG1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DG1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DG1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colProfileName, Me.colShortName, Me.colPortNumber, Me.colReceived, Me.colACKSSent, Me.colDisplayStatus, Me.colIsEnabled, Me.colThrottle, Me.colFileExtension, Me.colServiceInstance, Me.colDataFolder, Me.colProfileID})
        Me.DG1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DG1.Location = New System.Drawing.Point(0, 0)
        Me.DG1.Name = "DG1"
        Me.DG1.ReadOnly = True
        Me.DG1.RowHeadersVisible = False
        Me.DG1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DG1.Size = New System.Drawing.Size(780, 165)
        Me.DG1.TabIndex = 2
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1, Me.ToolStripSeparator2, Me.ToolStripButton2, Me.ToolStripSeparator5, Me.ToolStripDropDownButton1, Me.ToolStripSeparator1, Me.ToolStripButton3, Me.ToolStripSeparator6, Me.ToolStripButton4})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(780, 25)
        Me.ToolStrip1.TabIndex = 69
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.PlayHS
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(108, 22)
        Me.ToolStripButton1.Text = "Start Listener(s)"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.Enabled = False
        Me.ToolStripButton2.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.StopHS
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(108, 22)
        Me.ToolStripButton2.Text = "Stop Listener(s)"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowHeartbeatToolStripMenuItem, Me.HideHeartbeatToolStripMenuItem})
        Me.ToolStripDropDownButton1.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.PurpleMonitor32
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(29, 22)
        Me.ToolStripDropDownButton1.Text = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.ToolTipText = "Show / Hide Listener Heartbeat Events"
        '
        'ShowHeartbeatToolStripMenuItem
        '
        Me.ShowHeartbeatToolStripMenuItem.Name = "ShowHeartbeatToolStripMenuItem"
        Me.ShowHeartbeatToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.ShowHeartbeatToolStripMenuItem.Text = "Show Heartbeat"
        '
        'HideHeartbeatToolStripMenuItem
        '
        Me.HideHeartbeatToolStripMenuItem.Checked = True
        Me.HideHeartbeatToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.HideHeartbeatToolStripMenuItem.Name = "HideHeartbeatToolStripMenuItem"
        Me.HideHeartbeatToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.HideHeartbeatToolStripMenuItem.Text = "Hide Heartbeat"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton3.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.Help
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton3.Text = "ToolStripButton3"
        Me.ToolStripButton3.ToolTipText = "Online Help"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton4.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.Exit32
        Me.ToolStripButton4.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton4.Name = "ToolStripButton4"
        Me.ToolStripButton4.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton4.Text = "ToolStripButton4"
        Me.ToolStripButton4.ToolTipText = "Close Runtime Window"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(780, 24)
        Me.MenuStrip1.TabIndex = 70
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartListenersToolStripMenuItem, Me.ToolStripSeparator3, Me.StopListenersToolStripMenuItem, Me.ToolStripSeparator4, Me.CloseWindowToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'StartListenersToolStripMenuItem
        '
        Me.StartListenersToolStripMenuItem.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.PlayHS
        Me.StartListenersToolStripMenuItem.Name = "StartListenersToolStripMenuItem"
        Me.StartListenersToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.StartListenersToolStripMenuItem.Text = "Start Listener(s)"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(152, 6)
        '
        'StopListenersToolStripMenuItem
        '
        Me.StopListenersToolStripMenuItem.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.StopHS
        Me.StopListenersToolStripMenuItem.Name = "StopListenersToolStripMenuItem"
        Me.StopListenersToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.StopListenersToolStripMenuItem.Text = "Stop Listener(s)"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(152, 6)
        '
        'CloseWindowToolStripMenuItem
        '
        Me.CloseWindowToolStripMenuItem.Image = Global.HL7SQL_ListenerConfig.My.Resources.Resources.Exit32
        Me.CloseWindowToolStripMenuItem.Name = "CloseWindowToolStripMenuItem"
        Me.CloseWindowToolStripMenuItem.Size = New System.Drawing.Size(155, 22)
        Me.CloseWindowToolStripMenuItem.Text = "Close Window"
        '
        'MyStatusTimer
        '
        Me.MyStatusTimer.Interval = 5000
        '
        'colProfileName
        '
        Me.colProfileName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colProfileName.DataPropertyName = "PROFILENAME"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colProfileName.DefaultCellStyle = DataGridViewCellStyle2
        Me.colProfileName.HeaderText = "Profile Name"
        Me.colProfileName.MinimumWidth = 55
        Me.colProfileName.Name = "colProfileName"
        Me.colProfileName.ReadOnly = True
        Me.colProfileName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colProfileName.ToolTipText = "Profile Name"
        Me.colProfileName.Width = 109
        '
        'colShortName
        '
        Me.colShortName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colShortName.DataPropertyName = "SHORTNAME"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colShortName.DefaultCellStyle = DataGridViewCellStyle3
        Me.colShortName.HeaderText = "ID"
        Me.colShortName.MinimumWidth = 40
        Me.colShortName.Name = "colShortName"
        Me.colShortName.ReadOnly = True
        Me.colShortName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colShortName.ToolTipText = "Profile ID (Short Name)"
        Me.colShortName.Width = 45
        '
        'colPortNumber
        '
        Me.colPortNumber.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colPortNumber.DataPropertyName = "PORTNUMBER"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colPortNumber.DefaultCellStyle = DataGridViewCellStyle4
        Me.colPortNumber.HeaderText = "Port#"
        Me.colPortNumber.Name = "colPortNumber"
        Me.colPortNumber.ReadOnly = True
        Me.colPortNumber.Width = 65
        '
        'colReceived
        '
        Me.colReceived.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colReceived.DataPropertyName = "RECEIVED"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.NullValue = "0"
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colReceived.DefaultCellStyle = DataGridViewCellStyle5
        Me.colReceived.HeaderText = "Received"
        Me.colReceived.Name = "colReceived"
        Me.colReceived.ReadOnly = True
        Me.colReceived.Width = 85
        '
        'colACKSSent
        '
        Me.colACKSSent.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colACKSSent.DataPropertyName = "ACKS"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.NullValue = "0"
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colACKSSent.DefaultCellStyle = DataGridViewCellStyle6
        Me.colACKSSent.HeaderText = "Acks"
        Me.colACKSSent.Name = "colACKSSent"
        Me.colACKSSent.ReadOnly = True
        Me.colACKSSent.Width = 59
        '
        'colDisplayStatus
        '
        Me.colDisplayStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDisplayStatus.DataPropertyName = "DISPLAYSTATUS"
        Me.colDisplayStatus.HeaderText = "Status"
        Me.colDisplayStatus.Name = "colDisplayStatus"
        Me.colDisplayStatus.ReadOnly = True
        Me.colDisplayStatus.Width = 68
        '
        'colIsEnabled
        '
        Me.colIsEnabled.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colIsEnabled.DataPropertyName = "ISENABLED"
        Me.colIsEnabled.HeaderText = "Enabled"
        Me.colIsEnabled.Name = "colIsEnabled"
        Me.colIsEnabled.ReadOnly = True
        Me.colIsEnabled.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colIsEnabled.Visible = False
        Me.colIsEnabled.Width = 61
        '
        'colThrottle
        '
        Me.colThrottle.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colThrottle.DataPropertyName = "THROTTLE"
        Me.colThrottle.HeaderText = "Throttle"
        Me.colThrottle.Name = "colThrottle"
        Me.colThrottle.ReadOnly = True
        Me.colThrottle.ToolTipText = "Profile uses a message throttle"
        Me.colThrottle.Visible = False
        Me.colThrottle.Width = 59
        '
        'colFileExtension
        '
        Me.colFileExtension.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colFileExtension.DataPropertyName = "FILEEXTENSION"
        Me.colFileExtension.HeaderText = "Ext"
        Me.colFileExtension.MinimumWidth = 40
        Me.colFileExtension.Name = "colFileExtension"
        Me.colFileExtension.ReadOnly = True
        Me.colFileExtension.ToolTipText = "File Extension created by the listener"
        Me.colFileExtension.Visible = False
        Me.colFileExtension.Width = 50
        '
        'colServiceInstance
        '
        Me.colServiceInstance.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colServiceInstance.DataPropertyName = "SERVICEINSTANCE"
        Me.colServiceInstance.HeaderText = "Svc"
        Me.colServiceInstance.MinimumWidth = 35
        Me.colServiceInstance.Name = "colServiceInstance"
        Me.colServiceInstance.ReadOnly = True
        Me.colServiceInstance.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colServiceInstance.ToolTipText = "Which Service Instance the Profile Runs In"
        Me.colServiceInstance.Visible = False
        Me.colServiceInstance.Width = 52
        '
        'colDataFolder
        '
        Me.colDataFolder.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDataFolder.DataPropertyName = "DATAFOLDER"
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colDataFolder.DefaultCellStyle = DataGridViewCellStyle7
        Me.colDataFolder.HeaderText = "Schema Profile"
        Me.colDataFolder.MinimumWidth = 65
        Me.colDataFolder.Name = "colDataFolder"
        Me.colDataFolder.ReadOnly = True
        Me.colDataFolder.ToolTipText = "HL7 Data Folder"
        '
        'colProfileID
        '
        Me.colProfileID.DataPropertyName = "PROFILEID"
        Me.colProfileID.HeaderText = "Profile GUID"
        Me.colProfileID.Name = "colProfileID"
        Me.colProfileID.ReadOnly = True
        Me.colProfileID.Visible = False
        '
        'frmRunLocally
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(780, 460)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "frmRunLocally"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Run Listener Profiles Locally"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label13 As Label
    Friend WithEvents RTF1 As RichTextBox
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents DG1 As DataGridView
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolStripButton2 As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripButton4 As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents StartListenersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents StopListenersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents CloseWindowToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MyStatusTimer As Timer
    Friend WithEvents ToolStripDropDownButton1 As ToolStripDropDownButton
    Friend WithEvents ShowHeartbeatToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HideHeartbeatToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents ToolStripButton3 As ToolStripButton
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents colProfileName As DataGridViewTextBoxColumn
    Friend WithEvents colShortName As DataGridViewTextBoxColumn
    Friend WithEvents colPortNumber As DataGridViewTextBoxColumn
    Friend WithEvents colReceived As DataGridViewTextBoxColumn
    Friend WithEvents colACKSSent As DataGridViewTextBoxColumn
    Friend WithEvents colDisplayStatus As DataGridViewTextBoxColumn
    Friend WithEvents colIsEnabled As DataGridViewCheckBoxColumn
    Friend WithEvents colThrottle As DataGridViewCheckBoxColumn
    Friend WithEvents colFileExtension As DataGridViewTextBoxColumn
    Friend WithEvents colServiceInstance As DataGridViewTextBoxColumn
    Friend WithEvents colDataFolder As DataGridViewTextBoxColumn
    Friend WithEvents colProfileID As DataGridViewTextBoxColumn
End Class
