' Plain holders pair sockets with byte buffers (one also with a StringBuilder) as per-connection
' state; TunnelSocket joins a server socket and a client socket.
Imports System.Net.Sockets
Imports System.Text

Public Class StateObject
    Public workSocket As Socket = Nothing
    Public BufferSize As Integer = 4096
    ''' <summary>
    ''' BufferSize is already 4096 here and acts as the upper bound, giving 4097 bytes.
    ''' </summary>
    Public buffer(BufferSize) As Byte
    Public sb As New StringBuilder 
End Class
Public Class SocketBuffer
    Public connection As Socket = Nothing
    Public buffer(511) As Byte
End Class
Public Class TunnelSocket
    Public Server As Socket = Nothing
    Public Client As Socket = Nothing
    Public buffer(4096) As Byte
    Public Sub New(ByVal sSock As Socket, ByVal cSock As Socket)
        Server = sSock
        Client = cSock
    End Sub
End Class
