' Shows caller-supplied RTF text and a window caption in a form, and prints the text through
' print, preview and page setup dialogs. Printing runs page by page: BeginPrint resets a character
' offset, and each PrintPage call moves it forward until the text runs out.
Imports System.Drawing.Printing
Imports RichTextBoxPrintCtrl.RichTextBoxPrintCtrl
Public Class FrmPrintRTF

    ''' <summary>
    ''' Set this before the form is shown, because Load copies it into the print control.
    ''' </summary>
    Property MyRTFToPrint As String = ""
    Property MyCaption As String = "UltraPort Listener Report"


    Private checkPrint As Integer
    Private Sub PrintDocument1_BeginPrint(sender As Object, e As PrintEventArgs) _
               Handles PrintDocument1.BeginPrint
        ' Reset here so that each new print or preview starts again from the first character.
        checkPrint = 0
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As PrintPageEventArgs) _
               Handles PrintDocument1.PrintPage
        ' The returned offset is where the next page starts, and pages continue until it reaches
        ' TextLength.
        checkPrint = RTFPrint1.Print(checkPrint, RTFPrint1.TextLength, e)
        If checkPrint < RTFPrint1.TextLength Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False
        End If
    End Sub

    Private Sub btnPageSetup_Click(sender As Object, e As EventArgs) Handles btnPageSetup.Click
        PageSetupDialog1.ShowDialog()
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        If PrintDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            PrintDocument1.Print()
        End If
    End Sub

    Private Sub btnPrintPreview_Click(sender As Object, e As EventArgs) Handles btnPrintPreview.Click
        PrintPreviewDialog1.ShowDialog()
    End Sub

    Private Sub FrmPrintRTF_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        RTFPrint1.Rtf = MyRTFToPrint
        Me.Text = MyCaption

    End Sub
End Class
