''' <summary>
''' Wraps a RouterClient to open a TCP connection and send strings, recording failures in an
''' HL7Exception instead of throwing them. Connect and SendData both apply PacketSize and
''' ConnectionTimeout to the client, then choose a port-only open when IPAddress is empty and an
''' address-plus-port open otherwise. SendData connects on demand, and a failed send disconnects the
''' client so that a later call reopens it. Each public operation returns False on failure, and the
''' details can be read through LastError.
''' </summary>
Public Class SimpleSender
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any exception raised while recording is swallowed, so reporting an error never escapes the
    ''' caller's Catch block.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Private WithEvents MySender As New RouterClient

    Public Property ConnectionTimeout As Integer = 400
    Public Property PacketSize As Integer = 1024

    Private portNumberValue As Integer = 8890
    Private ipAddressValue As String = ""

    ''' <summary>
    ''' IPAddress is left empty, which makes Connect and SendData use the port-only OpenConnection
    ''' overload.
    ''' </summary>
    Friend Sub New(ByVal portNum As Integer)
        portNumberValue = portNum
        IPAddress = ""
    End Sub

    Friend Sub New(ByVal ipV4Address As String, ByVal portNum As Integer)
        IPAddress = ipV4Address
        PortNumber = portNum
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return MySender.Connected
        End Get
    End Property

    ''' <summary>
    ''' If the client throws, this returns False and records error number 32003. The timeout is
    ''' reapplied to the client after it disconnects.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Try
            ClearErrors()
            With MySender
                .Disconnect()
                .ConnectionTimeOut = ConnectionTimeout
            End With
            Return True
        Catch ex As Exception
            '   Add error information.
            SetException(ex.Message, "Disconnect()", 32003)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the client is already connected, only the packet size and timeout are pushed to it. No
    ''' new connection is opened and True is returned.
    ''' </summary>
    Public Function Connect(Optional blnForceReconnect As Boolean = False) As Boolean
        Try
            ClearErrors()
            If blnForceReconnect Then
                Me.Disconnect()
                ' Discards any error left by the forced Disconnect, so LastError reflects only the
                ' outcome of the connect.
                ClearErrors()
            End If
            With MySender
                .IP_PacketSize = PacketSize
                .ConnectionTimeOut = ConnectionTimeout
                If .Connected = False Then
                    If IPAddress.Length = 0 Then
                        '   Make the TCP/IP connection from this client instance until 
                        '   something within the host calls .Disconnect.
                        If .OpenConnection(PortNumber) = False Then
                            ' The number 43003 marks failures the client reports itself.
                            ' Exceptions caught below get a number specific to each method.
                            SetException(.LastError, "Connect()", 43003)
                            Return False
                        End If
                    Else
                        If Not .OpenConnection(IPAddress, PortNumber) Then
                            SetException(.LastError, "Connect()", 43003)
                            Return False
                        End If
                    End If
                End If
            End With
            Return True
        Catch ex As Exception
            '   Add error information.
            SetException(ex.Message, "Connect()", 234090)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the connection on demand with the same settings and address choice as Connect. A
    ''' connection stays open after a successful send for reuse by later calls.
    ''' </summary>
    Public Function SendData(ByVal strValue As String) As Boolean
        Try
            With MySender
                If .Connected = False Then
                    .IP_PacketSize = PacketSize
                    .ConnectionTimeOut = ConnectionTimeout
                    If IPAddress.Length = 0 Then
                        '   Make the TCP/IP connection from this client instance until 
                        '   something within the host calls .Disconnect.
                        If .OpenConnection(PortNumber) = False Then
                            SetException(.LastError, "SendData()", 43003)
                            Return False
                        End If
                    Else
                        If Not .OpenConnection(IPAddress, PortNumber) Then
                            SetException(.LastError, "SendData()", 43003)
                            Return False
                        End If
                    End If
                End If

                '   Send the data; on failure record the error and disconnect.
                If Not .SendData(strValue) Then
                    SetException(.LastError, "SendData()", 43003)
                    ' Dropping the connection leaves Connected False, so the next SendData call
                    ' tries to open a fresh connection before sending.
                    .Disconnect()
                    Return False
                End If
            End With
            Return True
        Catch ex As Exception
            '   Add error information.
            SetException(ex.Message, "SendData()", 34340)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Read only when a connection is opened, so a change takes effect on the next connect.
    ''' </summary>
    Property PortNumber As Integer
        Get
            Return portNumberValue
        End Get
        Set(ByVal val As Integer)
            portNumberValue = val
        End Set
    End Property
    ''' <summary>
    ''' An empty string selects the port-only open. Any other value is passed along with PortNumber.
    ''' </summary>
    Property IPAddress As String
        Get
            Return ipAddressValue
        End Get
        Set(ByVal val As String)
            ipAddressValue = val
        End Set
    End Property
End Class
