' Wraps one TCP socket for a SimpleIPListener. It is either an accepted connection (first
' constructor, then BeginReceiving) or an outbound one (second constructor, then Connect). Reads
' run as an asynchronous loop: each completed read raises events and re-arms BeginReceive with the
' same state object, until a zero-byte read, an inactive listener or an exception ends it. The
' parent's IsNativeIPListener chooses the handling. In the other mode, text builds up in a buffer
' and the whole buffer goes to handlers; in native mode each chunk goes out as text or bytes, and
' any reply a handler sets is sent back.
Option Explicit On

Imports System.Net
Imports System.Net.Sockets

Class SimpleIPSocket
    Private oParent As SimpleIPListener
    ''' <summary>
    ''' Set from the parent in the accepting constructor only; the outbound constructor leaves it
    ''' False, so outbound sockets take the native path.
    ''' </summary>
    Private blnIsHL7Listener As Boolean = False
    Private m_LastActivity As Date 'Last socket activity
    Private m_SocketID As String 'SocketID allows client to identify this class
    Private m_tmpSocket As Socket 'The socket itself
    ''' <summary>
    ''' Collects decoded text across reads when blnIsHL7Listener is set and is emptied only when the
    ''' peer closes, so each socketDataArrival in that mode carries everything received so far.
    ''' </summary>
    Private m_recBuffer As String = "" '

    Public Event socketDisconnected(ByVal SocketID As String)
    Public Event HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event HL7ErrorPacket(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)

    Public Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    Public Event socketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event socketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
    Public Event socketConnected(ByVal SocketID As String)
    Public Event ReplySent(ByVal SocketID As String, ByVal ReplyData As String)
    Public Event HL7ReplySent(ByVal SocketID As String, ByVal HL7Reply As String)
    Public Event HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerMessage, ByVal sToIP As String, ByVal nToPort As Integer)

    ''' <summary>
    ''' Does not start reading; BeginReceiving must be called afterwards or no data is ever
    ''' received.
    ''' </summary>
    Public Sub New(ByVal tmp_Socket As Socket, ByVal tmp_SocketID As String, ByVal obParent As SimpleIPListener)
        oParent = obParent
        If obParent.IsNativeIPListener = True Then
            blnIsHL7Listener = False
        Else
            blnIsHL7Listener = True
        End If
        m_LastActivity = DateAdd(DateInterval.Day, -1, Now()) 'New arrivals are considered inactive.
        m_SocketID = tmp_SocketID 'Identify this class
        m_tmpSocket = tmp_Socket 'Reference the socket we are encapsulating
    End Sub
    ''' <summary>
    ''' Starts listening for data; the controller calls it once its handlers are attached, so no
    ''' data arrives before anyone hears it.
    ''' </summary>
    Friend Sub BeginReceiving()
        ' IP_PacketSize from the parent caps how many bytes a single read can deliver.
        Dim MyState As New StateObject(oParent.IP_PacketSize)
        MyState.WorkSocket = m_tmpSocket
        m_tmpSocket.BeginReceive(MyState.Buffer, 0, MyState.BufferSize, 0, AddressOf onDataArrival, MyState)
    End Sub
    ''' <summary>
    ''' Outbound constructor: the socket is an unconnected IPv4 TCP socket and m_SocketID is never
    ''' assigned, so events from this instance carry Nothing as the ID.
    ''' </summary>
    Public Sub New(ByVal obParent As SimpleIPListener)
        oParent = obParent
        m_LastActivity = DateAdd(DateInterval.Day, -1, Now()) 'New arrivals are considered inactive.
        m_tmpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    End Sub
    Public Sub Send(ByVal tmp_Data As String)
        Try
            ' Encoding.Default is also used to decode received text, so replies use the same
            ' encoding as incoming data.
            Dim byteData() As Byte = System.Text.Encoding.Default.GetBytes(tmp_Data)
            Dim MyState As New StateObject(byteData.Length + 2)
            'Update latest socket activity time
            m_LastActivity = Now()

            'Send the data
            MyState.WorkSocket = m_tmpSocket
            ' Returns at once; onSendComplete finishes the send and stamps LastActivity a second
            ' time.
            m_tmpSocket.BeginSend(byteData, 0, byteData.Length, 0, AddressOf onSendComplete, MyState)
        Catch ex As System.Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Shutdown throws on a socket that is not connected; the Catch still closes it and reports
    ''' False.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            m_tmpSocket.Shutdown(SocketShutdown.Both)
            m_tmpSocket.Close()
            Return True
        Catch ex As System.Exception
            m_tmpSocket.Close()
            Return False
        End Try
    End Function
    Public Sub Connect(ByVal hostIP As String, ByVal hostPort As Integer)
        ' Only numeric addresses are accepted; a host name makes Parse throw before any connection
        ' attempt.
        Dim IP As IPAddress = IPAddress.Parse(hostIP)
        Dim ep As New IPEndPoint(IP, hostPort)

        Dim tmpSocket As Socket = m_tmpSocket

        Try
            ' The socket travels as the async state so onConnectionComplete can read it back.
            tmpSocket.BeginConnect(ep, New AsyncCallback(AddressOf onConnectionComplete), tmpSocket)
            m_LastActivity = Now()
        Catch ex As System.Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' The upper bound of Random.Next is exclusive, so results run from 1 to 9.
    ''' </summary>
    Public Function GetRandomNum() As Integer
        Try
            Dim R As New Random()
            Return R.Next(1, 10)
        Catch ex As System.Exception
            Return 5
        End Try
    End Function

