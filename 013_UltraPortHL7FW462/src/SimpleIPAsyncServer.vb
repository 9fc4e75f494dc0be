' Listens for TCP connections on every IPv4 address at the configured port and accepts them
' asynchronously. Start binds and arms one BeginAccept, and onIncomingConnection re-arms it after
' each accept. Each accepted socket is wrapped in a SimpleIPSocket with a fresh id and handed out
' through ConnectionAccept. The m_Close flag is shared by Close, Start and the callback: it makes
' late connections be dropped and stops the accept chain.
Imports System.Net.Sockets
Imports System.Net

Class SimpleIPAsyncServer
    Private oParentHL7 As SimpleIPListener
    Private m_SocketPort As Long
    Private oMainSocket As Socket

    Public Event ConnectionAccept(ByVal tmp_Socket As SimpleIPSocket)
    Private m_Close As Boolean
    Public Sub New(ByVal tmp_Port As Long, ByVal obParent As SimpleIPListener)
        oParentHL7 = obParent
        m_SocketPort = tmp_Port
    End Sub

    Public Function Start() As Boolean
        Dim oEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, m_SocketPort)
        ' A Start that follows Close only clears the flag and returns False, so the next Start is
        ' the one that builds a socket.
        If m_Close = True Then
            m_Close = False
            Return False
        End If
        oMainSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            oMainSocket.Blocking = False
        Catch ex As Exception
        End Try
        Try
            oMainSocket.Bind(oEndPoint)
            oMainSocket.Listen(1000)

            If oMainSocket.Blocking = True Then
                Try
                    oMainSocket.Blocking = False
                Catch ex As Exception
                End Try
            End If
            ' The listening socket travels as the async state, so the callback can re-arm itself
            ' on the same socket.
            oMainSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oMainSocket)
            Return True
        Catch ex As Exception
            ' A failed Bind or Listen, such as a port already in use, leaves no half-open listener
            ' behind.
            Try
                oMainSocket.Close()
            Catch
            End Try
            oMainSocket = Nothing
            Return False
        End Try
    End Function

    Public Sub Close()
        m_Close = True
        Try
            If oMainSocket Is Nothing = False Then
                oMainSocket.Close()
                oMainSocket = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub onIncomingConnection(ByVal ar As IAsyncResult)
        Try
            Dim oMainSocket As Socket = CType(ar.AsyncState, Socket)
            ' Once Close has closed the listener, EndAccept throws, and the Catch then skips
            ' re-arming because m_Close is True.
            Dim oSocket As Socket = oMainSocket.EndAccept(ar)
            ' A connection that completes after Close is shut down rather than reported.
            If m_Close = True Then
                oSocket.Shutdown(SocketShutdown.Both)
                oSocket.Close()
            Else
                Dim ConnID As String = GetGUID()
                RaiseEvent ConnectionAccept(New SimpleIPSocket(oSocket, ConnID, oParentHL7))
            End If
            oMainSocket.BeginAccept(New AsyncCallback(AddressOf onIncomingConnection), oMainSocket)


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
        ' Yields 32 uppercase hexadecimal characters, with the dashes removed.
        Return Guid.NewGuid.ToString.Replace("-", "").ToUpper
    End Function

End Class
