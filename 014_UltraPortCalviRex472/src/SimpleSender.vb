' Wraps a RouterClient socket in a sender that opens the link on demand, sends strings, tracks
' idle time and records failures instead of throwing. Connect and SendData copy PacketSize and
' ConnectionTimeout onto the client before opening. They use the port-only OpenConnection when
' IPAddress is empty and the address-and-port one otherwise. Public operations report through a
' Boolean result and store errors in LastException, which LastError reads. LastDataInOrOut is
' updated by sends and arrivals and drives IsIdle, and the client's connect, arrival and
' disconnect events are re-raised as this class's own events.
Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System
Public Class SimpleSender
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>
    ''' Records an error in LastException and swallows any failure while doing so, so a caller's
    ''' Catch block cannot throw again from here.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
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
    ''' <summary>
    ''' Leaves IPAddress empty, so Connect and SendData open the link with the port-only
    ''' OpenConnection overload.
    ''' </summary>
    Friend Sub New(ByVal portNum As Integer)
        MyBase.New()
        portNumberValue = portNum
        IPAddress = ""
    End Sub

    Friend Sub New(ByVal ipV4Address As String, ByVal portNum As Integer)
        MyBase.New()
        IPAddress = ipV4Address
        PortNumber = portNum
    End Sub

    Private IdleTimeOut As Double = 5000
    Private LastDataInOrOut As Date = Now

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return MySender.Connected
        End Get
    End Property

    ''' <summary>
    ''' True when the link is down or at least IdleTimeOut ms have passed since the last send or
    ''' arrival. For example, last traffic 4,999 ms ago gives False and 5,000 ms gives True. Any
    ''' exception also counts as idle.
    ''' </summary>
    Public ReadOnly Property IsIdle As Boolean
        Get
            Try
                If IsConnected = False Then
                    Return True
                End If


                If (Now - LastDataInOrOut).TotalMilliseconds >= IdleTimeOut Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Get
    End Property

    Public Function Disconnect() As Boolean
        Try
            ClearErrors()
            ' The timeout is copied to the client after disconnecting, so its setting matches this
            ' class's property for the next open.
            With MySender
                .Disconnect()
                .ConnectionTimeOut = ConnectionTimeout
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Disconnect()", 32003)
            Return False
        End Try
    End Function

    Public Function Connect(Optional ByVal blnForceReconnect As Boolean = False) As Boolean
        Try
            ClearErrors()
            ' A forced reconnect drops the current link first, and errors from that Disconnect are
            ' cleared so they do not mask the outcome of the new open.
            If blnForceReconnect = True Then
                Me.Disconnect()
                ClearErrors()
            End If

            With MySender
                .IP_PacketSize = PacketSize
                .ConnectionTimeOut = ConnectionTimeout
                ' An already open link is left untouched, so a repeated Connect returns True
                ' without reopening.
                If .Connected = False Then
                    If IPAddress.Length = 0 Then
                        If .OpenConnection(PortNumber) = False Then
                            SetException(.LastError, "Connect()", 43003)
                            Return False
                        End If
                    Else
                        If .OpenConnection(IPAddress, PortNumber) = False Then
                            SetException(.LastError, "Connect()", 43003)
                            Return False
                        End If
                    End If

                End If
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Connect()", 234090)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Connect, this does not call ClearErrors, so LastException keeps any earlier error
    ''' after a successful send.
    ''' </summary>
    Public Function SendData(ByVal strValue As String) As Boolean
        Try

            With MySender
                ' If the link is down, SendData opens it itself, so Connect need not be called
                ' first.
                If .Connected = False Then
                    .IP_PacketSize = PacketSize
                    .ConnectionTimeOut = ConnectionTimeout
                    If IPAddress.Length = 0 Then
                        If .OpenConnection(PortNumber) = False Then
                            SetException(.LastError, "SendData()", 43003)
                            Return False
                        End If
                    Else
                        If .OpenConnection(IPAddress, PortNumber) = False Then
                            SetException(.LastError, "SendData()", 43003)
                            Return False
                        End If
                    End If

                End If
                ' Setting the timestamp before and after the send means a long send never reads as
                ' idle while it runs, and the idle window restarts when it ends.
                LastDataInOrOut = Now
                If .SendData(strValue) = False Then
                    SetException(.LastError, "SendData()", 43003)
                    ' A failed send closes the link, so the next call reopens it through the
                    ' branch above.
                    .Disconnect()
                    Return False
                End If
                LastDataInOrOut = Now
            End With
            Return True
        Catch ex As Exception
            ' Unexpected exceptions get their own error number, apart from the 43003 used when the
            ' client reports a failure.
            SetException(ex.Message, "SendData()", 34340)
            Return False
        End Try
    End Function

    Public Event ConnectionOpened(ByVal RouterID As String, ByVal nConnectedToPort As Integer, ByVal strConnectedToIP As String)

    ''' <summary>
    ''' Exceptions thrown by ConnectionOpened subscribers are swallowed here. Those from DataArrived
    ''' and ConnectionDropped handlers are not caught in this class.
    ''' </summary>
    Private Sub MySender_SimpleSocketConnected(ByVal RouterID As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String) Handles MySender.SimpleSocketConnected
        Try
            RaiseEvent ConnectionOpened(RouterID, nConnectedToPortNumber, strConnectedToIPAddress)
        Catch ex As Exception
        End Try

    End Sub

    Public Event DataArrived(ByVal RouterID As String, ByVal strSocketData As String, ByVal nConnectedToPort As Integer, ByVal strConnectedToIPAddress As String)

    Private Sub MySender_SimplesocketDataArrival(ByVal RouterID As String, ByVal SocketData As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String) Handles MySender.SimplesocketDataArrival
        ' Bracketing the event keeps IsIdle False while handlers run and restarts the idle window
        ' once they finish.
        LastDataInOrOut = Now
        RaiseEvent DataArrived(RouterID, SocketData, nConnectedToPortNumber, strConnectedToIPAddress)
        LastDataInOrOut = Now
    End Sub

    Public Event ConnectionDropped(ByVal RouterID As String, ByVal nConnectedToPort As Integer, ByVal strConnectedToIPAddress As String)

    Private Sub MySender_SimplesocketDisconnected(ByVal RouterID As String, ByVal nConnectedToPortNumber As Integer, ByVal strConnectedToIPAddress As String) Handles MySender.SimplesocketDisconnected
        RaiseEvent ConnectionDropped(RouterID, nConnectedToPortNumber, strConnectedToIPAddress)
    End Sub

    Private portNumberValue As Integer = 8890
    Public Property PortNumber() As Integer
        Get
            Return portNumberValue
        End Get
        Set(ByVal value As Integer)
            portNumberValue = value
        End Set
    End Property

    Private ipAddressValue As String = ""
    Public Property IPAddress() As String
        Get
            Return ipAddressValue
        End Get
        Set(ByVal value As String)
            ipAddressValue = value
        End Set
    End Property

End Class
