''' <summary>
''' The panel's own settings. The ports, the client command line and the activation handle come
''' from 011's MainModule1.vb, compiled in beside this module.
''' </summary>
Module ModServer
    Friend ClientApplicationName As String = "UltraPortCalviRexClient"
    Friend ClientApplicationFileName As String = ""
    Friend ConfigApplicationFileName As String = ""

    ''' <summary>
    ''' Values act as bit flags: SUOAutoStartAndHide (3) equals SUOAutoStart Or SUOAutoHide.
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
End Module
