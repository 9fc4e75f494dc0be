''' <summary>
''' Shows text in a rich text control, filled once on load from a file, raw RTF markup or plain
''' text, checked in that order. Callers must set the public fields before the form is shown,
''' because only the Load handler reads them. Toolbar buttons close the form, open a print preview,
''' save the content, or copy all of it to the clipboard.
''' </summary>
Public Class frmShowString
    Public rtfText As String = ""
    Public strText As String = ""
    Public strCaption As String = ""
    Public strFileName As String = ""
    Private Sub frmShowString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.strCaption
        ' A non-empty file name wins even when rtfText or strText is also set; with strFileName
        ' empty and rtfText non-empty, the markup is used instead.
        If Me.strFileName.Length > 0 Then
            Me.RTF1.LoadFile(Me.strFileName)
        ElseIf Me.rtfText.Length > 0 Then
            Me.RTF1.Rtf = Me.rtfText
        Else
            ' If all three fields are empty, the control is left blank.
            Me.RTF1.Text = Me.strText
        End If
    End Sub
    '----------------------------------------------------------------------------------------------------
    Private Sub ExitToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripButton.Click
        Me.Close()
    End Sub
    '----------------------------------------------------------------------------------------------------
    Private Sub PrintToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintToolStripButton.Click
        Me.RTF1.PreviewDialogBox(Me)
    End Sub
    '----------------------------------------------------------------------------------------------------
    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click
        Me.RTF1.SaveAs()
    End Sub
    '----------------------------------------------------------------------------------------------------
    Private Sub CopyToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripButton.Click
        With Me.RTF1
            Try
                .SelectAll()
                .Copy()
                ' Selecting (0,0) after copying removes the full highlight left by SelectAll and
                ' puts the caret at the start.
                .Select(0, 0)
            Catch err As Exception
                ' A failed copy is shown to the user rather than thrown out of the click handler.
                MessageBox.Show(err.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End With
    End Sub

    Private Sub ExitToolStripLabel_Click(sender As Object, e As EventArgs) Handles ExitToolStripLabel.Click
        Me.Close()
    End Sub
End Class
