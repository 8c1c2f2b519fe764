''' <summary>
''' Tests the socket state holders one at a time, each over a real loopback TCP connection made by
''' Connected. One test drains a stream into a StateObject in a loop, like the asynchronous chain in
''' the example. One checks how many bytes a single read into a SocketBuffer takes. One test
''' performs a single relay step through a TunnelSocket.
''' </summary>
Public Class StateBufferTests
    ''' <summary>
    ''' The listener is stopped after accepting because the connected pair no longer needs it. The
    ''' five-second timeouts make a stalled read fail the test instead of hanging it.
    ''' </summary>
    Private Shared Function Connected() As Socket()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim near As New Socket(SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 5000}
        near.Connect(listener.LocalEndpoint)
        Dim far = listener.AcceptSocket()
        far.ReceiveTimeout = 5000
        listener.Stop()
        Return {near, far}
    End Function

    <Fact>
    Public Sub StateObjectCollectsTextLongerThanOneRead()
        Dim ends = Connected()
        Dim state As New StateObject With {.workSocket = ends(1)}
        ' The numbers 0 to 1999 joined together give 10+180+2700+4000 = 6890 ASCII bytes, so the
        ' loop has to append every chunk until Receive returns 0.
        Dim text = String.Concat(Enumerable.Range(0, 2000))
        ends(0).Send(Encoding.ASCII.GetBytes(text))
        ends(0).Shutdown(SocketShutdown.Send)
        Dim n = state.workSocket.Receive(state.buffer, state.BufferSize, SocketFlags.None)
        Do While n > 0
            state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, n))
            n = state.workSocket.Receive(state.buffer, state.BufferSize, SocketFlags.None)
        Loop
        Assert.Equal(text, state.sb.ToString())
    End Sub

    <Fact>
    Public Sub SocketBufferTakesAtMost512BytesInOneRead()
        Dim ends = Connected()
        Dim data = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 256)).ToArray()
        Dim socketBuffer As New SocketBuffer With {.connection = ends(1)}
        ends(0).Send(data)
        ' Receive(buffer) reads at most buffer.Length bytes, so with 1000 bytes sent, this expects
        ' the buffer to hold exactly 512.
        Assert.Equal(512, socketBuffer.connection.Receive(socketBuffer.buffer))
        ' Byte values are i Mod 256, so the first 512 are 0 to 255 twice, compared element by
        ' element.
        Assert.Equal(data.Take(512), socketBuffer.buffer)
    End Sub

    <Fact>
    Public Sub TunnelSocketRelaysFromClientToServer()
        Dim clientEnds = Connected(), serverEnds = Connected()
        Dim tunnel As New TunnelSocket(serverEnds(0), clientEnds(1))
        clientEnds(0).Send(Encoding.ASCII.GetBytes("hello"))
        ' The step forwards exactly as many bytes as the client-side Receive returned.
        tunnel.Server.Send(tunnel.buffer, tunnel.Client.Receive(tunnel.buffer), SocketFlags.None)
        Dim received(99) As Byte
        Assert.Equal("hello", Encoding.ASCII.GetString(received, 0, serverEnds(1).Receive(received)))
    End Sub
End Class
