Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading

Public Class SocketServerTests
    <Fact>
    Public Sub BrowserSocketServerSendsTextFramesAndDropsItsClients()
        Dim server As New websocketServer(8096, Nothing)
        Dim listener As New Thread(AddressOf server.Listen) With {.IsBackground = True}
        listener.Start()
        ' A client whose address is still listed fails to start: it is closed, and the server goes on.
        websocketControl.AllConnectedClients.Add("127.0.0.1:50123", Nothing)
        Dim stale As New TcpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 50123)) With {.ReceiveTimeout = 5000}
        ' Connect is retried through WaitFor because the listener thread may not be accepting
        ' connections yet.
        Assert.True(ServiceTests.WaitFor(Function()
                                             Try
                                                 stale.Connect("127.0.0.1", 8096)
                                                 Return True
                                             Catch ex As Exception
                                                 Return False
                                             End Try
                                         End Function))
        ' A Read that returns 0 bytes means the server closed this connection instead of keeping
        ' it.
        Assert.Equal(0, stale.GetStream().Read(New Byte(0) {}, 0, 1))
        Dim browsers As New List(Of ClientWebSocket)
        For n As Integer = 1 To 2
            Dim browser As New ClientWebSocket
            ' Wait blocks until the handshake finishes, so both browsers are registered before the
            ' control list is read.
            browser.ConnectAsync(New Uri("ws://127.0.0.1:8096/"), CancellationToken.None).Wait()
            browsers.Add(browser)
        Next
        ' The snapshot is taken after both connections, and the test relies on its order matching
        ' connection order, so controls(0) serves browsers(0).
        Dim controls = websocketControl.AllConnectedClientList.ToList()
        controls(0).SendMessage("Studio Ä")
        Dim message = StreamTests.Receive(browsers(0))
        Assert.Equal(WebSocketMessageType.Text, message.Item1)
        Assert.Equal("Studio Ä", Text.Encoding.UTF8.GetString(message.Item2))

        ' The events name the client that was dropped; a purge empties the list.
        Dim dropped As New List(Of String)
        AddHandler websocketControl.whodiscon, Sub(who) dropped.Add(who)
        ' whoConnected has the form "address:port", and it is split into the two arguments that
        ' disconnectConnected4010Client takes.
        Dim second = controls(1).whoConnected.Split(":"c)
        controls(0).disconnectConnected4010Client(second(0), second(1))
        ' Exactly one whodiscon event must fire, naming the second client, even though the call
        ' was made through the first control.
        Assert.Equal({controls(1).whoConnected}, dropped)
        controls(0).purgeConnected4010Client()
        Assert.Empty(websocketControl.AllConnectedClientList)

        server.StopListening()
        ' StopListening must make Listen return; the 5 s Join keeps the test from hanging if it
        ' doesn't.
        Assert.True(listener.Join(5000))
    End Sub

    <Fact>
    Public Sub HandshakeSocketServerClosesAFailedClientAndAllAtStop()
        Dim server As New websocket(8097, Nothing)
        server.Start()
        ' A request without the key header: the server closes that client, drops it from its list and goes on.
        Dim client As New TcpClient("127.0.0.1", 8097) With {.ReceiveTimeout = 5000}
        ' The request has no Sec-WebSocket-Key header, so the handshake can't be completed.
        Dim hello = Text.Encoding.ASCII.GetBytes("GET / HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
        client.GetStream().Write(hello, 0, hello.Length)
        Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
        Assert.Empty(websocket.connectedSockets)

        ' Two more connections in the list: Mono's accept with a receive size takes in one client only.
        Dim other As New TcpListener(Net.IPAddress.Loopback, 0)
        other.Start()
        Dim clients As New List(Of TcpClient)
        For n As Integer = 1 To 2
            clients.Add(New TcpClient("127.0.0.1", CType(other.LocalEndpoint, Net.IPEndPoint).Port) With {.ReceiveTimeout = 5000})
            websocket.connectedSockets.Add(other.AcceptSocket())
        Next
        ' StopServer must close every socket in connectedSockets, which each client sees as a
        ' 0-byte read, and leave the list empty.
        server.StopServer()
        For Each connection In clients
            Assert.Equal(0, connection.GetStream().Read(New Byte(0) {}, 0, 1))
        Next
        Assert.Empty(websocket.connectedSockets)
    End Sub
End Class
