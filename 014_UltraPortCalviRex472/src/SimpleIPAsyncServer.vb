' Runs a TCP listener on every IPv4 interface at a given port and accepts connections
' asynchronously, wrapping each accepted socket in a SimpleIPSocket with a fresh identifier and
' the parent listener, then raising ConnectionAccept. Start binds, listens and posts the first
' accept, and each completed accept posts the next one. Close sets a flag that Start and the
' accept callback both read.
Imports System
Imports System.Net
Imports System.Net.Sockets


Class SimpleIPAsyncServer

    Dim oParentHL7 As SimpleIPListener
    Private m_SocketPort As Long
    Private oMainSocket As Socket
    Public Event ConnectionAccept(ByVal tmp_Socket As SimpleIPSocket)
    Public Event ConnectionReplyError(ByVal tmp_Socket As SimpleIPSocket, ByVal strErrorMessage As String)
    ''' <summary>
    ''' Set by Close; connections accepted while it is True are shut down instead of being raised.
    ''' </summary>
    Private m_Close As Boolean

    Public Sub New(ByVal tmp_Port As Long, ByVal obParent As SimpleIPListener)
        oParentHL7 = obParent
        m_SocketPort = tmp_Port

    End Sub

    Public Function Start() As Boolean
        Dim oIPEndPoint As New IPEndPoint(IPAddress.Any, CInt(m_SocketPort))

        ' A Close before Start makes this call return False and clears the flag, so only the
        ' following Start actually listens.
        If m_Close = True Then
            m_Close = False
            Start = False
            Return Start
        End If

        oMainSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            oMainSocket.Blocking = False
        Catch ex As Exception
        End Try


        Try
            oMainSocket.Bind(oIPEndPoint)
            ' Allows up to 1000 pending connections to queue before they are accepted.
            oMainSocket.Listen(1000)

            If oMainSocket.Blocking = True Then
                Try
                    oMainSocket.Blocking = False
                Catch ex As Exception
                End Try
            End If

            ' The listening socket is passed as the state so the callback can end this accept and
            ' post the next one on it.
            oMainSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oMainSocket)
            Start = True
        Catch ex As Exception
            ' On a failed bind or listen, such as the port already being in use, the socket is
            ' released and the field cleared, so Close finds nothing to close.
            Try
                oMainSocket.Close()
            Catch
            End Try
            oMainSocket = Nothing
            Start = False
        End Try

    End Function

    Public Sub Close()
        m_Close = True
        Try
            If Not oMainSocket Is Nothing Then
                oMainSocket.Close()
                oMainSocket = Nothing
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub onIncomingConnection(ByVal ar As IAsyncResult)
        Try
            Dim oSocket As Socket = CType(ar.AsyncState, Socket)

            Dim oClientSocket As Socket = oSocket.EndAccept(ar)

            If m_Close = True Then
                oClientSocket.Shutdown(SocketShutdown.Both)
                oClientSocket.Close()
            Else
                Dim strGUID As String = GetGUID()
                RaiseEvent ConnectionAccept(New SimpleIPSocket(oClientSocket, strGUID, oParentHL7))
            End If

            ' Each callback re-arms the accept, including for rejected connections, so later
            ' clients are still taken; an exception skips this, and the Catch re-arms it unless
            ' the server is closing.
            oSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oSocket)
        Catch ex As Exception
            ' Keep accepting after a single failed connection unless the server is closing.
            If m_Close = False Then
                Try
                    Dim oListenSocket As Socket = CType(ar.AsyncState, Socket)
                    oListenSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oListenSocket)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Function GetGUID() As String
        ' Yields 32 uppercase hex characters with no hyphens.
        Return System.Guid.NewGuid.ToString.Replace("-", "").ToUpper
    End Function

End Class
