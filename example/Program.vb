''' <summary>
''' Builds two loopback TCP links, one from a client into a tunnel and one from the tunnel onward to
''' a far end, then pushes the command-line words through them as newline-terminated UTF-8 text.
''' Main relays bytes synchronously from the tunnel's client socket to its server socket. Meanwhile
''' Received chains asynchronous reads on the far end, appending decoded text to the shared state.
''' Each hop's send shutdown ends the next hop's reads; the last one sets done, and only then does
''' Main print the collected text.
''' </summary>
Module Program
    ReadOnly done As New ManualResetEvent(False)
    ReadOnly decoder As Decoder = Encoding.UTF8.GetDecoder()

    Sub Main(args As String())
        Dim tunnelSide As New TcpListener(IPAddress.Loopback, 0), farSide As New TcpListener(IPAddress.Loopback, 0)
        tunnelSide.Start() : farSide.Start()
        Dim client As New Socket(SocketType.Stream, ProtocolType.Tcp), server As New Socket(SocketType.Stream, ProtocolType.Tcp)
        client.Connect(tunnelSide.LocalEndpoint)
        server.Connect(farSide.LocalEndpoint)
        Dim tunnel As New TunnelSocket(server, tunnelSide.AcceptSocket())
        Dim state As New StateObject With {.workSocket = farSide.AcceptSocket()}
        ' The far end's reads are started before the relay loop, so incoming data is drained while
        ' Main is still forwarding.
        state.workSocket.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, AddressOf Received, state)
        Task.Run(Sub()
                     client.Send(Encoding.UTF8.GetBytes(String.Concat(args.Select(Function(word) word & vbLf))))
                     ' Shutting down the send side makes the tunnel's Receive return 0, which ends
                     ' the relay loop.
                     client.Shutdown(SocketShutdown.Send)
                 End Sub)
        Dim n = tunnel.Client.Receive(tunnel.buffer)
        Do While n > 0
            tunnel.Server.Send(tunnel.buffer, n, SocketFlags.None)
            n = tunnel.Client.Receive(tunnel.buffer)
        Loop
        ' This passes the end of the stream onward, so EndReceive on the far end returns 0 and
        ' done is set.
        tunnel.Server.Shutdown(SocketShutdown.Send)
        done.WaitOne()
        Console.Write(state.sb)
    End Sub

    Sub Received(result As IAsyncResult)
        Dim state As StateObject = result.AsyncState
        Dim n = state.workSocket.EndReceive(result)
        If n = 0 Then done.Set() : Return
        Dim chars(n) As Char
        ' The decoder is shared across calls and keeps an incomplete UTF-8 sequence, so a
        ' character split across two reads is still decoded.
        state.sb.Append(chars, 0, decoder.GetChars(state.buffer, 0, n, chars, 0))
        state.workSocket.BeginReceive(state.buffer, 0, state.BufferSize, SocketFlags.None, AddressOf Received, state)
    End Sub
End Module
