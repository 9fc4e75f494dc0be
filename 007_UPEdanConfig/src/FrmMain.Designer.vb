<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBoxIPAddress = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TextBoxPort = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxListenerPort = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBoxInterval = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBoxKeyFile = New System.Windows.Forms.TextBox()
        Me.ButtonKeyFile = New System.Windows.Forms.Button()
        Me.CheckBoxScrub = New System.Windows.Forms.CheckBox()
        Me.GridMeasurements = New System.Windows.Forms.DataGridView()
        Me.ButtonValidate = New System.Windows.Forms.Button()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Text = "IP address of the EDAN monitor"
        Me.TextBoxIPAddress.Location = New System.Drawing.Point(200, 12)
        Me.TextBoxIPAddress.Name = "TextBoxIPAddress"
        Me.TextBoxIPAddress.Size = New System.Drawing.Size(260, 20)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBoxIPAddress)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 43)
        Me.Label2.Text = "Monitor port #"
        Me.TextBoxPort.Location = New System.Drawing.Point(200, 40)
        Me.TextBoxPort.Name = "TextBoxPort"
        Me.TextBoxPort.Size = New System.Drawing.Size(260, 20)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBoxPort)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 71)
        Me.Label3.Text = "SQL Engine Listener port #"
        Me.TextBoxListenerPort.Location = New System.Drawing.Point(200, 68)
        Me.TextBoxListenerPort.Name = "TextBoxListenerPort"
        Me.TextBoxListenerPort.Size = New System.Drawing.Size(260, 20)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxListenerPort)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 99)
        Me.Label4.Text = "Polling interval (seconds)"
        Me.TextBoxInterval.Location = New System.Drawing.Point(200, 96)
        Me.TextBoxInterval.Name = "TextBoxInterval"
        Me.TextBoxInterval.Size = New System.Drawing.Size(260, 20)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextBoxInterval)
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 127)
        Me.Label5.Text = "SQL Schema Engine API key file"
        Me.TextBoxKeyFile.Location = New System.Drawing.Point(200, 124)
        Me.TextBoxKeyFile.Name = "TextBoxKeyFile"
        Me.TextBoxKeyFile.Size = New System.Drawing.Size(230, 20)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextBoxKeyFile)
        Me.ButtonKeyFile.Location = New System.Drawing.Point(432, 124)
        Me.ButtonKeyFile.Size = New System.Drawing.Size(28, 20)
        Me.ButtonKeyFile.Text = "..."
        Me.Controls.Add(Me.ButtonKeyFile)
        Me.CheckBoxScrub.AutoSize = True
        Me.CheckBoxScrub.Location = New System.Drawing.Point(12, 152)
        Me.CheckBoxScrub.Name = "CheckBoxScrub"
        Me.CheckBoxScrub.Text = "Send only the measurements listed below (SCRUBHL7)"
        Me.Controls.Add(Me.CheckBoxScrub)
        Me.GridMeasurements.Location = New System.Drawing.Point(12, 180)
        Me.GridMeasurements.Name = "GridMeasurements"
        Me.GridMeasurements.Size = New System.Drawing.Size(448, 260)
        Me.Controls.Add(Me.GridMeasurements)
        Me.ButtonValidate.Location = New System.Drawing.Point(222, 450)
        Me.ButtonValidate.Name = "ButtonValidate"
        Me.ButtonValidate.Size = New System.Drawing.Size(75, 25)
        Me.ButtonValidate.Text = "Validate"
        Me.Controls.Add(Me.ButtonValidate)
        Me.ButtonSave.Location = New System.Drawing.Point(302, 450)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(75, 25)
        Me.ButtonSave.Text = "Save"
        Me.Controls.Add(Me.ButtonSave)
        Me.ButtonClose.Location = New System.Drawing.Point(382, 450)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 25)
        Me.ButtonClose.Text = "Close"
        Me.Controls.Add(Me.ButtonClose)
        Me.ClientSize = New System.Drawing.Size(472, 487)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "UltraPort EDAN Configuration"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBoxIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TextBoxPort As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxListenerPort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxInterval As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextBoxKeyFile As System.Windows.Forms.TextBox
    Friend WithEvents ButtonKeyFile As System.Windows.Forms.Button
    Friend WithEvents CheckBoxScrub As System.Windows.Forms.CheckBox
    Friend WithEvents GridMeasurements As System.Windows.Forms.DataGridView
    Friend WithEvents ButtonValidate As System.Windows.Forms.Button
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
End Class
