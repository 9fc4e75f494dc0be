''' <summary>
''' Resolves a host name to its first IPv4 address and records failures in LastException instead of
''' throwing. LookupHostName clears the previous error and address, queries DNS through
''' Dns.GetHostEntry, stores the first InterNetwork entry in IPAddressString and returns it. An
''' empty name, a result with no IPv4 entry or a DNS exception gives "" with a message and code set.
''' HostNameExists wraps the lookup as a Boolean, and LastError exposes the recorded message.
''' </summary>
Public Class UltraPortDNSLookup
    Public Property LastException As HL7Exception = New HL7Exception
    Friend _HostNameString As String = ""
    Public Sub ClearErrors()
        '****************************************************************************
        Me.LastException.Clear()

    End Sub

    ''' <summary>
    ''' Errors while recording are swallowed, so error reporting itself never throws.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        '****************************************************************************
        Try
            Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As System.Exception
        End Try

    End Sub
    Public ReadOnly Property LastError() As String
        '****************************************************************************
        Get
            Return Me.LastException.ExceptionMessage
        End Get
    End Property
    Friend _IPAddressString As String = ""
    Public ReadOnly Property HostNameString() As String
        '****************************************************************************
        Get
            Return _HostNameString
        End Get
    End Property
    Public ReadOnly Property IPAddressString() As String
        '****************************************************************************
        Get
            Return _IPAddressString
        End Get
    End Property
    Public Sub New()
        '****************************************************************************
        ClearErrors()

    End Sub
    Public Function HostNameExists(ByVal strHostName As String) As Boolean
        '****************************************************************************
        Try
            ' LookupHostName already records its own failures; this Catch covers anything that
            ' still escapes it.
            If Len(Me.LookupHostName(strHostName)) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch eX As System.Exception
            Me._IPAddressString = ""
            SetException(eX.Message, "HostNameExists()", 1004432)
            Return False
        End Try

    End Function
    Public Function LookupHostName(ByVal strHostName As String) As String
        '****************************************************************************
        Try
            Dim strTmp As String = ""
            ClearErrors()
            Me._IPAddressString = ""
            ' Len returns 0 for both Nothing and "", so both are rejected before DNS is queried.
            If Len(strHostName) = 0 Then SetException("Invalid DNS Host Name", "LookupHostName()", 2001678) : Return ""

            For Each InetAddress As System.Net.IPAddress In System.Net.Dns.GetHostEntry(strHostName).AddressList
                If InetAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    strTmp = InetAddress.ToString
                    Exit For
                End If
            Next
            If Len(strTmp) > 0 Then
                Me._IPAddressString = strTmp
                Return Me.IPAddressString
            Else
                ' The name resolved but has no IPv4 address, so it is reported as not found.
                SetException("DNS Host [" & strHostName & "] not found!", "LookupHostName()", 200112)
                Return ""
            End If
        Catch ex As System.Exception
            Me._IPAddressString = ""
            SetException(ex.Message, "LookupHostName()", 1004432)
            Return ""
        End Try

    End Function
End Class
