''' <summary>
''' Tracks the live connections of one listening port in a SortedList keyed by SocketID. Accepts
''' from SimpleIPAsyncServer arrive in m_ServerSocket_ConnectionAccept, which stores the socket and
''' subscribes to its events. Those events are re-raised under this class's own event names, so
''' callers deal with a single object. A disconnect closes the socket and removes its entry, and
''' StopServer tears down the listener and every stored socket. Add, removal on disconnect and
''' SocketCount take MyLockObject.
''' </summary>
Class SimpleIPSocketController
    Private MyLockObject As New Object
    Private oParentHL7 As SimpleIPListener

    Private m_SocketCol As New SortedList
    Private WithEvents m_ServerSocket As SimpleIPAsyncServer

    Public Event onHL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerMessage, ByVal sToIP As String, ByVal nToPort As Integer)
    Public Event onHL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event socketClosingDataArrival(ByVal SocketID As String, ByVal SocketData As String)
    Public Event onConnectionAccept(ByVal SocketID As String)

    Public Event onSocketDisconnected(ByVal SocketID As String)
    Public Event onDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
    Public Event onBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)

    Public ReadOnly Property SocketCount() As Integer
        Get
            SyncLock MyLockObject
                Return m_SocketCol.Count
            End SyncLock
        End Get
    End Property

    Public Sub New(ByVal tmp_Port As Long, ByVal obParent As SimpleIPListener)
        oParentHL7 = obParent
        m_ServerSocket = New SimpleIPAsyncServer(tmp_Port, oParentHL7)


    End Sub

    Public Function Start() As Boolean
        Try
            Return m_ServerSocket.Start
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub StopServer()
        Try

            ' The listener is closed first, so no new connection is added while the list is being
            ' emptied.
            m_ServerSocket.Close()
            For kk As Long = 0 To Count - 1
                Try
                    With ItembyIndex(kk)

                        If Not .oSocket Is Nothing Then
                            .Close()
                            .oSocket = Nothing

                        End If
                    End With
                Catch ex As Exception

                End Try
            Next

            ' Each pass removes index 0, because the list shrinks by one each time, and runs once
            ' per entry counted at loop start.
            For kk As Long = 0 To Count - 1
                Try
                    With m_SocketCol.GetByIndex(0)

                        m_SocketCol.RemoveAt(0)

                        .oSocket = Nothing
                    End With
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try
        ' The list is swapped for a new, empty one, so the controller can be started again.
        m_SocketCol = Nothing
        m_SocketCol = New SortedList

    End Sub

    Public Function Send(ByVal tmp_SocketID As String, ByVal tmp_Data As String, Optional ByVal tmp_Return As Boolean = False) As Boolean
        Try
            ' With tmp_Return set, CRLF is appended to the data. An unknown id yields Nothing from
            ' the SortedList, so the call throws and Send returns False.
            If tmp_Return Then
                CType(m_SocketCol(tmp_SocketID), SimpleIPSocket).Send(tmp_Data & vbCrLf)
            Else
                CType(m_SocketCol(tmp_SocketID), SimpleIPSocket).Send(tmp_Data)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Close(ByVal tmp_SocketID As String)
        Try
            CType(m_SocketCol(tmp_SocketID), SimpleIPSocket).Close()
        Catch ex As Exception
            Return
        End Try
    End Sub

    Public Function Add(ByVal tmp_Socket As SimpleIPSocket) As Boolean
        Try

            SyncLock MyLockObject
                ' A duplicate SocketID makes SortedList.Add throw, so Add returns False before any
                ' handler is attached.
                m_SocketCol.Add(tmp_Socket.SocketID, tmp_Socket)
            End SyncLock

            AddHandler tmp_Socket.socketDisconnected, AddressOf SocketDisconnected
            AddHandler tmp_Socket.socketDataArrival, AddressOf SocketDataArrival

            ' All five socket events are routed to private handlers that re-raise them, and
            ' strReply is passed ByRef so a handler's reply reaches the socket.
            AddHandler tmp_Socket.HL7MessageArrival, AddressOf HL7MessageArrival
            AddHandler tmp_Socket.socketBinaryDataArrival, AddressOf SocketBinaryDataArrival

            AddHandler tmp_Socket.HL7MessageForwarded, AddressOf HL7MessageForwarded

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Default Public ReadOnly Property Item(ByVal Key As String) As SimpleIPSocket
        Get
            Try
                ' SortedList returns Nothing for a missing key, which Exists relies on.
                Return CType(m_SocketCol(Key), SimpleIPSocket)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ItembyIndex(ByVal Key As Integer) As SimpleIPSocket
        Get
            Try
                ' Index order follows the sorted SocketID strings, not arrival order, and an
                ' out-of-range index returns Nothing.
                Return CType(m_SocketCol(m_SocketCol.GetKey(Key)), SimpleIPSocket)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Exists(ByVal SocketID As String) As Boolean
        Try
            If Me(SocketID) Is Nothing Then
                Return False
            Else
                Return True
            End If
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

    Private Sub SocketBinaryDataArrival(ByVal SocketID As String, ByVal SocketData() As Byte, ByVal BufferSize As Integer, ByRef strReply As String)
        RaiseEvent onBinaryDataArrival(SocketID, SocketData, BufferSize, strReply)
    End Sub

    Private Sub m_ServerSocket_ConnectionAccept(ByVal tmp_Socket As SimpleIPSocket) Handles m_ServerSocket.ConnectionAccept
        ' onConnectionAccept is raised even when Add has failed.
        Me.Add(tmp_Socket)
        RaiseEvent onConnectionAccept(tmp_Socket.SocketID)
    End Sub

    Private Sub SocketDisconnected(ByVal SocketID As String)
        ' Removing a key that is already gone does nothing, so a repeated disconnect does not
        ' throw here.
        Me.Close(SocketID)
        SyncLock MyLockObject
            m_SocketCol.Remove(SocketID)
        End SyncLock
        RaiseEvent onSocketDisconnected(SocketID)
    End Sub

    Private Sub SocketDataArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        ' Empty payloads are dropped, and subscribers see only non-empty data.
        If SocketData.Length > 0 Then
            RaiseEvent onDataArrival(SocketID, SocketData, strReply)
        End If
    End Sub

    Private Sub HL7MessageForwarded(ByVal SocketID As String, ByVal oMessage As ListenerMessage, ByVal sToIP As String, ByVal nToPort As Integer)

        RaiseEvent onHL7MessageForwarded(SocketID, oMessage, sToIP, nToPort)

    End Sub


    Private Sub HL7MessageArrival(ByVal SocketID As String, ByVal SocketData As String, ByRef strReply As String)
        If SocketData.Length > 0 Then
            RaiseEvent onHL7MessageArrival(SocketID, SocketData, strReply)
        End If
    End Sub

End Class
