''' <summary>
''' Accepts connections through an asynchronous server, keeps each accepted socket in a sorted list
''' keyed by its socket ID, and re-raises that socket's events as its own. On accept, the socket is
''' stored and its handlers attached, then handlers of onConnectionAccept may fill an initial
''' response that is sent before receiving starts. Text, HL7 and binary arrivals pass a ByRef reply
''' outward so handlers can supply one; empty text payloads are dropped. A disconnect closes and
''' removes the socket before onSocketDisconnected fires. Adding, removing on disconnect and
''' SocketCount take MyLockObject, while the other lookups and StopServer read the list without it.
''' </summary>
Friend Class SimpleIPSocketController
    Public Event onHL7MessageForwarded(SocketID As String, oMessage As ListenerMessage, sToIP As String, nToPort As Integer)
    Public Event onHL7MessageArrival(SocketID As String, SocketData As String, ByRef strReply As String)
    Public Event socketClosingDataArrival(SocketID As String, SocketData As String)
    Public Event onConnectionAccept(SocketID As String, ByRef strInitialResponse As String)
    Public Event onConnectionReplyError(SocketID As String, strErrorMessage As String)
    Public Event onSocketDisconnected(SocketID As String)
    Public Event onDataArrival(SocketID As String, SocketData As String, ByRef strReply As String)
    Public Event onBinaryDataArrival(SocketID As String, SocketData As Byte(), BufferSize As Integer, ByRef strReply As String)

    Private oParentHL7 As SimpleIPListener
    ''' <summary>
    ''' Keys are socket IDs and values are SimpleIPSocket objects, so index order in ItembyIndex
    ''' follows key order, not the order of arrival.
    ''' </summary>
    Private m_SocketCol As New SortedList
    Private WithEvents m_ServerSocket As SimpleIPAsyncServer
    Private MyLockObject As New Object

    Public ReadOnly Property SocketCount() As Integer
        Get
            SyncLock MyLockObject
                Return (m_SocketCol.Count)
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' The server is only created here; nothing listens until Start is called.
    ''' </summary>
    Public Sub New(tmp_Port As Long, obParent As SimpleIPListener)
        oParentHL7 = obParent
        m_ServerSocket = New SimpleIPAsyncServer(tmp_Port, oParentHL7)
    End Sub
    Public Function Start() As Boolean
        Try
            ' Any exception from the server is reported as False rather than thrown.
            Start = m_ServerSocket.Start()
        Catch ex As Exception
            Start = False
        End Try
    End Function
    Public Sub StopServer()
        Try
            ' The listening server is closed first, then every stored socket is closed by index,
            ' with each failure swallowed so one bad socket does not stop the rest.
            m_ServerSocket.Close()
            Dim lngCount As Long, i As Long
            Dim pObject As SimpleIPSocket
            For lngCount = 0 To Count - 1
                Try
                    pObject = Me.ItembyIndex(lngCount)
                    If Not pObject Is Nothing Then
                        pObject.Close()
                        pObject = Nothing
                    End If
                Catch ex As Exception

                End Try
            Next
            ' The loop bound is read once, and each pass removes the front entry, so with three
            ' sockets index 0 is removed three times and the list ends empty.
            For i = 0 To Count - 1
                Try
                    pObject = m_SocketCol.GetByIndex(0)
                    m_SocketCol.RemoveAt(0)
                    pObject = Nothing
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
        ' A fresh list is put in place even if some removals failed, so the controller starts over
        ' empty.
        m_SocketCol = Nothing
        m_SocketCol = New SortedList
    End Sub


    ''' <summary>
    ''' With tmp_Return the data gets a trailing CR LF; an unknown ID makes the lookup yield
    ''' Nothing, the Send call throws, and False is returned.
    ''' </summary>
    Public Function Send(tmp_SocketID As String, tmp_Data As String, Optional tmp_Return As Boolean = False) As Boolean
        Try
            If tmp_Return Then
                CType(m_SocketCol.Item(tmp_SocketID), SimpleIPSocket).Send(tmp_Data & vbCrLf)
            Else
                CType(m_SocketCol.Item(tmp_SocketID), SimpleIPSocket).Send(tmp_Data)
            End If
            Send = True
        Catch ex As Exception
            Send = False
        End Try
    End Function


    Public Sub Close(tmp_SocketID As String)
        Try
            If SocketExists(tmp_SocketID) Then
                CType(m_SocketCol.Item(tmp_SocketID), SimpleIPSocket).Close()
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Function SocketExists(strSocketID As String) As Boolean
        Try
            ' IndexOfKey gives -1 for a missing key; a Nothing key throws and ends as False.
            If m_SocketCol.IndexOfKey(strSocketID) >= 0 Then Return True
            Return False
        Catch ex As Exception

            Return False
        End Try
    End Function
    Public Function Add(tmp_Socket As SimpleIPSocket) As Boolean
        Try
            SyncLock MyLockObject
                ' A duplicate ID throws here, so that socket is neither stored nor given handlers
                ' and Add returns False.
                m_SocketCol.Add(tmp_Socket.SocketID, tmp_Socket)
            End SyncLock
            AddHandler tmp_Socket.socketDisconnected, AddressOf SocketDisconnected
            AddHandler tmp_Socket.socketDataArrival, AddressOf SocketDataArrival
            AddHandler tmp_Socket.HL7MessageArrival, AddressOf HL7MessageArrival
            AddHandler tmp_Socket.socketBinaryDataArrival, AddressOf SocketBinaryDataArrival
            AddHandler tmp_Socket.HL7MessageForwarded, AddressOf HL7MessageForwarded
            Add = True
        Catch ex As Exception
            Add = False
        End Try
    End Function
    Default Public ReadOnly Property Item(Key As String) As SimpleIPSocket
        Get
            Try
                Item = CType(m_SocketCol.Item(Key), SimpleIPSocket)
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property ItembyIndex(Key As Integer) As SimpleIPSocket
        Get
            Try
                ' The position is turned into a key first; an out-of-range position throws in
                ' GetKey and yields Nothing.
                Return CType(m_SocketCol.Item(m_SocketCol.GetKey(Key)), SimpleIPSocket)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public Function Exists(SocketID As String) As Boolean
        Try
            ' Unlike SocketExists, this also returns False when the key is present but holds
            ' Nothing.
            If Item(SocketID) Is Nothing Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public ReadOnly Property Count() As Long
        Get
            Try
                Return m_SocketCol.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    Private Sub SocketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData As Byte(), BufferSize As Integer, ByRef strReply As String)
        RaiseEvent onBinaryDataArrival(SocketID, SocketData, BufferSize, strReply)
    End Sub

    Private Sub m_ServerSocket_ConnectionAccept(tmp_Socket As SimpleIPSocket) Handles m_ServerSocket.ConnectionAccept
        ' The result of Add is not checked, so the greeting and receiving below go ahead even when
        ' the ID was already stored.
        Add(tmp_Socket)

        ' Starts empty; a handler may set it through the ByRef argument, and only a non-empty
        ' value is sent.
        Dim strInitResponse As String = ""

        RaiseEvent onConnectionAccept(tmp_Socket.SocketID, strInitResponse)
        Try
            If strInitResponse.Length > 0 Then
                tmp_Socket.Send(strInitResponse)
            End If
        Catch ex As Exception
            ' A failed greeting is reported by event, and receiving still starts below.
            RaiseEvent onConnectionReplyError(tmp_Socket.SocketID, ex.Message)
        End Try
        ' Receiving starts last, after handlers are attached and any greeting has been sent.
        tmp_Socket.BeginReceiving()
    End Sub

    Public Function SendData(ByVal strSocketID As String, ByVal strDataPacket As String) As Boolean
        Try
            ' Checking first means an unknown ID returns False without an exception being thrown.
            If SocketExists(strSocketID) = False Then
                Return False
            End If
            CType(m_SocketCol(strSocketID), SimpleIPSocket).Send(strDataPacket)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub SocketDisconnected(ByVal SocketID As String)
        ' The socket is closed before it is removed, and the event is raised afterwards so its
        ' handlers find the ID already gone.
        Close(SocketID)
        SyncLock MyLockObject
            m_SocketCol.Remove(SocketID)
        End SyncLock
        RaiseEvent onSocketDisconnected(SocketID)
    End Sub

    Private Sub SocketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        ' Zero-length text is not passed on, leaving strReply as the socket set it.
        If SocketData.Length > 0 Then
            RaiseEvent onDataArrival(SocketID, SocketData, strReply)
        End If
    End Sub

    Private Sub HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerMessage, sToIP As String, nToPort As Integer)
        RaiseEvent onHL7MessageForwarded(SocketID, oMessage, sToIP, nToPort)
    End Sub

    Private Sub HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        If SocketData.Length > 0 Then
            RaiseEvent onHL7MessageArrival(SocketID, SocketData, strReply)
        End If
    End Sub

End Class
