' Sends HL7 messages over TCP to a listener and collects the listener's acknowledgement.
' SendHL7Message checks the target, opens the RouterClient connection, wraps the message in begin
' and end markers, then starts SendMessageToListener on a background thread. That thread sends the
' data and, when acknowledgements are awaited, polls _AckBuffer until it is complete, cancelled or
' timed out; the data-arrival handler fills that buffer. The calling thread loops until the worker
' ends, raising WaitingForHL7Acknowledgement so the host can cancel, then reads the MSA segment of
' the reply. Errors are stored in LastException instead of being thrown, and both threads share
' _AckBuffer, _CancelThread, _SendBuffer, RouterState and HL7MessageWasDelivered.
Imports UltraPortHL7FW462.modAlraRixCommon
Public Class HL7Router
    Public Property LastException As HL7Exception = New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Every failure path in the class ends here, so a caller reads the outcome from LastError
    ''' after a False return. Any exception raised while storing the error is swallowed, so
    ''' recording an error can never fail the caller.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            ' keep eating I suppose
        End Try

    End Sub

    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExceptionMessage
        End Get
    End Property
    ''' <summary>
    ''' Milliseconds the worker thread keeps polling for a complete acknowledgement after the send
    ''' succeeds; at the default of 1000 and 50 ms per poll, that is about 20 polls.
    ''' </summary>
    Public Property WaitForAcknowledgementTimeout As Integer = 1000
    Private _WaitForACK As Boolean = True
    Public Property WaitForAcknowledgement As Boolean
        Get
            Return _WaitForACK
        End Get
        Set(value As Boolean)
            _WaitForACK = value
        End Set
    End Property
    ''' <summary>
    ''' Both markers are first taken from the controller in the constructor, then replaced by each
    ''' message's BOM and EOM at the start of SendHL7Message, before the acknowledgement buffer is
    ''' built with them.
    ''' </summary>
    Friend Property BeginMessageMarker As String = ""
    Friend Property EndMessageMarker As String = ""

    ' socket communication
    Public Enum HL7SenderStateEnum
        enError = -1
        enReady = 0
        enSendingMessage = 1
        enWaitingForAcknowledgement = 2
    End Enum
    ''' <summary>
    ''' Written by the worker thread, which replaces it at the start of every send, and fed by the
    ''' data-arrival handler; the calling thread reads it once the worker has finished.
    ''' </summary>
    Private _AckBuffer As InternalHL7AckObject
    Private _SendBuffer As String = ""
    ''' <summary>
    ''' Cancel flag shared by the calling thread and the worker thread; either one sets it, and the
    ''' worker's polling loop stops when it is True.
    ''' </summary>
    Private _CancelThread As Boolean = False

    ''' <summary>
    ''' Set by the send path, by the worker thread and by the connect and disconnect handlers, so
    ''' its value reflects whichever of them wrote last.
    ''' </summary>
    Public Property RouterState As HL7SenderStateEnum = HL7SenderStateEnum.enReady
    Public Property KeepConnectionOpenAfterSending As Boolean = False
    ' acknowledgement processing
    Friend Property AcknowledgementWasExpected As Boolean = False
    Public Property AcknowledgementWasReceived As Boolean = False
    Private _LastHL7AckReceived As String = ""
    Private _LastHL7AckType As String = "Unknown"
    Public Property HL7MessageWasDelivered As Boolean = False
    Friend ReadOnly Property LastHL7AcknowledgementType As String
        Get
            Return _LastHL7AckType
        End Get
    End Property

    ''' <summary>
    ''' Reads the second field of the second segment. For example, "MSH|x\rMSA|AA|1" with "\r" and
    ''' "|" as delimiters gives "AA". A reply with fewer than two segments or fields raises an index
    ''' error, which is caught and turned into "Unknown"; an empty field also becomes "Unknown".
    ''' </summary>
    Private Function GetAckType(strHL7Ack As String, strFieldDelimiter As String, strSegmentDelimiter As String) As String
        Try
            Dim strAckMessageType As String = Split(Split(strHL7Ack, strSegmentDelimiter)(1), strFieldDelimiter)(1)
            If Len(strAckMessageType) = 0 Then
                strAckMessageType = "Unknown"
            End If
            Return strAckMessageType
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function
    Friend ReadOnly Property LastHL7AcknowledgementReceived As String
        Get
            Return _LastHL7AckReceived
        End Get
    End Property
    ''' <summary>
    ''' Raised on the calling thread while the worker waits for an acknowledgement; setting
    ''' CancelOperation to True closes the connection and aborts the worker.
    ''' </summary>
    Public Event WaitingForHL7Acknowledgement(ByRef CancelOperation As Boolean)
    ''' <summary>
    ''' Runs on the worker thread. A fresh acknowledgement buffer is built before sending, so only
    ''' reply data that arrives for this send can complete it.
    ''' </summary>
    Private Sub SendMessageToListener()
        _AckBuffer = New InternalHL7AckObject(BeginMessageMarker, EndMessageMarker)
        Dim blnSendResults As Boolean = _MyConnection.SendData(_SendBuffer)
        ' A cancel that comes in while SendData is running leaves the state as the calling thread
        ' set it and skips both the error and the acknowledgement handling.
        If _CancelThread Then Return
        If blnSendResults = False Then
            _CancelThread = True
            Dim strMessage As String = _MyConnection.LastError
            RouterState = HL7SenderStateEnum.enError
            ' The connection is closed before the error is recorded, because a successful close
            ' calls ClearErrors and would wipe the message if the order were reversed.
            If IsConnected Then CloseListenerConnection()
            SetException(strMessage, "SendMessageToListener()", 111765)
            HL7MessageWasDelivered = False
        Else
            HL7MessageWasDelivered = True
            If _WaitForACK = True Then
                RouterState = HL7SenderStateEnum.enWaitingForAcknowledgement
                ' Fixed deadline worked out once. The loop below ends on whichever comes first: a
                ' complete acknowledgement, a cancel, or this time.
                Dim tWaitUntil As DateTime = DateTime.Now.AddMilliseconds(WaitForAcknowledgementTimeout)
                Dim nThreadCounter As Integer = 0
                Do
                    ' block and wait
                    _ParentController.Utilities.BlockAndWaitFor(50)
                    nThreadCounter += 1
                    ' After every 21 polls the thread gives up the rest of its time slice, so
                    ' other ready threads get a chance to run.
                    If nThreadCounter > 20 Then
                        nThreadCounter = 0
                        System.Threading.Thread.Sleep(0)
                    End If
                Loop Until _AckBuffer.IsComplete OrElse _CancelThread OrElse DateTime.Now > tWaitUntil
            End If
        End If
    End Sub
    Public Event Sleeping()

    ''' <summary>
    ''' When True the message's raw loaded string is framed and sent in place of its Value.
    ''' </summary>
    Public Property SendRawHL7MessageData As Boolean = False
    Public Function SendHL7Message(oHL7Message As HL7Message) As Boolean
        ' A Static local in an instance method is kept per instance. It marks a send in progress,
        ' so a second call made while one is running (for example from an event handler) is
        ' refused with "Router is busy". Every return path resets it.
        Static blnSendInProgress As Boolean = False
        Try
            If blnSendInProgress Then
                SetException("Router is busy", "Object Error", 692341)
                Return False
            End If
            blnSendInProgress = True
            _CancelThread = False
            ' All per-send results are reset up front so that values left from an earlier send
            ' cannot leak into this one's outcome, whether it succeeds or fails.
            _AckBuffer.Clear()
            _LastHL7AckType = ""
            _LastHL7AckReceived = ""
            _SendBuffer = ""
            AcknowledgementWasReceived = False
            AcknowledgementWasExpected = False
            HL7MessageWasDelivered = False
            With oHL7Message
                BeginMessageMarker = .BOM
                EndMessageMarker = .EOM
                .MessageWasDelivered = False
                .AcknowledgementWasReceived = False
                .AcknowledgementReceivedString = ""
                .AcknowledgementReceivedType = ""
                ' The message's target is copied into the router. The connection logic below reads
                ' only SendToPortNumber and SendToIPAddress.
                SendToPortNumber = .SendToPortNumber
                SendToIPAddress = .SendToIPAddress
            End With
            If PortNumberIsValid(SendToPortNumber) = False Then
                SetException("Invalid port number for TCP/IP Operation", "SendHL7Message()", 6212391)
                blnSendInProgress = False
                Return False
            End If
            ' An empty address is allowed and is not format-checked; OpenConnectionToListener then
            ' opens by port number alone.
            If Len(SendToIPAddress) > 0 Then
                If TCPIPAddressIsValid(SendToIPAddress) = False Then
                    SetException("Invalid TCP/IP address (format error)", "SendHL7Message()", 6212383)
                    blnSendInProgress = False
                    Return False
                End If
            End If

            ' Errors are cleared only after validation passes, so a validation failure still
            ' leaves its message in LastError.
            ClearErrors()
            ' Recorded before the send, so it reflects whether an acknowledgement was awaited for
            ' this message even if WaitForAcknowledgement changes later.
            AcknowledgementWasExpected = _WaitForACK
            RouterState = HL7SenderStateEnum.enReady    ' no errors so far and no ack data
            ' Open the connection. If the connection is already open, then leave it alone.
            If IsConnected = False Then
                Reset()
                If OpenConnectionToListener(True) = False Then
                    RouterState = HL7SenderStateEnum.enError
                    blnSendInProgress = False
                    Return False
                End If
            End If
            RouterState = HL7SenderStateEnum.enSendingMessage
            If SendRawHL7MessageData Then
                ' The message travels as begin marker + content + end marker, the same framing the
                ' acknowledgement buffer is built to recognise.
                _SendBuffer = BeginMessageMarker & oHL7Message.RawLoadedHL7String & EndMessageMarker
            Else
                _SendBuffer = BeginMessageMarker & oHL7Message.Value & EndMessageMarker
            End If
            ' check to see if we need to abort the operation before sending the data\wait for ackowledgement
            Dim blnCancelOperation As Boolean = False
            If blnCancelOperation Then
                If IsNothing(_AckBuffer) = False Then
                    _AckBuffer.Clear()
                End If
                _SendBuffer = ""
                Reset()
                RouterState = HL7SenderStateEnum.enReady
                SetException("Operation Cancelled", "SendHL7Message()", 554312)
                blnSendInProgress = False
                Return False
            End If
            ' Create the thread to perform the actual send and wait for ack. 
            Dim objThread As New System.Threading.Thread(AddressOf SendMessageToListener)
            objThread.IsBackground = True
            objThread.Priority = Threading.ThreadPriority.Normal
            objThread.Start()
            ' First check after 500 ms. While the worker is waiting for an acknowledgement, the
            ' event is raised again every 100 ms; while it is still sending, the next check is
            ' pushed 100 seconds out.
            Dim tWaitUntil As DateTime = DateTime.Now.AddMilliseconds(500)
            Dim nThreadCounter As Integer = 0
            Do While objThread.IsAlive
                ' Keeping checking to see if the thread ends
                If Not _CancelThread Then
                    If DateTime.Now >= tWaitUntil Then
                        blnCancelOperation = False
                        If RouterState = HL7SenderStateEnum.enWaitingForAcknowledgement Then
                            RaiseEvent WaitingForHL7Acknowledgement(blnCancelOperation)
                            tWaitUntil = DateTime.Now.AddMilliseconds(100)

                        Else
                            tWaitUntil = DateTime.Now.AddSeconds(100)

                        End If
                    End If
                    If blnCancelOperation Then
                        _CancelThread = True
                        CloseListenerConnection()
                        ' The connection is closed before the abort, so a worker blocked in
                        ' SendData or in its polling loop is released and its own checks see
                        ' _CancelThread set.
                        objThread.Abort()
                    Else
                        ' block and wait
                        _ParentController.Utilities.BlockAndWaitFor(30)
                        nThreadCounter += 1
                        If nThreadCounter > 20 Then
                            System.Threading.Thread.Sleep(0)
                            nThreadCounter = 0
                            RaiseEvent Sleeping()
                        End If
                    End If
                End If
            Loop
            ' the thread is no longer active
            If HL7MessageWasDelivered Then
                blnCancelOperation = False
                oHL7Message.MessageWasDelivered = True
                _CancelThread = blnCancelOperation
            End If

            ' The close comes before SetException because a successful close clears errors.
            If _CancelThread Then
                CloseListenerConnection()
                SetException("Operation Cancelled")
                blnSendInProgress = False
                Return False
            End If

            If _WaitForACK = True Then
                ' we were supposed to wait for an ACK
                If _AckBuffer.IsComplete Then
                    Dim hlAck As HL7Message = _ParentController.NewHL7Message()
                    _LastHL7AckReceived = _AckBuffer.HL7String
                    If hlAck.LoadHL7MessageString(_AckBuffer.HL7String) = True Then
                        oHL7Message.AcknowledgementReceivedString = _AckBuffer.HL7String
                        Dim hlMSASegment As HL7Segment = hlAck.GetSegment("MSA", 1)
                        ' A reply that parses but has no MSA segment counts as not received and is
                        ' typed "NOMSA", which lets callers tell it apart from a timeout, where
                        ' the type is empty.
                        If IsNothing(hlMSASegment) Then
                            AcknowledgementWasReceived = False
                            oHL7Message.AcknowledgementWasReceived = False
                            _LastHL7AckType = "NOMSA"
                        Else
                            AcknowledgementWasReceived = True
                            oHL7Message.AcknowledgementWasReceived = True
                            ' The acknowledgement type is the first component of the MSA segment's
                            ' first field, read from the parsed reply and not with GetAckType.
                            _LastHL7AckType = hlMSASegment(1, True).ComponentValue(1, 1)
                        End If
                        oHL7Message.AcknowledgementReceivedType = _LastHL7AckType
                    Else
                        AcknowledgementWasReceived = False
                        oHL7Message.AcknowledgementWasReceived = False
                        oHL7Message.AcknowledgementReceivedString = ""
                        oHL7Message.AcknowledgementReceivedType = ""

                    End If
                Else
                    AcknowledgementWasReceived = False
                    oHL7Message.AcknowledgementWasReceived = False
                    oHL7Message.AcknowledgementReceivedString = ""
                    oHL7Message.AcknowledgementReceivedType = ""
                    _LastHL7AckReceived = ""
                    _LastHL7AckType = ""

                End If
            Else
                oHL7Message.AcknowledgementWasReceived = False
                oHL7Message.AcknowledgementReceivedString = ""
                oHL7Message.AcknowledgementReceivedType = ""
                _LastHL7AckReceived = ""
                _LastHL7AckType = ""

            End If
            ' With KeepConnectionOpenAfterSending set, the next SendHL7Message finds IsConnected
            ' True and reuses the open connection without a Reset.
            If KeepConnectionOpenAfterSending = False Then
                CloseListenerConnection()
            End If
            RouterState = HL7SenderStateEnum.enReady
            blnSendInProgress = False
            Return True
        Catch ex As Exception
            ' The state is set back to ready so the router can be used again after an unexpected
            ' exception. The connection is left as it was.
            SetException(ex.Message, "SendHl7Message()", 377651)

            RouterState = HL7SenderStateEnum.enReady
            blnSendInProgress = False
            Return False
        End Try
    End Function

    Public Property Tag As String = ""
    Public Property IntegerTag As Integer = 0
    ''' <summary>
    ''' Declared WithEvents, so each new RouterClient assigned in Reset or Clear has the handlers
    ''' below moved onto it automatically.
    ''' </summary>
    Private WithEvents _MyConnection As New RouterClient
    ' connection 

    Friend Property SendToIPAddress As String = ""
    ''' <summary>
    ''' A ReadOnly auto-property, so the class writes it through its backing field
    ''' _ConnectedToIPAddress, which the connect and disconnect handlers and the close paths update.
    ''' </summary>
    Public ReadOnly Property ConnectedToIPAddress As String = ""
    ''' <summary>
    ''' A new GUID is generated per router instance when the router is constructed.
    ''' </summary>
    Friend ReadOnly Property SenderHandle As String = System.Guid.NewGuid.ToString

    Public ReadOnly Property ConnectedToPortNumber As Integer = 0
    Friend Property SendToPortNumber As Integer = 0
    ''' <summary>
    ''' Replaces the client with one using a packet size of 4096 and forgets the connected endpoint.
    ''' The send target is kept, unlike in Clear.
    ''' </summary>
    Public Function Reset() As Boolean
        Try

            If IsConnected Then
                CloseListenerConnection()
            End If
            _MyConnection = New RouterClient
            _MyConnection.IP_PacketSize = 4096
            _ConnectedToIPAddress = ""
            _ConnectedToPortNumber = 0
            ClearErrors()
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Clear()", 542211)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Full reset. It closes the connection, builds a client with a packet size of 1024 and empties
    ''' the send target as well. Because it also clears errors, callers that want to report a
    ''' failure call it before SetException.
    ''' </summary>
    Public Sub Clear()
        Try

            CloseListenerConnection()
            System.Threading.Thread.Sleep(0)
            _MyConnection = New RouterClient
            _MyConnection.IP_PacketSize = 1024
            SendToIPAddress = ""
            SendToPortNumber = 0
            _ConnectedToIPAddress = ""
            _ConnectedToPortNumber = 0
            ClearErrors()
        Catch ex As Exception
            SetException(ex.Message, "Clear()", 542211)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when there is nothing to close. The connected endpoint is emptied only when the
    ''' result is True; after a failed disconnect it keeps its old values.
    ''' </summary>
    Public Function CloseListenerConnection() As Boolean
        Try
            With _MyConnection
                If .Connected Then
                    If .Disconnect = False Then
                        SetException(.LastError, "CloseListenerConnection()", 678712)
                        Return False
                    Else
                        System.Threading.Thread.Sleep(0)
                        ClearErrors()
                        _ConnectedToIPAddress = ""
                        _ConnectedToPortNumber = 0
                        Return True
                    End If
                Else
                    ClearErrors()
                    _ConnectedToIPAddress = ""
                    _ConnectedToPortNumber = 0
                    Return True
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "CloseListenerConnection()", 458991)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Any exception from the client is reported as not connected rather than raised.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Try
                Return _MyConnection.Connected
            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Works on the target already stored in SendToIPAddress and SendToPortNumber. An open
    ''' connection is kept only when no reconnect is forced and it already points at that target;
    ''' otherwise it is dropped and reopened.
    ''' </summary>
    Friend Function OpenConnectionToListener(blnForceReconnect As Boolean) As Boolean
        Try
            With _MyConnection
                If .Connected Then
                    If blnForceReconnect Then
                        .Disconnect()
                    ElseIf ConnectedToIPAddress <> SendToIPAddress Or ConnectedToPortNumber <> SendToPortNumber Then
                        .Disconnect()
                    Else
                        ' already connected to this listener,
                        ClearErrors()
                        Return True
                    End If
                End If
                ClearErrors()
                ' The port is checked here as well because the public overloads store a port
                ' before delegating to this method.
                If modAlraRixCommon.ValidPortNumber(SendToPortNumber) = False Then
                    SetException("Invalid Port Number. Must be > 0 and < 65536", "OpenConnectionToListener()", 433876)
                    Return False
                End If
                .ConnectionTimeOut = ConnectionTimeoutMS

                ' An empty address makes the client open by port number alone; a non-empty one
                ' uses the address and port. The two failure paths differ only in their error
                ' number.
                If Len(SendToIPAddress) = 0 Then
                    If .OpenConnection(SendToPortNumber) = False Then
                        Dim strLastError As String = .LastError
                        ' If the client gives no reason, a generic message is stored so that
                        ' LastError is never empty after a failed open.
                        If Len(strLastError) = 0 Then strLastError = "Cannot connect to HL7 Listener"
                        SetException(strLastError, "OpenConnectionToListener()", 344787)
                        Return False
                    End If
                Else
                    ' send to the specified IP address
                    If .OpenConnection(SendToIPAddress, SendToPortNumber) = False Then
                        Dim strLastError As String = .LastError
                        If Len(strLastError) = 0 Then strLastError = "Cannot connect to HL7 Listener"
                        SetException(strLastError, "OpenConnectionToListener()", 344788)
                        Return False
                    End If
                End If
                ' Returns the client's live connection flag rather than True, so an open call that
                ' reports success without connecting still yields False.
                Return .Connected
            End With
        Catch ex As Exception
            SetException(ex.Message, "OpenConnectionToListener()", 76987)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Port-only variant. It always empties the stored address first, so any later open goes by
    ''' port alone. A connection is kept only when the port is unchanged and no reconnect is forced.
    ''' </summary>
    Public Function OpenConnectionToListener(nPortNumber As Integer, blnForceReconnect As Boolean) As Boolean
        Try
            Dim blnCloseAndReopen As Boolean = False
            SendToIPAddress = ""
            If nPortNumber <> SendToPortNumber Then
                blnCloseAndReopen = True
            Else
                If blnForceReconnect Then
                    blnCloseAndReopen = True
                End If
            End If
            With _MyConnection
                If .Connected Then
                    If blnCloseAndReopen Then
                        .Disconnect()
                    Else
                        ' no change, leave it open
                        ClearErrors()
                        Return True
                    End If
                End If
            End With
            SendToPortNumber = nPortNumber
            Return OpenConnectionToListener(blnForceReconnect)
        Catch ex As Exception
            SetException(ex.Message, "OpenConnectiontoHL7Listener()", 76986)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the address and port only after deciding whether to drop the current connection,
    ''' since that decision compares the new values with the old stored ones.
    ''' </summary>
    Public Function OpenConnectionToListener(strSendToIPAddress As String, nPortNumber As Integer, Optional blnForceReconnect As Boolean = False) As Boolean
        Try
            Dim blnCloseAndReopen As Boolean = False

            If strSendToIPAddress <> SendToIPAddress Or nPortNumber <> SendToPortNumber Then
                blnCloseAndReopen = True
            Else
                If blnForceReconnect Then
                    blnCloseAndReopen = True
                End If
            End If

            With _MyConnection
                If .Connected Then
                    If blnCloseAndReopen Then
                        .Disconnect()
                    Else
                        ' no change, leave it open
                        ClearErrors()
                        Return True
                    End If
                End If
            End With

            SendToIPAddress = strSendToIPAddress
            SendToPortNumber = nPortNumber
            Return OpenConnectionToListener(blnForceReconnect)
        Catch ex As Exception
            SetException(ex.Message, "OpenConnectiontoHL7Listener()", 76987)
            Return False
        End Try
    End Function
    Public Property ConnectionTimeoutMS As Integer = 1000

    ''' <summary>
    ''' Resolves the host name to an address and then tests that address, so an unknown name fails
    ''' before any socket is opened.
    ''' </summary>
    Public Function TestConnectionToDNSHost(strDNSHostName As String, nPortNumber As Integer) As Boolean
        Try
            ClearErrors()
            Dim strIPAddress As String = ""

            Dim oLookup As New UltraPortDNSLookup
            If oLookup.HostNameExists(strDNSHostName) = False Then
                ' not on the network
                Clear()
                SetException("DNS Host Name [" & strDNSHostName & "] not found on the network", "TestConnectionToDNSHost()", 21344)
                Return False
            Else
                strIPAddress = oLookup.LookupHostName(strDNSHostName)
            End If
            Return TestConnection(strIPAddress, nPortNumber)
        Catch ex As Exception
            Clear()
            SetException(ex.Message, "TestConnection()", 433789)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes a connection to check that the listener is reachable. Clear runs before and
    ''' after, so the router is left without a target or connection whatever the result.
    ''' </summary>
    Public Function TestConnection(strSendToIPAddress As String, nPortNumber As Integer) As Boolean
        Try
            ClearErrors()
            If modAlraRixCommon.ValidPortNumber(nPortNumber) = False Then
                SetException("Invalid Port Number. Must be > 0 and < 65536", "TestConnection()", 433861)
                Return False
            End If
            If TCPIPAddressIsValid(strSendToIPAddress) = False Then
                SetException("Invalid TCP/IP Address [" & strSendToIPAddress & "]", "TestConnection()", 433861)
                Return False
            End If
            Clear()
            If OpenConnectionToListener(strSendToIPAddress, nPortNumber, True) = False Then
                ' could not open it so return false. 
                Dim strLastError As String = LastError
                Clear()
                SetException(strLastError, "TestConnection()")
                Return False
            Else
                ' the connection is good so close it and return true
                CloseListenerConnection()
                Clear()
                Return True
            End If
        Catch ex As Exception
            Clear()
            SetException(ex.Message, "TestConnection()", 433789)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Port-only test. After a failed open, Clear wipes the error that OpenConnectionToListener
    ''' stored, so this returns False with LastError empty.
    ''' </summary>
    Public Function TestConnection(nPortNumber As Integer) As Boolean
        Try
            ClearErrors()
            If modAlraRixCommon.ValidPortNumber(nPortNumber) = False Then
                SetException("Invalid Port Number. Must be > 0 and < 65536", "TestConnection()", 433861)
                Return False
            End If
            Clear()
            If OpenConnectionToListener(nPortNumber, True) = False Then
                ' could not open it so return false. 
                Clear()
                Return False
            Else
                ' the connection is good so close it and return true
                CloseListenerConnection()
                Clear()
                Return True
            End If
        Catch ex As Exception
            Clear()

            SetException(ex.Message, "TestConnection()", 433789)
            Return False
        End Try
    End Function
    Public Function TCPIPAddressIsValid(strIPAddress As String) As Boolean
        Try
            ' Any exception from the validator counts as an invalid address.
            Return _ParentController.Utilities.ValidTCPIPAddress(strIPAddress)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function PortNumberIsValid(intPortNumber As Integer) As Boolean
        Return modAlraRixCommon.ValidPortNumber(intPortNumber)
    End Function
    Public Function PortNumberIsValid(strPortNumber As String) As Boolean
        Try
            ' Text that CInt cannot convert, such as "" or "abc", raises an exception that is
            ' caught and treated as an invalid port.
            Return modAlraRixCommon.ValidPortNumber(CInt(strPortNumber))
        Catch ex As Exception
            Return False
        End Try
    End Function
