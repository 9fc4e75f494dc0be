' Per-connection state for socket reads: the socket, a sized byte buffer and a text accumulator.
Imports System.Text
Imports System.Net.Sockets
Friend Class StateObjectRouter
    Private IPPacketSize As Integer = 2048
    Public WorkSocket As Socket = Nothing
    Public BufferSize As Integer
    Public Buffer() As Byte
    Public StrBuilder As StringBuilder = New StringBuilder

    Public Sub New(ByVal intPacketSize As Integer)
        BufferSize = intPacketSize
        ' ReDim takes an upper bound, so the buffer holds BufferSize + 1 bytes; for example, 2048
        ' gives indices 0 to 2048.
        ReDim Buffer(BufferSize)
    End Sub
End Class
