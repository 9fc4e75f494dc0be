''' <summary>
''' Holds program-wide settings and small helpers: two modal message boxes, and a logger that passes
''' each message to HL7Utilities to write to the file named by ErrorLogFileName.
''' </summary>
Module Module1
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-EA86F675F0324D979765D6A07C"
    Friend CLIENTCOMMANDLINE As String = "START-DFPPOR0977SDLRILHEOD979765D6A07C"
    Friend UNIVERSALDATEFORMAT As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Starts empty; WriteToErrorLog reads it on each call, so it uses the latest assigned path.
    ''' </summary>
    Friend ErrorLogFileName As String = ""
    Friend ClientApplicationName As String = "UltraPortEdanClient"
    Friend ClientApplicationFileName As String = ""
    Friend ConfigApplicationFileName As String = ""
    Friend SERVERAPIPORTNUMBER As Integer = 59040

    ''' <summary>
    ''' The values read as bit flags: 3 = 1 Or 2, which combines AutoStart and AutoHide.
    ''' </summary>
    Friend Enum ENStartupOptions As Integer
        SUONormal = 0
        SUOAutoStart = 1
        SUOAutoHide = 2
        SUOAutoStartAndHide = 3
    End Enum

    Public Sub ErrorBox(ByVal sMsg As String, Optional ByVal sTitle As String = "Error")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Sub InfoBox(ByVal sMsg As String, Optional ByVal sTitle As String = "Info")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub WriteToErrorLog(ByVal sMsg As String)
        ' A new utilities object is created on every call.
        Dim oHL7Utilities As New UltraPortCalviRex472.UltraPortHL7Controller.HL7Utilities
        oHL7Utilities.WriteStringToFile(ErrorLogFileName, sMsg)
    End Sub
End Module
