Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The TCP client SimpleSender and HL7Router talk through: opens a connection within
''' ConnectionTimeOut milliseconds, sends text, and raises every piece of text that comes back.
''' </summary>
Friend Class RouterClient
    Public Event SimpleSocketConnected(ByVal RouterID As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String)
    Public Event SimplesocketDisconnected(ByVal RouterID As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String)
    Public Event SimplesocketDataArrival(ByVal RouterID As String, ByVal SocketData As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String)
    ''' <summary>
    ''' Raised about every 10 ms while a connect is pending; a handler that sets bCancelWaiting to
    ''' True stops the wait.
    ''' </summary>
    Public Event WaitingForDataPacket(ByRef bCancelWaiting As Boolean)

    ''' <summary>
    ''' A new GUID per instance, sent with every event so one handler can serve several clients and
    ''' tell them apart.
    ''' </summary>
    Public ReadOnly Property RouterID As String = Guid.NewGuid.ToString
    Public Property ConnectionTimeOut As Integer = 1000
    ''' <summary>
    ''' Size of the receive buffer. It is read only when a connection opens, so a change takes
    ''' effect at the next OpenConnection.
    ''' </summary>
    Public Property IP_PacketSize As Integer = 2048
    Public ReadOnly Property LastError As String = ""
    Private MySocket As Socket = Nothing
    Private MyPortNumber As Integer = 0
    Private MyIPAddress As String = ""

    Public ReadOnly Property Connected As Boolean
        Get
            Return MySocket IsNot Nothing AndAlso MySocket.Connected
        End Get
    End Property

    ''' <summary>
    ''' The port-only form connects to a listener on this machine.
    ''' </summary>
    Public Function OpenConnection(nPortNumber As Integer) As Boolean
        Return OpenConnection(IPAddress.Loopback.ToString, nPortNumber)
    End Function
    ''' <summary>
    ''' Any current connection is dropped first. strIPAddress must be an address literal: a host
    ''' name makes IPAddress.Parse throw, which ends in LastError and False.
    ''' </summary>
    Public Function OpenConnection(strIPAddress As String, nPortNumber As Integer) As Boolean
        Try
            _LastError = ""
            If Connected Then Disconnect()
            Dim oSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim ar As IAsyncResult = oSocket.BeginConnect(IPAddress.Parse(strIPAddress), nPortNumber, Nothing, Nothing)
            Dim tWaitUntil As DateTime = DateTime.Now.AddMilliseconds(ConnectionTimeOut)
            Dim bCancel As Boolean = False
            ' Polls in 10 ms steps until the connect completes, a handler cancels, or the deadline
            ' passes. With the default ConnectionTimeOut of 1000 that is about 100 steps.
            Do Until ar.IsCompleted OrElse bCancel OrElse DateTime.Now > tWaitUntil
                RaiseEvent WaitingForDataPacket(bCancel)
                ar.AsyncWaitHandle.WaitOne(10)
            Loop
            ' A cancel by the handler also ends here while the connect is still pending, with the
            ' same message.
            If Not ar.IsCompleted Then
                oSocket.Close()
                _LastError = "Timed out connecting to " & strIPAddress & ":" & nPortNumber.ToString
                Return False
            End If
            ' EndConnect throws when the connect completed with a failure such as a refusal. The
            ' catch then records it and MySocket stays unchanged.
            oSocket.EndConnect(ar)
            MySocket = oSocket
            MyIPAddress = strIPAddress
            MyPortNumber = nPortNumber
            ' Connected is raised before the first read is posted, so a handler can send at once
            ' without missing the reply.
            RaiseEvent SimpleSocketConnected(RouterID, nPortNumber, strIPAddress)
            Dim oState As New StateObjectRouter(IP_PacketSize)
            oState.WorkSocket = oSocket
            ' Starts one receive chain: each completed read posts the next in OnDataArrival, so
            ' only one read is ever outstanding for this socket.
            oSocket.BeginReceive(oState.Buffer, 0, oState.BufferSize, SocketFlags.None, AddressOf OnDataArrival, oState)
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            Return False
        End Try
    End Function

    Public Function SendData(strData As String) As Boolean
        Try
            _LastError = ""
            If Not Connected Then
                _LastError = "Not connected"
                Return False
            End If
            ' Text goes out as Encoding.Default bytes, the same encoding OnDataArrival decodes
            ' with. No BOM or EOM is added; the caller supplies any framing.
            MySocket.Send(System.Text.Encoding.Default.GetBytes(strData))
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            Return False
        End Try
    End Function

    Public Function Disconnect() As Boolean
        Try
            _LastError = ""
            ' MySocket is cleared before the close. Connected then turns False at once, and the
            ' read that fails on the closed socket finds that its socket is no longer MySocket, so
            ' Disconnect does not run twice.
            Dim oSocket As Socket = MySocket
            If oSocket Is Nothing Then Return True
            MySocket = Nothing
            Try
                ' Shutdown can throw when the peer is already gone. That error is ignored so Close
                ' still runs.
                oSocket.Shutdown(SocketShutdown.Both)
            Catch
            End Try
            oSocket.Close()
            ' MyPortNumber and MyIPAddress are not cleared, so the event names the connection just
            ' closed.
            RaiseEvent SimplesocketDisconnected(RouterID, MyPortNumber, MyIPAddress)
            Return True
        Catch ex As Exception
            _LastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, and SimplesocketDataArrival is raised there. Each read is
    ''' raised as it comes, without regard to message framing: one HL7 message may come in several
    ''' pieces, or several messages in one.
    ''' </summary>
    Private Sub OnDataArrival(ar As IAsyncResult)
        Dim oState As StateObjectRouter = CType(ar.AsyncState, StateObjectRouter)
        Try
            Dim nCount As Integer = oState.WorkSocket.EndReceive(ar)
            ' A count of 0 means the peer closed its side.
            If nCount > 0 Then
                RaiseEvent SimplesocketDataArrival(RouterID, System.Text.Encoding.Default.GetString(oState.Buffer, 0, nCount), MyPortNumber, MyIPAddress)
                oState.WorkSocket.BeginReceive(oState.Buffer, 0, oState.BufferSize, SocketFlags.None, AddressOf OnDataArrival, oState)
                Return
            End If
        Catch ex As Exception
        End Try
        ' The peer closed the connection (or it failed): drop it unless a newer one replaced it.
        If oState.WorkSocket Is MySocket Then Disconnect()
    End Sub
End Class
