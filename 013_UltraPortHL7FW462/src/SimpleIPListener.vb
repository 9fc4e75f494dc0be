''' <summary>
''' A TCP listener on one port. Each piece of text a client sends is raised through DataArrival,
''' and the reply the handler fills in goes back to that client; ConnectionAccepted lets the host
''' greet each new client. While listening, ListenerHeartbeat is raised every few seconds.
''' </summary>
Public Class SimpleIPListener
    ''' <summary>
    ''' Listening, ISListen and EDListenerIsOnline all have the value 1. They are aliases, so a test
    ''' against any one of them is the same test.
    ''' </summary>
    Public Enum IPListenerState
        Stopped = 0
        Listening = 1
        ISListen = 1
        EDListenerIsOnline = 1
    End Enum

    Public Event ListenerError(ByVal ListenerGUID As String, ByVal strSource As String, ByVal strMessage As String)
    Public Event ListenerStopped(ByVal ListenerGUID As String, ByVal strErrorMessage As String, ByVal enStatusWhenStopped As IPListenerState)
    ''' <summary>
    ''' A handler sets blnCodeBlue to True to make the listener stop itself.
    ''' </summary>
    Public Event ListenerHeartbeat(ByVal ListenerGUID As String, ByVal strSource As String, ByRef blnCodeBlue As Boolean)
    ''' <summary>
    ''' strReply is ByRef: whatever the handler writes is passed back through the socket
    ''' controller's own ByRef parameter to the sending client.
    ''' </summary>
    Public Event DataArrival(ByVal ListenerGUID As String, ByVal SocketData As String, ByRef strReply As String)
    ''' <summary>
    ''' intNumberofConnections is the controller's SocketCount at the moment of the event.
    ''' </summary>
    Public Event ConnectionAccepted(ByVal ListenerGUID As String, ByVal intNumberofConnections As Integer, ByVal strSocketID As String, ByRef strInitialResponse As String)

    Public ReadOnly Property PortNumber As Integer
    Public ReadOnly Property ListenerID As String
    Public ReadOnly Property ListenerName As String
    ''' <summary>
    ''' A native listener passes each piece of data on as it arrives and sends the handler's reply.
    ''' </summary>
    Public ReadOnly Property IsNativeIPListener As Boolean = True
    Public Property IP_PacketSize As Integer = 4096
    Public Property ReceiveBinaryData As Boolean = False
    ''' <summary>
    ''' Changed only by Start and StopListener, never by socket events.
    ''' </summary>
    Public ReadOnly Property ListenerState As IPListenerState = IPListenerState.Stopped
    Public ReadOnly Property LastException As New HL7Exception
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Private WithEvents MySocketController As SimpleIPSocketController
    ''' <summary>
    ''' Fires Elapsed every 5000 ms while Enabled. Start enables it and StopListener disables it.
    ''' </summary>
    Private WithEvents MyHeartbeatTimer As New Timers.Timer(5000)

    Friend Sub New(nPortNumber As Integer, strListenerID As String, strListenerName As String)
        _PortNumber = nPortNumber
        _ListenerID = strListenerID
        _ListenerName = strListenerName
    End Sub

    ''' <summary>
    ''' Calling Start while already listening returns True and changes nothing. Failures record
    ''' numbers 720001 to 720003 in LastException.
    ''' </summary>
    Public Function Start() As Boolean
        Try
            LastException.Clear()
            If ListenerState = IPListenerState.Listening Then Return True
            If Not ValidPortNumber(PortNumber) Then
                LastException.SetException("Invalid port number [" & PortNumber.ToString & "]", "Start()", 720001)
                Return False
            End If
            ' A new socket controller is made on each start. On failure it is dropped again, so a
            ' later Start begins fresh.
            MySocketController = New SimpleIPSocketController(PortNumber, Me)
            If Not MySocketController.Start() Then
                MySocketController = Nothing
                LastException.SetException("Unable to listen on port " & PortNumber.ToString, "Start()", 720002)
                Return False
            End If
            _ListenerState = IPListenerState.Listening
            MyHeartbeatTimer.Enabled = True
            Return True
        Catch ex As Exception
            LastException.SetException(ex.Message, "Start()", 720003)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Can be called while already stopped; ListenerStopped is still raised, with Stopped as the
    ''' earlier state. The timer is disabled first so no new heartbeat starts during the shutdown.
    ''' </summary>
    Public Sub StopListener(strMessage As String)
        Dim enWas As IPListenerState = ListenerState
        MyHeartbeatTimer.Enabled = False
        _ListenerState = IPListenerState.Stopped
        If MySocketController IsNot Nothing Then MySocketController.StopServer()
        ' Setting the WithEvents field to Nothing also detaches the handlers below from the old
        ' controller.
        MySocketController = Nothing
        RaiseEvent ListenerStopped(ListenerID, strMessage, enWas)
    End Sub

    Private Sub MyHeartbeatTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyHeartbeatTimer.Elapsed
        Dim blnCodeBlue As Boolean = False
        RaiseEvent ListenerHeartbeat(ListenerID, ListenerName, blnCodeBlue)
        ' The host answers True when something is wrong: the listener stops and says so.
        If blnCodeBlue Then StopListener("Code blue from the heartbeat handler")
    End Sub
    ''' <summary>
    ''' SocketCount is read when the event is raised, so it includes the connection being accepted
    ''' only if the controller has already counted it.
    ''' </summary>
    Private Sub MySocketController_onConnectionAccept(SocketID As String, ByRef strInitialResponse As String) Handles MySocketController.onConnectionAccept
        RaiseEvent ConnectionAccepted(ListenerID, MySocketController.SocketCount, SocketID, strInitialResponse)
    End Sub
    Private Sub MySocketController_onDataArrival(SocketID As String, SocketData As String, ByRef strReply As String) Handles MySocketController.onDataArrival
        RaiseEvent DataArrival(ListenerID, SocketData, strReply)
    End Sub
    ''' <summary>
    ''' The socket's ID goes out as ListenerError's strSource.
    ''' </summary>
    Private Sub MySocketController_onConnectionReplyError(SocketID As String, strErrorMessage As String) Handles MySocketController.onConnectionReplyError
        RaiseEvent ListenerError(ListenerID, SocketID, strErrorMessage)
    End Sub
End Class
