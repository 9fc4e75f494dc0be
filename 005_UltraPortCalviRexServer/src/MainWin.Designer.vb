<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainWin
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWin))
        Me.RTF1 = New System.Windows.Forms.RichTextBox()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel3 = New System.Windows.Forms.ToolStripLabel()
        Me.TSButtonStart = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSButtonStop = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSButtonConfig = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripLabel4 = New System.Windows.Forms.ToolStripLabel()
        Me.TSComboDOCK = New System.Windows.Forms.ToolStripComboBox()
        Me.TSButtonHelp = New System.Windows.Forms.ToolStripButton()
        Me.TSButtonError = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSLabelStatusImage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TSLabelStatusMsg = New System.Windows.Forms.ToolStripStatusLabel()
        Me.AppTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonExit = New System.Windows.Forms.Button()
        Me.ButtonMiniMe = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ToolStrip2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'RTF1
        '
        Me.RTF1.Location = New System.Drawing.Point(216, 1)
        Me.RTF1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RTF1.Name = "RTF1"
        Me.RTF1.Size = New System.Drawing.Size(63, 22)
        Me.RTF1.TabIndex = 2
        Me.RTF1.Text = ""
        Me.RTF1.Visible = False
        '
        'ToolStrip2
        '
        Me.ToolStrip2.BackColor = System.Drawing.Color.AliceBlue
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel3, Me.TSButtonStart, Me.ToolStripSeparator2, Me.TSButtonStop, Me.ToolStripSeparator1, Me.TSButtonConfig, Me.ToolStripLabel4, Me.TSComboDOCK, Me.TSButtonHelp, Me.TSButtonError})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(304, 25)
        Me.ToolStrip2.TabIndex = 4
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'ToolStripLabel3
        '
        Me.ToolStripLabel3.Name = "ToolStripLabel3"
        Me.ToolStripLabel3.Size = New System.Drawing.Size(13, 22)
        Me.ToolStripLabel3.Text = "  "
        '
        'TSButtonStart
        '
        Me.TSButtonStart.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSButtonStart.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.DataContainer_MoveNextHS
        Me.TSButtonStart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSButtonStart.Name = "TSButtonStart"
        Me.TSButtonStart.Size = New System.Drawing.Size(23, 22)
        Me.TSButtonStart.ToolTipText = "Start the Interface"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'TSButtonStop
        '
        Me.TSButtonStop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSButtonStop.Enabled = False
        Me.TSButtonStop.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.StopHS
        Me.TSButtonStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSButtonStop.Name = "TSButtonStop"
        Me.TSButtonStop.Size = New System.Drawing.Size(23, 22)
        Me.TSButtonStop.ToolTipText = "Stop the Interface"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'TSButtonConfig
        '
        Me.TSButtonConfig.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSButtonConfig.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.toolsA32
        Me.TSButtonConfig.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSButtonConfig.Name = "TSButtonConfig"
        Me.TSButtonConfig.Size = New System.Drawing.Size(23, 22)
        Me.TSButtonConfig.ToolTipText = "Open the Configuration Program"
        '
        'ToolStripLabel4
        '
        Me.ToolStripLabel4.ForeColor = System.Drawing.Color.Black
        Me.ToolStripLabel4.Name = "ToolStripLabel4"
        Me.ToolStripLabel4.Size = New System.Drawing.Size(43, 22)
        Me.ToolStripLabel4.Text = " Dock: "
        '
        'TSComboDOCK
        '
        Me.TSComboDOCK.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TSComboDOCK.Items.AddRange(New Object() {"None", "Top Left", "Top Right", "Top Center", "Bottom Left", "Bottom Right", "Bottom Center"})
        Me.TSComboDOCK.Name = "TSComboDOCK"
        Me.TSComboDOCK.Size = New System.Drawing.Size(105, 25)
        '
        'TSButtonHelp
        '
        Me.TSButtonHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSButtonHelp.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.IMAGELIST_HELP
        Me.TSButtonHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSButtonHelp.Name = "TSButtonHelp"
        Me.TSButtonHelp.Size = New System.Drawing.Size(23, 22)
        Me.TSButtonHelp.ToolTipText = "Open Help Document"
        '
        'TSButtonError
        '
        Me.TSButtonError.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSButtonError.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.IMAGELIST_WARNING
        Me.TSButtonError.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSButtonError.Name = "TSButtonError"
        Me.TSButtonError.Size = New System.Drawing.Size(23, 22)
        Me.TSButtonError.ToolTipText = "Show Error Document"
        Me.TSButtonError.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.BackColor = System.Drawing.Color.AliceBlue
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSLabelStatusImage, Me.TSLabelStatusMsg})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 63)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 20, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(304, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TSLabelStatusImage
        '
        Me.TSLabelStatusImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSLabelStatusImage.Image = Global.UltraPortCalviRexServer.My.Resources.Resources.IMAGELIST_BLUEBULLET
        Me.TSLabelStatusImage.Name = "TSLabelStatusImage"
        Me.TSLabelStatusImage.Size = New System.Drawing.Size(16, 17)
        Me.TSLabelStatusImage.Text = "ToolStripStatusLabel1"
        '
        'TSLabelStatusMsg
        '
        Me.TSLabelStatusMsg.ForeColor = System.Drawing.Color.Red
        Me.TSLabelStatusMsg.Name = "TSLabelStatusMsg"
        Me.TSLabelStatusMsg.Size = New System.Drawing.Size(51, 17)
        Me.TSLabelStatusMsg.Text = "Stopped"
        '
        'AppTimer
        '
        Me.AppTimer.Interval = 5000
        '
        'ButtonExit
        '
        Me.ButtonExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonExit.BackgroundImage = Global.UltraPortCalviRexServer.My.Resources.Resources.IMAGELIST_EXIT
        Me.ButtonExit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ButtonExit.Location = New System.Drawing.Point(282, 0)
        Me.ButtonExit.Name = "ButtonExit"
        Me.ButtonExit.Size = New System.Drawing.Size(22, 22)
        Me.ButtonExit.TabIndex = 8
        Me.ButtonExit.TabStop = False
        Me.ButtonExit.UseVisualStyleBackColor = True
        '
        'ButtonMiniMe
        '
        Me.ButtonMiniMe.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonMiniMe.BackgroundImage = Global.UltraPortCalviRexServer.My.Resources.Resources.minusbutton32
        Me.ButtonMiniMe.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ButtonMiniMe.Location = New System.Drawing.Point(262, 0)
        Me.ButtonMiniMe.Name = "ButtonMiniMe"
        Me.ButtonMiniMe.Size = New System.Drawing.Size(22, 22)
        Me.ButtonMiniMe.TabIndex = 9
        Me.ButtonMiniMe.TabStop = False
        Me.ButtonMiniMe.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.ToolStrip2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 26)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(304, 37)
        Me.Panel1.TabIndex = 10
        '
        'MainWin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Navy
        Me.ClientSize = New System.Drawing.Size(304, 85)
        Me.ControlBox = False
        Me.Controls.Add(Me.ButtonMiniMe)
        Me.Controls.Add(Me.ButtonExit)
        Me.Controls.Add(Me.RTF1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(304, 50)
        Me.Name = "MainWin"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "UltraPort MindRay Server"
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RTF1 As RichTextBox
    Friend WithEvents ToolStrip2 As ToolStrip
    Friend WithEvents ToolStripLabel3 As ToolStripLabel
    Friend WithEvents TSButtonStart As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents TSButtonStop As ToolStripButton
    Friend WithEvents ToolStripLabel4 As ToolStripLabel
    Friend WithEvents TSButtonConfig As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents TSComboDOCK As ToolStripComboBox
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents TSLabelStatusImage As ToolStripStatusLabel
    Friend WithEvents TSButtonHelp As ToolStripButton
    Friend WithEvents TSButtonError As ToolStripButton
    Friend WithEvents TSLabelStatusMsg As ToolStripStatusLabel
    Friend WithEvents AppTimer As Timer
    Friend WithEvents ButtonExit As Button
    Friend WithEvents ButtonMiniMe As Button
    Friend WithEvents Panel1 As Panel
End Class
