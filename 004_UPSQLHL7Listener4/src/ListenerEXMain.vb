Module ListenerEXMain

    Public SERVICEINSTANCE As Integer = 4

    ' This code will be used in VERY HighAvail environments to allow the client to validate that the server
    ' is UP without interfering with actual Batch traffic. When UP the server should respond immediately with 
    ' a "Hello World Back!" test message as the ACK. 
    Friend TESTMESSAGEHANDLE As String = "TEST-EA86F675F0324D979765D6A07C"
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-EA86F675F0324D979765D6A07C"
    Public GlobalHelpURL As String = "https://www.vendor-docs.example/Documentation/UltraPort/Listener/index.html"
    Public MyListenerProfiles As New ListenerProfiles


    ''' <summary>
    ''' 65535 is the highest TCP/UDP port number, the largest 16-bit unsigned value.
    ''' </summary>
    Public Function MaximumPortNumber() As Integer
        Return 65535
    End Function
    ''' <summary>
    ''' Returns True when the folder already exists or exists after creation. Any exception
    ''' gives False instead of being thrown. CreateDirectory also creates missing parent
    ''' folders.
    ''' </summary>
    Public Function CreateAFolder(ByVal strFolderName As String) As Boolean
        Try
            strFolderName = PlatformPath(strFolderName)
            'Check if the folder exists
            If System.IO.Directory.Exists(strFolderName) Then
                Return True
            End If
            ' Create folder if it doesn't exist
            System.IO.Directory.CreateDirectory(strFolderName)
            System.Threading.Thread.Sleep(1)
            ' The result comes from this re-check after the short pause, not from
            ' CreateDirectory returning without error.
            If System.IO.Directory.Exists(strFolderName) = False Then
                Return False
            End If
            Return True
        Catch ex As System.Exception
            Return False  ' Return false if the operation fails
        End Try

    End Function

    ''' <summary>
    ''' When processing messages for acknowledgements, the class supports two approaches.
    ''' 1) Just always generate the ACKs and send them back.
    ''' 2) Use the MSA segment from the HL7 data stream to determine if an ACK is expected. 
    ''' MSA not present: Treat as an automatic failure. No ACK is sent.
    ''' MSA is Empty (Field 1): MSA-1 can only be an AA, AR, or AE. Empty denotes a failure; No ACK is sent.
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum WaitForAckTypeEnum
        enAutomatic = 0
        enAlways = 1
        enNever = 2
    End Enum

End Module