#Region "Async methods"
    Private Sub onDataArrival(ByVal ar As IAsyncResult)
        Try
            Dim cState As StateObject = CType(ar.AsyncState, StateObject)
            Dim clientSocket As Socket = cState.WorkSocket
            Dim strTmp As String = ""

            Dim strReply As String = ""
            Dim count As Integer 'holds number of bytes read
            count = clientSocket.EndReceive(ar)
            ' A zero-byte read means the peer closed the connection.
            If count <= 0 Then
                'Disconnected Connection.
                If blnIsHL7Listener = True AndAlso m_recBuffer.Length > 0 Then
                    RaiseEvent socketClosingDataArrival(m_SocketID, m_recBuffer)
                End If

                m_recBuffer = ""
                RaiseEvent socketDisconnected(m_SocketID)
                Exit Sub
            Else
                ' No new BeginReceive is issued on this path, so the read loop stops here.
                If oParent.ListenerState <> SimpleIPListener.IPListenerState.Listening Then
                    'Close listener as it it not active(paused)
                    Try
                        clientSocket.Shutdown(SocketShutdown.Both)
                        clientSocket.Close()
                        Me.Close()
                    Catch
                    End Try
                    Exit Sub
                End If
                'Update latest socket activity time
                m_LastActivity = Now()
                'Raise DataArrival Event
                If blnIsHL7Listener Then
                    strTmp = System.Text.Encoding.Default.GetString(cState.Buffer, 0, count)
                    m_recBuffer &= strTmp
                    ' Any reply a handler writes into strReply is not sent in this branch.
                    RaiseEvent socketDataArrival(m_SocketID, m_recBuffer, strReply)
                Else
                    If oParent.ReceiveBinaryData Then
                        ' A VB bound gives count + 1 elements, e.g. count 5 makes 6 bytes with a
                        ' trailing zero; the count argument tells handlers how many are valid.
                        Dim byteData(count) As Byte
                        System.Array.Copy(cState.Buffer, byteData, count)
                        RaiseEvent socketBinaryDataArrival(m_SocketID, byteData, count, strReply)
                    Else
                        strTmp = System.Text.Encoding.Default.GetString(cState.Buffer, 0, count)
                        RaiseEvent socketDataArrival(m_SocketID, strTmp, strReply)
                    End If
                    ' Reached only in native mode.
                    If strReply.Length > 0 Then
                        Send(strReply)
                        RaiseEvent ReplySent(m_SocketID, strReply)
                    End If
                End If
            End If
            'Listen for more data
            clientSocket.BeginReceive(cState.Buffer, 0, cState.BufferSize, 0, AddressOf onDataArrival, cState)
        Catch ex As System.Exception
            ' No new read is issued, so any failure ends the loop for this socket.
            RaiseEvent socketDisconnected(m_SocketID)
        End Try

    End Sub
    Private Sub onSendComplete(ByVal ar As IAsyncResult)
        Dim cState As StateObject = CType(ar.AsyncState, StateObject)
        Dim clientSocket As Socket = cState.WorkSocket
        Try
            clientSocket.EndSend(ar)
        Catch ex As System.Exception
            ' A failed send is dropped silently and leaves LastActivity unchanged.
            Exit Sub
        End Try

        'Update latest socket activity time
        m_LastActivity = Now()
    End Sub
    Private Sub onConnectionComplete(ByVal ar As IAsyncResult)
        ' Recovers the socket that Connect passed as the async state.
        m_tmpSocket = CType(ar.AsyncState, Socket)
        Try
            m_tmpSocket.EndConnect(ar)
        Catch ex As System.Exception
            ' A failed connection is reported as a disconnect.
            RaiseEvent socketDisconnected(m_SocketID)
            Exit Sub
        End Try
        m_LastActivity = Now()
        ' Passes the literal "null" rather than m_SocketID.
        RaiseEvent socketConnected("null")
        'Start listening for data
        Dim tmpSocket As Socket = m_tmpSocket
        ' Outbound sockets start their own read loop here instead of waiting for BeginReceiving.
        Dim MyState As New StateObject(oParent.IP_PacketSize)
        MyState.WorkSocket = tmpSocket
        tmpSocket.BeginReceive(MyState.Buffer, 0, MyState.BufferSize, 0, AddressOf onDataArrival, MyState)
    End Sub
#End Region

#Region "Properties"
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
#End Region

End Class
