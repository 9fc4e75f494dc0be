Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' CymeTia Socket
''' </summary>
Friend Class CymeTiaSocket
    ''' <summary>
    ''' Event is fired when the socket is disconnected
    ''' </summary>
    Public Event socketDisconnected(ByVal SocketID As String)
    ''' <summary>
    ''' Event is Fired when an HL7 Packet is received
    ''' </summary>
    Public Event HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    ''' <summary>
    ''' Event is Fired when a PACket that is not in HL7 format is Received.
    ''' </summary>
    Public Event HL7ErrorPacket(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    ''' <summary>
    ''' Event is fired when there is Incoming Data before disconnection
    ''' </summary>
    Public Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    ''' <summary>
    ''' Event is fired when there is Incoming Data
    ''' </summary>
    Public Event socketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    ''' <summary>
    ''' Raised instead of socketDataArrival when the listener is not in HL7 mode and the parent's
    ''' ReceiveBinaryData flag is set; SocketData holds exactly BufferSize bytes.
    ''' </summary>
    Public Event socketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData As Byte(), ByVal BufferSize As Integer, ByRef strReply As String)
    ''' <summary>
    ''' Event is fired when socket has connected on the client side ie. 
    ''' outbound socket
    ''' </summary>
    Public Event socketConnected(ByVal SocketID As String)
    ''' <summary>
    ''' Reply sent to this socket...
    ''' </summary>
    Public Event ReplySent(ByVal SocketID As String, ByVal ReplyData As String)
    ''' <summary>
    ''' Reply sent as HL7 to THa application attached to this socket
    ''' </summary>
    Public Event HL7ReplySent(ByVal SocketID As String, ByVal HL7Reply As String)
    ''' <summary>
    ''' Message forwareded to another service...
    ''' </summary>
    Public Event HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerMessage, ByVal sToIP As String, ByVal nToPort As Integer)
    ''' <summary>
    ''' Owning listener, which supplies the BOM and EOM markers, packet size, proxy settings, binary
    ''' mode and listening state. The parameterless constructor leaves it unset.
    ''' </summary>
    Private oParent As TCPIPListener

    ''' <summary>
    ''' Chooses the receive path: True makes incoming text buffered and framed by
    ''' ProcessDataReceived, False passes each read straight to socketDataArrival or
    ''' socketBinaryDataArrival.
    ''' </summary>
    Private blnIsHL7Listener As Boolean = False
    ''' <summary>
    ''' date time of last activity
    ''' </summary>
    Private m_LastActivity As Date

    ''' <summary>
    ''' socket ID...
    ''' </summary>
    Private m_SocketID As String
    ''' <summary>
    ''' Temp socket
    ''' </summary>
    Private m_tmpSocket As Socket
    ''' <summary>
    ''' Incoming HL7 Socket Buffer
    ''' </summary>
    Private m_recBuffer As String = ""

    ''' <summary>
    ''' sleep time
    ''' </summary>
    Private MySleepyRandom As Integer = 1
    ''' <summary>
    ''' Wraps an accepted inbound socket and posts the first asynchronous receive immediately, so
    ''' obParent must already be fully configured when this runs.
    ''' </summary>
    Sub New(ByVal tmp_Socket As Socket, ByVal tmp_SocketID As String, ByVal obParent As TCPIPListener)
        MySleepyRandom = GetRandomNum()

        oParent = obParent
        If obParent.IsNativeIPListener = True Then
            blnIsHL7Listener = False
        Else
            blnIsHL7Listener = True
        End If

        ' Until any traffic occurs, LastActivity reports a time one day before construction.
        m_LastActivity = DateAdd(DateInterval.Day, -1, Date.Now)
        m_SocketID = tmp_SocketID
        m_tmpSocket = tmp_Socket
        Dim tmpSocket As Socket = tmp_Socket
        ' Receive buffer is sized from the parent's IP_PacketSize; the same StateObject is reused
        ' for every later read on this socket.
        Dim state As New StateObject(oParent.IP_PacketSize)
        state.WorkSocket = tmpSocket
        tmpSocket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf onDataArrival), state)


    End Sub


    ''' <summary>
    ''' Builds an unconnected IPv4 TCP socket for outbound use; Connect must be called before Send,
    ''' and oParent is not assigned here.
    ''' </summary>
    Sub New()
        MySleepyRandom = GetRandomNum()
        m_LastActivity = DateAdd(DateInterval.Day, -1, Date.Now)
        m_tmpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    End Sub

    ''' <summary>
    ''' Encodes with Encoding.Default, the system ANSI code page, so characters outside it may not
    ''' round-trip; the send completes asynchronously in onSendComplete.
    ''' </summary>
    Public Sub Send(ByVal tmp_Data As String)
        Try
            Dim bytDataToSend As Byte() = Encoding.Default.GetBytes(tmp_Data)
            ' Only WorkSocket is read back in onSendComplete; the bytes are passed to BeginSend
            ' directly rather than through this state's buffer.
            Dim state As New StateObject(bytDataToSend.Length + 2)
            m_LastActivity = Date.Now
            state.WorkSocket = m_tmpSocket
            m_tmpSocket.BeginSend(bytDataToSend, 0, bytDataToSend.Length, SocketFlags.None, New AsyncCallback(AddressOf onSendComplete), state)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Shutdown throws if the socket is not connected; the Catch still closes it and returns False.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            m_tmpSocket.Shutdown(SocketShutdown.Both)
            m_tmpSocket.Close()
            Return True
        Catch ex As Exception
            m_tmpSocket.Close()
            Return False
        End Try
    End Function

    Public Sub Connect(ByVal hostIP As String, ByVal hostPort As Integer)
        ' IPAddress.Parse sits outside the Try, so a malformed address throws FormatException to
        ' the caller before any connect starts.
        Dim remoteEP As New IPEndPoint(IPAddress.Parse(hostIP), hostPort)
        Dim tmpSocket As Socket = m_tmpSocket

        Try
            ' The socket itself is passed as async state so onConnectionComplete can finish the
            ' connect on the same instance.
            tmpSocket.BeginConnect(remoteEP, New AsyncCallback(AddressOf onConnectionComplete), tmpSocket)
            m_LastActivity = Date.Now
        Catch ex As Exception
            Throw

        End Try

    End Sub
    ''' <summary>
    ''' Extracts every complete BOM...EOM frame from m_recBuffer, raising HL7MessageArrival for each
    ''' and sending any reply a handler sets; a partial frame is left in the buffer to wait for more
    ''' data.
    ''' </summary>
    Private Sub ProcessDataReceived()
        Try
            Dim intBOMStart As Long
            Dim intEOMStart As Long
            Dim strHL7Packet As String = ""
            Dim strReply As String = ""
            Do
                strReply = ""
                intBOMStart = InStr(m_recBuffer, oParent.BOM)

                If intBOMStart > 0 Then
                    ' Search for EOM starts at the BOM position, so an EOM that appears before the
                    ' first BOM is ignored.
                    intEOMStart = InStr(intBOMStart, m_recBuffer, oParent.EOM)
                    If intEOMStart > 1 Then
                        ' Example: BOM at position 3, EOM at position 20 and an EOM 2 characters
                        ' long take Mid from 3 with length 20 - 3 + 2 = 19, covering positions 3
                        ' through 21 including both markers.
                        strHL7Packet = Mid$(m_recBuffer, intBOMStart, intEOMStart - intBOMStart + Len(oParent.EOM))
                        ' In proxy mode a frame equal to strPROXYPING is echoed back unchanged
                        ' without reaching HL7MessageArrival handlers.
                        If oParent.IsProxy = True Then
                            If strHL7Packet = oParent.strPROXYPING Then
                                strReply = oParent.strPROXYPING
                                Send(strReply)
                                RaiseEvent HL7ReplySent(m_SocketID, strReply)
                            Else
                                ' Exceptions from handlers or Send are swallowed so that the
                                ' remaining frames in the buffer are still processed.
                                Try
                                    RaiseEvent HL7MessageArrival(m_SocketID, strHL7Packet, strReply)  ' this is the Main message Arrival..
                                    If strReply.Length > 0 Then

                                        Send(strReply)
                                        RaiseEvent HL7ReplySent(m_SocketID, strReply)
                                    End If
                                Catch ex As Exception

                                End Try

                            End If
                        Else
                            Try
                                RaiseEvent HL7MessageArrival(m_SocketID, strHL7Packet, strReply)  ' this is the Main message Arrival..
                                If strReply.Length > 0 Then

                                    Send(strReply)
                                    RaiseEvent HL7ReplySent(m_SocketID, strReply)
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                        ' Drops the consumed frame; in the example above the buffer continues from
                        ' position 22.
                        m_recBuffer = Mid$(m_recBuffer, intEOMStart + Len(oParent.EOM))
                        ' Leftover text longer than a BOM that holds no BOM can never start a
                        ' frame, so it goes to HL7ErrorPacket as a whole and the buffer is
                        ' emptied.
                        If m_recBuffer.Length > Len(oParent.BOM) And InStr(1, m_recBuffer, oParent.BOM) = 0 Then
                            strReply = ""
                            RaiseEvent HL7ErrorPacket(m_SocketID, m_recBuffer, strReply)
                            m_recBuffer = ""
                            If strReply.Length > 0 Then
                                Send(strReply)
                                RaiseEvent ReplySent(m_SocketID, strReply)
                            End If
                        End If
                    Else
                        'exit module loop
                        Exit Do
                    End If
                Else
                    ' With no BOM present, the buffer is cut once it passes 4096 characters.
                    ' Example: length 5000 with a 1-character BOM gives Mid from 4995, keeping the
                    ' last 6 characters, enough to hold a BOM split across reads.
                    If m_recBuffer.Length > 4096 Then
                        m_recBuffer = Mid$(m_recBuffer, m_recBuffer.Length - oParent.BOM.Length * 5)
                    End If
                    Exit Do
                End If

            Loop

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Random.Next upper bound is exclusive, so the result ranges from 1 to 9, with 5 as the
    ''' fallback.
    ''' </summary>
    Public Function GetRandomNum() As Integer
        Try
            Dim myRandom As Random = New Random()

            Return myRandom.[Next](1, 10)
        Catch
            Return 5
        End Try

    End Function

    ''' <summary>
    ''' Completion callback for every receive. A zero-byte read means the peer closed; otherwise the
    ''' data is processed and the next receive is posted.
    ''' </summary>
    Private Sub onDataArrival(ByVal ar As IAsyncResult)
        Try
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim tmpSocket As Socket

            tmpSocket = state.WorkSocket

            Dim strData As String
            Dim strReply As String = ""

            Dim intBytesRead As Integer
            intBytesRead = tmpSocket.EndReceive(ar)

            ' Data arriving while the parent is not in the Listening state is discarded and the
            ' connection closed, with no further receive posted.
            If intBytesRead > 0 Then
                '' only read if the host is listening.
                If oParent.ListenerState <> TCPIPListener.HL7ListenerState.Listening Then
                    '' ok.. sorry, we are busy...
                    '' tell socket to shutdown and loose connection.
                    '' We should only get this message if we are starting this up 
                    Try
                        tmpSocket.Shutdown(SocketShutdown.Both)
                        tmpSocket.Close()
                        Me.Close()
                    Catch
                    End Try
                    Exit Sub
                End If

                m_LastActivity = Date.Now

                If blnIsHL7Listener = True Then
                    strData = Encoding.Default.GetString(state.Buffer, 0, intBytesRead)
                    m_recBuffer = m_recBuffer & strData
                    Call ProcessDataReceived()
                Else
                    If oParent.ReceiveBinaryData = True Then
                        ' A right-sized copy is made because state.Buffer is reused by the next
                        ' receive and may be larger than the bytes read.
                        Dim newArray(intBytesRead - 1) As Byte
                        Array.Copy(state.Buffer, newArray, intBytesRead)
                        RaiseEvent socketBinaryDataArrival(m_SocketID, newArray, intBytesRead, strReply)

                    Else
                        strData = Encoding.Default.GetString(state.Buffer, 0, intBytesRead)
                        RaiseEvent socketDataArrival(m_SocketID, strData, strReply)
                    End If

                    If strReply.Length > 0 Then
                        Call Send(strReply)
                        RaiseEvent ReplySent(m_SocketID, strReply)
                    End If

                End If
            Else
                ' An unfinished HL7 frame still buffered at disconnect is handed to
                ' socketClosingDataArrival before being cleared.
                If blnIsHL7Listener = True Then
                    If m_recBuffer.Length > 0 Then
                        RaiseEvent socketClosingDataArrival(m_SocketID, m_recBuffer)
                    End If
                End If
                m_recBuffer = ""
                RaiseEvent socketDisconnected(m_SocketID)
                Exit Sub
            End If

            ' Re-armed only after handlers and replies finish, so reads on one socket are handled
            ' one at a time in arrival order.
            tmpSocket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf onDataArrival), state)
        Catch ex As Exception
            ' Any failure, including EndReceive on a closed socket, is reported as a disconnect
            ' and stops further receives.
            RaiseEvent socketDisconnected(m_SocketID)
        End Try

    End Sub

    ''' <summary>
    ''' Completes a send posted by Send; a failed send closes the socket, and LastActivity is then
    ''' left unchanged.
    ''' </summary>
    Private Sub onSendComplete(ByVal ar As IAsyncResult)
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim tmpSocket As Socket
        tmpSocket = state.WorkSocket
        Try
            tmpSocket.EndSend(ar)
        Catch ex As Exception
            Me.Close()
            Exit Sub
        End Try

        m_LastActivity = Date.Now

    End Sub

    ''' <summary>
    ''' Runs when a BeginConnect from Connect finishes; on success it starts the same receive loop
    ''' that inbound sockets use.
    ''' </summary>
    Private Sub onConnectionComplete(ByVal ar As IAsyncResult)
        m_tmpSocket = CType(ar.AsyncState, Socket)
        Try
            m_tmpSocket.EndConnect(ar)
        Catch ex As Exception
            ' Outbound sockets have no assigned ID, so connection events carry the literal string
            ' "null".
            RaiseEvent socketDisconnected("null")
            Exit Sub
        End Try
        m_LastActivity = Date.Now
        RaiseEvent socketConnected("null")

        Dim tmpSocket As Socket = m_tmpSocket
        Dim state As New StateObject(oParent.IP_PacketSize)
        state.WorkSocket = tmpSocket
        tmpSocket.BeginReceive(state.Buffer, 0, state.BufferSize, SocketFlags.None, New AsyncCallback(AddressOf onDataArrival), state)

    End Sub

    ''' <summary>
    ''' Updated on connect, on each received read and when a send is posted or completes, so callers
    ''' can measure idle time.
    ''' </summary>
    Public ReadOnly Property LastActivity() As Date
        Get
            Return m_LastActivity
        End Get
    End Property

    Public ReadOnly Property SocketID() As String
        Get
            Return m_SocketID

        End Get
    End Property
End Class
