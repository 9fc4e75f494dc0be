''' <summary>
''' The report box of frmShowString: saves its text to a file and opens it in the print window.
''' </summary>
Public Class myRichTextBoxEx
    Inherits RichTextBox

    ''' <summary>The file last saved to; Nothing until the first save.</summary>
    Public Property Filename As String
    ''' <summary>The RTF as it was last saved.</summary>
    Public Property savedRTF As String

    ''' <summary>
    ''' Asks for a file name and saves the text there, as RTF or, for a .txt name, as plain text.
    ''' Returns False when the user cancels.
    ''' </summary>
    Public Function SaveAs() As Boolean
        Try
            Using dlg As New SaveFileDialog
                dlg.Filter = "Rich Text Files (*.rtf)|*.rtf|Text Files (*.txt)|*.txt"
                dlg.DefaultExt = "rtf"
                dlg.FileName = Filename
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Filename = dlg.FileName
            End Using
            If Filename.ToLower.EndsWith(".txt") Then
                SaveFile(Filename, RichTextBoxStreamType.PlainText)
            Else
                SaveFile(Filename, RichTextBoxStreamType.RichText)
            End If
            savedRTF = Rtf
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>Opens the print window (page setup, print preview, print) on this text.</summary>
    Public Sub PreviewDialogBox(ByVal oOwner As IWin32Window)
        Dim frm As New FrmPrintRTF
        frm.MyRTFToPrint = Rtf
        frm.ShowDialog(oOwner)
    End Sub
End Class