#Region "Constructor and Destructor"
    Private ReadOnly _ParentController As UltraPortHL7Controller
    ''' <summary>
    ''' Friend constructor, so routers are built by the controller; the parent supplies the default
    ''' markers and the utilities used for waiting and address checks.
    ''' </summary>
    Friend Sub New(oParentDefinition As UltraPortHL7Controller)
        _ParentController = oParentDefinition
        BeginMessageMarker = oParentDefinition.BOM
        EndMessageMarker = oParentDefinition.EOM
        ' A buffer is built at construction so that SendHL7Message can clear it and the
        ' data-arrival handler can fill it before any send has run.
        _AckBuffer = New InternalHL7AckObject(BeginMessageMarker, EndMessageMarker)
    End Sub
#End Region

    ''' <summary>
    ''' Stores the endpoint the client reports; OpenConnectionToListener compares it with the stored
    ''' target to decide whether the open connection can be reused.
    ''' </summary>
    Private Sub _MyConnection_SimpleSocketConnected(RouterID As String, nConnectedToPortNumber As Integer, strConnectedToIPAddress As String) Handles _MyConnection.SimpleSocketConnected
        Try
            _ConnectedToIPAddress = strConnectedToIPAddress
            _ConnectedToPortNumber = nConnectedToPortNumber
            RouterState = HL7SenderStateEnum.enReady
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Ends in the ready state rather than the error state, even when the disconnect happens in the
    ''' middle of a send.
    ''' </summary>
    Private Sub _MyConnection_SimplesocketDisconnected(RouterID As String, nConnectedToPortNumber As Integer, strConnectedToIPAddress As String) Handles _MyConnection.SimplesocketDisconnected
        _ConnectedToIPAddress = ""
        _ConnectedToPortNumber = 0
        RouterState = HL7SenderStateEnum.enReady
    End Sub

    ''' <summary>
    ''' Reply data is added only while acknowledgements are awaited; the buffer itself joins the
    ''' chunks and decides when a framed reply is complete.
    ''' </summary>
    Private Sub _MyConnection_SimplesocketDataArrival(RouterID As String, SocketData As String, nConnectedToPortNumber As Integer, strConnectedToIPAddress As String) Handles _MyConnection.SimplesocketDataArrival
        If _WaitForACK Then
            'update our ACK buffer
            If IsNothing(_AckBuffer) = False Then
                _AckBuffer.AddString(SocketData)
            End If
        End If
        ' if we are not supposed to wait for an ACK, ignore any data coming back and throw it away.
    End Sub

    ''' <summary>
    ''' The Static counter is kept per instance and yields the thread once every 150001 calls;
    ''' bCancelWaiting is never set, so the client is not told to stop waiting.
    ''' </summary>
    Private Sub _MyConnection_WaitingForDataPacket(ByRef bCancelWaiting As Boolean) Handles _MyConnection.WaitingForDataPacket
        Try
            Static nWaitThreadCounter As Integer = 0
            nWaitThreadCounter += 1
            If nWaitThreadCounter > 150000 Then
                nWaitThreadCounter = 0
                System.Threading.Thread.Sleep(0)
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
