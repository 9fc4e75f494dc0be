<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRTFBuilder
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.RT1 = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'RT1
        '
        Me.RT1.Location = New System.Drawing.Point(12, 12)
        Me.RT1.Name = "RT1"
        Me.RT1.Size = New System.Drawing.Size(485, 225)
        Me.RT1.TabIndex = 0
        Me.RT1.Text = ""
        '
        'frmRTFBuilder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(509, 266)
        Me.Controls.Add(Me.RT1)
        Me.Name = "frmRTFBuilder"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Invisible Window Used for Building RichText"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents RT1 As RichTextBox
End Class
