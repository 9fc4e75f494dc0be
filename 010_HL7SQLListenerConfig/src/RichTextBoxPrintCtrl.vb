Imports System.Drawing.Printing

Namespace Global.RichTextBoxPrintCtrl.RichTextBoxPrintCtrl
    ''' <summary>
    ''' The text box of FrmPrintRTF that prints its text one page at a time.
    ''' </summary>
    Public Class RichTextBoxPrintCtrl
        Inherits RichTextBox

        ''' <summary>
        ''' Draws as much of the text from charFrom up to charTo as fits in the page's margins and
        ''' returns the position of the first character left for the next page (charTo once all of
        ''' it is printed).
        ''' </summary>
        Public Function Print(ByVal charFrom As Integer, ByVal charTo As Integer, ByVal e As PrintPageEventArgs) As Integer
            Dim strText As String = Text
            If charFrom >= Math.Min(charTo, strText.Length) Then Return charTo
            strText = strText.Substring(charFrom, Math.Min(charTo, strText.Length) - charFrom)
            Dim intChars As Integer = 0
            Dim intLines As Integer = 0
            e.Graphics.MeasureString(strText, Font, e.MarginBounds.Size, StringFormat.GenericTypographic, intChars, intLines)
            e.Graphics.DrawString(strText.Substring(0, intChars), Font, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic)
            If intChars = 0 OrElse intChars >= strText.Length Then Return charTo
            Return charFrom + intChars
        End Function
    End Class
End Namespace
