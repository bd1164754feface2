Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading

Public Class SocketServerTests
    <Fact>
    Public Sub BrowserSocketServerSendsTextFrames()
        Dim server As New websocketServer(8096, Nothing)
        Dim listener As New Thread(AddressOf server.Listen) With {.IsBackground = True}
        listener.Start()
        Dim browser As ClientWebSocket = Nothing
        Assert.True(ServiceTests.WaitFor(Function()
                                             Try
                                                 browser = New ClientWebSocket
                                                 browser.ConnectAsync(New Uri("ws://127.0.0.1:8096/"), CancellationToken.None).Wait()
                                                 Return True
                                             Catch ex As Exception
                                                 Return False
                                             End Try
                                         End Function))
        websocketControl.AllConnectedClientList.Single().SendMessage("Studio Ä")
        Dim message = StreamTests.Receive(browser)
        Assert.Equal(WebSocketMessageType.Text, message.Item1)
        Assert.Equal("Studio Ä", Text.Encoding.UTF8.GetString(message.Item2))
    End Sub

    <Fact>
    Public Sub HandshakeSocketServerDisconnectsItsClientsAtStop()
        Dim server As New websocket(8097, Nothing)
        server.Start()
        Dim client As New TcpClient("127.0.0.1", 8097) With {.ReceiveTimeout = 5000}
        Dim stream = client.GetStream()
        Dim hello = Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==" & vbCrLf & vbCrLf)
        stream.Write(hello, 0, hello.Length)
        Dim reply(1023) As Byte
        Assert.StartsWith("HTTP/1.1 101", Text.Encoding.ASCII.GetString(reply, 0, stream.Read(reply, 0, reply.Length)))
        ' The first frame, "hi" under a zero mask, which the server reads and logs.
        stream.Write(New Byte() {&H81, &H82, 0, 0, 0, 0, 104, 105}, 0, 8)
        ' A second connection in the list: Mono's accept with a receive size takes in one client only.
        Dim other As New TcpListener(Net.IPAddress.Loopback, 0)
        other.Start()
        Dim second As New TcpClient("127.0.0.1", CType(other.LocalEndpoint, Net.IPEndPoint).Port) With {.ReceiveTimeout = 5000}
        websocket.connectedSockets.Add(other.AcceptSocket())
        Thread.Sleep(500)
        server.StopServer()
        For Each connection In {client, second}
            Assert.Equal(0, connection.GetStream().Read(New Byte(0) {}, 0, 1))
        Next
        Assert.Empty(websocket.connectedSockets)
    End Sub
End Class
