''' <summary>
''' Holds shared handles, port numbers, a date format and the error log file name, and offers
''' message-box helpers. ErrorBox first appends the text to the log through the HL7 utilities and
''' then shows it, while InfoBox only shows its text.
''' </summary>
Module ModMain
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-EA86F675F0324D979765D6A07C"
    Friend CLIENTCOMMANDLINE As String = "START-DFPPOR0977SDLRILHEOD979765D6A07C"
    Friend SERVERSTATUSPORTNUMBER As Integer = 59033
    Friend CLIENTSTATUSPORTNUMBER As Integer = 59034
    Friend UNIVERSALDATEFORMAT As String = "yyyy-MM-dd HH:mm:ss"
    Friend ErrorLogFileName As String = ""
    Sub ErrorBox(sMsg As String, Optional sTitle As String = "Error")
        WriteToErrorLog(sMsg)
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Sub InfoBox(sMsg As String, Optional sTitle As String = "Info")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' A new utilities instance is made on each call. ErrorLogFileName is passed exactly as set,
    ''' including while it is still empty.
    ''' </summary>
    Sub WriteToErrorLog(sMsg As String)
        Dim w = New UltraPortCalviRex472.UltraPortHL7Controller.HL7Utilities
        w.WriteStringToFile(ErrorLogFileName, sMsg)
    End Sub
End Module
