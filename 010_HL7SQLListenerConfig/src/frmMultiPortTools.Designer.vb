<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMultiPortTools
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
        Me.DG1 = New System.Windows.Forms.DataGridView()
        Me.btnEnableAll = New System.Windows.Forms.Button()
        Me.btnDisableAll = New System.Windows.Forms.Button()
        Me.btnNumberPorts = New System.Windows.Forms.Button()
        Me.nudFirstPort = New System.Windows.Forms.NumericUpDown()
        Me.btnSetInstance = New System.Windows.Forms.Button()
        Me.cboInstance = New System.Windows.Forms.ComboBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFirstPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DG1
        '
        Me.DG1.AllowUserToAddRows = False
        Me.DG1.AllowUserToDeleteRows = False
        Me.DG1.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DG1.Location = New System.Drawing.Point(12, 12)
        Me.DG1.Name = "DG1"
        Me.DG1.Size = New System.Drawing.Size(560, 250)
        Me.DG1.TabIndex = 0
        '
        'btnEnableAll
        '
        Me.btnEnableAll.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.btnEnableAll.Location = New System.Drawing.Point(12, 270)
        Me.btnEnableAll.Name = "btnEnableAll"
        Me.btnEnableAll.Size = New System.Drawing.Size(100, 26)
        Me.btnEnableAll.TabIndex = 1
        Me.btnEnableAll.Text = "Enable All"
        '
        'btnDisableAll
        '
        Me.btnDisableAll.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.btnDisableAll.Location = New System.Drawing.Point(118, 270)
        Me.btnDisableAll.Name = "btnDisableAll"
        Me.btnDisableAll.Size = New System.Drawing.Size(100, 26)
        Me.btnDisableAll.TabIndex = 2
        Me.btnDisableAll.Text = "Disable All"
        '
        'btnNumberPorts
        '
        Me.btnNumberPorts.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.btnNumberPorts.Location = New System.Drawing.Point(12, 302)
        Me.btnNumberPorts.Name = "btnNumberPorts"
        Me.btnNumberPorts.Size = New System.Drawing.Size(206, 26)
        Me.btnNumberPorts.TabIndex = 3
        Me.btnNumberPorts.Text = "Number The Ports Upward From:"
        '
        'nudFirstPort
        '
        Me.nudFirstPort.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.nudFirstPort.Location = New System.Drawing.Point(224, 306)
        Me.nudFirstPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudFirstPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFirstPort.Name = "nudFirstPort"
        Me.nudFirstPort.Size = New System.Drawing.Size(80, 20)
        Me.nudFirstPort.TabIndex = 4
        Me.nudFirstPort.Value = New Decimal(New Integer() {5000, 0, 0, 0})
        '
        'btnSetInstance
        '
        Me.btnSetInstance.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.btnSetInstance.Location = New System.Drawing.Point(12, 334)
        Me.btnSetInstance.Name = "btnSetInstance"
        Me.btnSetInstance.Size = New System.Drawing.Size(206, 26)
        Me.btnSetInstance.TabIndex = 5
        Me.btnSetInstance.Text = "Run All In Service Instance:"
        '
        'cboInstance
        '
        Me.cboInstance.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.cboInstance.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInstance.Items.AddRange(New Object() {"1", "2", "3", "4"})
        Me.cboInstance.Location = New System.Drawing.Point(224, 337)
        Me.cboInstance.Name = "cboInstance"
        Me.cboInstance.Size = New System.Drawing.Size(80, 21)
        Me.cboInstance.TabIndex = 6
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(416, 334)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 26)
        Me.OK_Button.TabIndex = 7
        Me.OK_Button.Text = "Save"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(497, 334)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 26)
        Me.Cancel_Button.TabIndex = 8
        Me.Cancel_Button.Text = "Cancel"
        '
        'frmMultiPortTools
        '
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(584, 372)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.DG1, Me.btnEnableAll, Me.btnDisableAll, Me.btnNumberPorts, Me.nudFirstPort, Me.btnSetInstance, Me.cboInstance, Me.OK_Button, Me.Cancel_Button})
        Me.MinimizeBox = False
        Me.Name = "frmMultiPortTools"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Multi-Profile Tools"
        CType(Me.DG1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFirstPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DG1 As System.Windows.Forms.DataGridView
    Friend WithEvents btnEnableAll As System.Windows.Forms.Button
    Friend WithEvents btnDisableAll As System.Windows.Forms.Button
    Friend WithEvents btnNumberPorts As System.Windows.Forms.Button
    Friend WithEvents nudFirstPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnSetInstance As System.Windows.Forms.Button
    Friend WithEvents cboInstance As System.Windows.Forms.ComboBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
