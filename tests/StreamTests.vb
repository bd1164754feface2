Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading
Imports TreeksLicensingLibraryCore

Public Class StreamTests
    Private Shared Function Receive(socket As ClientWebSocket) As Tuple(Of WebSocketMessageType, Byte())
        Dim buffer(65535) As Byte
        Dim result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), New CancellationTokenSource(5000).Token).Result
        Return Tuple.Create(result.MessageType, buffer.Take(result.Count).ToArray())
    End Function

    Private Shared Function Connect(session As String) As ClientWebSocket
        Dim socket As New ClientWebSocket
        socket.Options.Cookies = New CookieContainer
        socket.Options.Cookies.Add(New Uri("http://127.0.0.1:83/"), New Cookie("JSESSIONID", session))
        socket.ConnectAsync(New Uri("ws://127.0.0.1:83/?source=239.192.0.1&encoderrate=64000"), CancellationToken.None).Wait()
        Return socket
    End Function

    <Fact>
    Public Sub ListenerWithSessionGetsOpusFramesOfTheSource()
        LivewireService.logger = log4net.LogManager.GetLogger("StreamTests")
        Dim db As New LiteDB.LiteDatabase(New MemoryStream())
        Dim cookies = db.GetCollection(Of RPCookie)("cookies")
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "live", .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "old", .Expirey = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")})
        Dim licence As New Licence(LivewireService.logger, db)
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        licence.isValid = licence.isGracePeriodEnabled
        Dim service As New LivewireService With {.AxiaBind = "127.0.0.1"}
        Dim http As New Http(LivewireService.logger, 8085, "127.0.0.1", Nothing, service, Nothing, False, Nothing) With {.db = db, .EPLicence = licence, .websocketport = 8095}
        http.Start()
        Try
            Dim listener = Connect("live")
            Dim texts As New List(Of String)
            Dim frames As New List(Of Byte())
            Dim sender As New Thread(Sub()
                                         Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                                             For n As Integer = 0 To 199
                                                 Dim packet(12 + 240 * 6 - 1) As Byte
                                                 packet(0) = &H80
                                                 For i As Integer = 0 To 479
                                                     Dim sample = CInt(4000000 * Math.Sin((n * 240 + i \ 2) * 2 * Math.PI * 440 / 48000))
                                                     packet(12 + i * 3) = CByte((sample >> 16) And &HFF)
                                                     packet(13 + i * 3) = CByte((sample >> 8) And &HFF)
                                                     packet(14 + i * 3) = CByte(sample And &HFF)
                                                 Next
                                                 udp.Send(packet, packet.Length, "239.192.0.1", 5004)
                                                 Thread.Sleep(5)
                                             Next
                                         End Using
                                     End Sub) With {.IsBackground = True}
            sender.Start()
            Do While frames.Count < 5
                Dim message = Receive(listener)
                If message.Item1 = WebSocketMessageType.Text Then
                    texts.Add(Text.Encoding.UTF8.GetString(message.Item2))
                Else
                    frames.Add(message.Item2)
                End If
            Loop
            Assert.Equal("Encoder_Rate=64000", texts(0))
            Assert.Contains("Source_Updated", texts)
            Dim decoder As New Concentus.Structs.OpusDecoder(48000, 2)
            Dim pcm(1919) As Short
            Assert.Equal(960, decoder.Decode(frames(4), 0, frames(4).Length, pcm, 0, 960, False))
            Assert.True(pcm.Max() > 1000)

            ' A session at its expiry gets no frames and is marked expired.
            Dim expired = Connect("old")
            Assert.Throws(Of AggregateException)(Sub() Receive(expired))
            Assert.True(cookies.FindOne(Function(c) c.SessionID.Equals("old")).isExpired)
        Finally
            http.Stop()
        End Try
    End Sub
End Class
