Imports System.Net.Sockets
''' <summary>
''' The receive state SimpleIPSocket hands to each asynchronous read.
''' </summary>
Friend Class StateObject
    Public WorkSocket As Socket = Nothing
    Public BufferSize As Integer
    Public Buffer() As Byte

    Public Sub New(ByVal intPacketSize As Integer)
        BufferSize = intPacketSize
        ReDim Buffer(BufferSize - 1)
    End Sub
End Class
