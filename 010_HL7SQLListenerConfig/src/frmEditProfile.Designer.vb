<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditProfile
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
        Me.chkEnabled = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtProfileName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtShortName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboServiceInstance = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtAPIKeyFile = New System.Windows.Forms.TextBox()
        Me.btnAPIKeyFile = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboAckType = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtBOM = New System.Windows.Forms.TextBox()
        Me.btnBOM = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtEOM = New System.Windows.Forms.TextBox()
        Me.btnEOM = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtSegmentDelimiter = New System.Windows.Forms.TextBox()
        Me.btnSegmentDelimiter = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudGovernorWait = New System.Windows.Forms.NumericUpDown()
        Me.chkUseCACE = New System.Windows.Forms.CheckBox()
        Me.chkUseIdleTimeOut = New System.Windows.Forms.CheckBox()
        Me.nudIdleTimeOut = New System.Windows.Forms.NumericUpDown()
        Me.chkUseMsgEventInNak = New System.Windows.Forms.CheckBox()
        Me.chkUseMSH10InACK = New System.Windows.Forms.CheckBox()
        Me.chkIncludeMessageID = New System.Windows.Forms.CheckBox()
        Me.chkDebugLogging = New System.Windows.Forms.CheckBox()
        Me.chkRunStoredProcedure = New System.Windows.Forms.CheckBox()
        Me.txtProcedureName = New System.Windows.Forms.TextBox()
        Me.chkMSHValidation = New System.Windows.Forms.CheckBox()
        Me.btnMSHRules = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtUserNotes = New System.Windows.Forms.TextBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudGovernorWait, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudIdleTimeOut, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkEnabled
        '
        Me.chkEnabled.AutoSize = True
        Me.chkEnabled.Location = New System.Drawing.Point(12, 12)
        Me.chkEnabled.Name = "chkEnabled"
        Me.chkEnabled.TabIndex = 0
        Me.chkEnabled.Text = "Profile enabled (run by its service instance)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 43)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Profile name"
        '
        'txtProfileName
        '
        Me.txtProfileName.Location = New System.Drawing.Point(200, 40)
        Me.txtProfileName.Name = "txtProfileName"
        Me.txtProfileName.Size = New System.Drawing.Size(300, 20)
        Me.txtProfileName.TabIndex = 1
        Me.txtProfileName.MaxLength = 100
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 71)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Profile ID (short name)"
        '
        'txtShortName
        '
        Me.txtShortName.Location = New System.Drawing.Point(200, 68)
        Me.txtShortName.Name = "txtShortName"
        Me.txtShortName.Size = New System.Drawing.Size(100, 20)
        Me.txtShortName.TabIndex = 2
        Me.txtShortName.ReadOnly = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 99)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "HL7 port number"
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(200, 96)
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(100, 20)
        Me.nudPort.TabIndex = 3
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 127)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Service instance"
        '
        'cboServiceInstance
        '
        Me.cboServiceInstance.Location = New System.Drawing.Point(200, 124)
        Me.cboServiceInstance.Name = "cboServiceInstance"
        Me.cboServiceInstance.Size = New System.Drawing.Size(100, 20)
        Me.cboServiceInstance.TabIndex = 4
        Me.cboServiceInstance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboServiceInstance.Items.AddRange(New Object() {"1", "2", "3", "4"})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 155)
        Me.Label5.Name = "Label5"
        Me.Label5.Text = "SQL schema engine API key file"
        '
        'txtAPIKeyFile
        '
        Me.txtAPIKeyFile.Location = New System.Drawing.Point(200, 152)
        Me.txtAPIKeyFile.Name = "txtAPIKeyFile"
        Me.txtAPIKeyFile.Size = New System.Drawing.Size(300, 20)
        Me.txtAPIKeyFile.TabIndex = 5
        '
        'btnAPIKeyFile
        '
        Me.btnAPIKeyFile.Location = New System.Drawing.Point(506, 152)
        Me.btnAPIKeyFile.Name = "btnAPIKeyFile"
        Me.btnAPIKeyFile.Size = New System.Drawing.Size(30, 24)
        Me.btnAPIKeyFile.TabIndex = 6
        Me.btnAPIKeyFile.Text = "..."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 183)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Acknowledgements"
        '
        'cboAckType
        '
        Me.cboAckType.Location = New System.Drawing.Point(200, 180)
        Me.cboAckType.Name = "cboAckType"
        Me.cboAckType.Size = New System.Drawing.Size(300, 20)
        Me.cboAckType.TabIndex = 7
        Me.cboAckType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAckType.Items.AddRange(New Object() {"Automatic (as the message asks)", "Always", "Never"})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 211)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Start of message (BOM)"
        '
        'txtBOM
        '
        Me.txtBOM.Location = New System.Drawing.Point(200, 208)
        Me.txtBOM.Name = "txtBOM"
        Me.txtBOM.Size = New System.Drawing.Size(300, 20)
        Me.txtBOM.TabIndex = 8
        Me.txtBOM.ReadOnly = True
        '
        'btnBOM
        '
        Me.btnBOM.Location = New System.Drawing.Point(506, 208)
        Me.btnBOM.Name = "btnBOM"
        Me.btnBOM.Size = New System.Drawing.Size(30, 24)
        Me.btnBOM.TabIndex = 9
        Me.btnBOM.Text = "..."
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 239)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "End of message (EOM)"
        '
        'txtEOM
        '
        Me.txtEOM.Location = New System.Drawing.Point(200, 236)
        Me.txtEOM.Name = "txtEOM"
        Me.txtEOM.Size = New System.Drawing.Size(300, 20)
        Me.txtEOM.TabIndex = 10
        Me.txtEOM.ReadOnly = True
        '
        'btnEOM
        '
        Me.btnEOM.Location = New System.Drawing.Point(506, 236)
        Me.btnEOM.Name = "btnEOM"
        Me.btnEOM.Size = New System.Drawing.Size(30, 24)
        Me.btnEOM.TabIndex = 11
        Me.btnEOM.Text = "..."
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 267)
        Me.Label9.Name = "Label9"
        Me.Label9.Text = "Segment delimiter"
        '
        'txtSegmentDelimiter
        '
        Me.txtSegmentDelimiter.Location = New System.Drawing.Point(200, 264)
        Me.txtSegmentDelimiter.Name = "txtSegmentDelimiter"
        Me.txtSegmentDelimiter.Size = New System.Drawing.Size(300, 20)
        Me.txtSegmentDelimiter.TabIndex = 12
        Me.txtSegmentDelimiter.ReadOnly = True
        '
        'btnSegmentDelimiter
        '
        Me.btnSegmentDelimiter.Location = New System.Drawing.Point(506, 264)
        Me.btnSegmentDelimiter.Name = "btnSegmentDelimiter"
        Me.btnSegmentDelimiter.Size = New System.Drawing.Size(30, 24)
        Me.btnSegmentDelimiter.TabIndex = 13
        Me.btnSegmentDelimiter.Text = "..."
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 295)
        Me.Label10.Name = "Label10"
        Me.Label10.Text = "Throttle (governor wait)"
        '
        'nudGovernorWait
        '
        Me.nudGovernorWait.Location = New System.Drawing.Point(200, 292)
        Me.nudGovernorWait.Name = "nudGovernorWait"
        Me.nudGovernorWait.Size = New System.Drawing.Size(100, 20)
        Me.nudGovernorWait.TabIndex = 14
        Me.nudGovernorWait.Maximum = New Decimal(New Integer() {60000, 0, 0, 0})
        '
        'chkUseCACE
        '
        Me.chkUseCACE.AutoSize = True
        Me.chkUseCACE.Location = New System.Drawing.Point(12, 320)
        Me.chkUseCACE.Name = "chkUseCACE"
        Me.chkUseCACE.TabIndex = 15
        Me.chkUseCACE.Text = "Use CA/CE acknowledgements (enhanced mode)"
        '
        'chkUseIdleTimeOut
        '
        Me.chkUseIdleTimeOut.AutoSize = True
        Me.chkUseIdleTimeOut.Location = New System.Drawing.Point(12, 348)
        Me.chkUseIdleTimeOut.Name = "chkUseIdleTimeOut"
        Me.chkUseIdleTimeOut.TabIndex = 16
        Me.chkUseIdleTimeOut.Text = "Close connections idle for (minutes):"
        '
        'nudIdleTimeOut
        '
        Me.nudIdleTimeOut.Location = New System.Drawing.Point(332, 348)
        Me.nudIdleTimeOut.Name = "nudIdleTimeOut"
        Me.nudIdleTimeOut.Size = New System.Drawing.Size(60, 20)
        Me.nudIdleTimeOut.TabIndex = 17
        Me.nudIdleTimeOut.Maximum = New Decimal(New Integer() {10080, 0, 0, 0})
        Me.nudIdleTimeOut.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudIdleTimeOut.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'chkUseMsgEventInNak
        '
        Me.chkUseMsgEventInNak.AutoSize = True
        Me.chkUseMsgEventInNak.Location = New System.Drawing.Point(12, 376)
        Me.chkUseMsgEventInNak.Name = "chkUseMsgEventInNak"
        Me.chkUseMsgEventInNak.TabIndex = 18
        Me.chkUseMsgEventInNak.Text = "Put the message event in negative acknowledgements"
        '
        'chkUseMSH10InACK
        '
        Me.chkUseMSH10InACK.AutoSize = True
        Me.chkUseMSH10InACK.Location = New System.Drawing.Point(12, 404)
        Me.chkUseMSH10InACK.Name = "chkUseMSH10InACK"
        Me.chkUseMSH10InACK.TabIndex = 19
        Me.chkUseMSH10InACK.Text = "Use the message's MSH-10 in the acknowledgement"
        '
        'chkIncludeMessageID
        '
        Me.chkIncludeMessageID.AutoSize = True
        Me.chkIncludeMessageID.Location = New System.Drawing.Point(12, 432)
        Me.chkIncludeMessageID.Name = "chkIncludeMessageID"
        Me.chkIncludeMessageID.TabIndex = 20
        Me.chkIncludeMessageID.Text = "Include the message ID in acknowledgements"
        '
        'chkDebugLogging
        '
        Me.chkDebugLogging.AutoSize = True
        Me.chkDebugLogging.Location = New System.Drawing.Point(12, 460)
        Me.chkDebugLogging.Name = "chkDebugLogging"
        Me.chkDebugLogging.TabIndex = 21
        Me.chkDebugLogging.Text = "Enable debug logging"
        '
        'chkRunStoredProcedure
        '
        Me.chkRunStoredProcedure.AutoSize = True
        Me.chkRunStoredProcedure.Location = New System.Drawing.Point(12, 488)
        Me.chkRunStoredProcedure.Name = "chkRunStoredProcedure"
        Me.chkRunStoredProcedure.TabIndex = 22
        Me.chkRunStoredProcedure.Text = "Run stored procedure:"
        '
        'txtProcedureName
        '
        Me.txtProcedureName.Location = New System.Drawing.Point(182, 488)
        Me.txtProcedureName.Name = "txtProcedureName"
        Me.txtProcedureName.Size = New System.Drawing.Size(250, 20)
        Me.txtProcedureName.TabIndex = 23
        '
        'chkMSHValidation
        '
        Me.chkMSHValidation.AutoSize = True
        Me.chkMSHValidation.Location = New System.Drawing.Point(12, 516)
        Me.chkMSHValidation.Name = "chkMSHValidation"
        Me.chkMSHValidation.TabIndex = 24
        Me.chkMSHValidation.Text = "Validate MSH fields"
        '
        'btnMSHRules
        '
        Me.btnMSHRules.Location = New System.Drawing.Point(182, 516)
        Me.btnMSHRules.Name = "btnMSHRules"
        Me.btnMSHRules.Size = New System.Drawing.Size(120, 24)
        Me.btnMSHRules.TabIndex = 25
        Me.btnMSHRules.Text = "MSH Rules..."
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 547)
        Me.Label11.Name = "Label11"
        Me.Label11.Text = "User notes"
        '
        'txtUserNotes
        '
        Me.txtUserNotes.Location = New System.Drawing.Point(200, 544)
        Me.txtUserNotes.Name = "txtUserNotes"
        Me.txtUserNotes.TabIndex = 26
        Me.txtUserNotes.Multiline = True
        Me.txtUserNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtUserNotes.Size = New System.Drawing.Size(330, 60)
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(398, 616)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 26)
        Me.OK_Button.TabIndex = 27
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Location = New System.Drawing.Point(479, 616)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 26)
        Me.Cancel_Button.TabIndex = 28
        Me.Cancel_Button.Text = "Cancel"
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmEditProfile
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(566, 654)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkEnabled, Me.Label1, Me.txtProfileName, Me.Label2, Me.txtShortName, Me.Label3, Me.nudPort, Me.Label4, Me.cboServiceInstance, Me.Label5, Me.txtAPIKeyFile, Me.btnAPIKeyFile, Me.Label6, Me.cboAckType, Me.Label7, Me.txtBOM, Me.btnBOM, Me.Label8, Me.txtEOM, Me.btnEOM, Me.Label9, Me.txtSegmentDelimiter, Me.btnSegmentDelimiter, Me.Label10, Me.nudGovernorWait, Me.chkUseCACE, Me.chkUseIdleTimeOut, Me.nudIdleTimeOut, Me.chkUseMsgEventInNak, Me.chkUseMSH10InACK, Me.chkIncludeMessageID, Me.chkDebugLogging, Me.chkRunStoredProcedure, Me.txtProcedureName, Me.chkMSHValidation, Me.btnMSHRules, Me.Label11, Me.txtUserNotes, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditProfile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Listener Profile"
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudGovernorWait, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudIdleTimeOut, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtProfileName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtShortName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboServiceInstance As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtAPIKeyFile As System.Windows.Forms.TextBox
    Friend WithEvents btnAPIKeyFile As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboAckType As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtBOM As System.Windows.Forms.TextBox
    Friend WithEvents btnBOM As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtEOM As System.Windows.Forms.TextBox
    Friend WithEvents btnEOM As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtSegmentDelimiter As System.Windows.Forms.TextBox
    Friend WithEvents btnSegmentDelimiter As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nudGovernorWait As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkUseCACE As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseIdleTimeOut As System.Windows.Forms.CheckBox
    Friend WithEvents nudIdleTimeOut As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkUseMsgEventInNak As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseMSH10InACK As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeMessageID As System.Windows.Forms.CheckBox
    Friend WithEvents chkDebugLogging As System.Windows.Forms.CheckBox
    Friend WithEvents chkRunStoredProcedure As System.Windows.Forms.CheckBox
    Friend WithEvents txtProcedureName As System.Windows.Forms.TextBox
    Friend WithEvents chkMSHValidation As System.Windows.Forms.CheckBox
    Friend WithEvents btnMSHRules As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtUserNotes As System.Windows.Forms.TextBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
