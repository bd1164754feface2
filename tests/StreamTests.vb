Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading
Imports TreeksLicensingLibraryCore

Public Class StreamTests
    ''' <summary>
    ''' Each call does a single ReceiveAsync into a 64 KiB buffer, cancelled after 5 s. Only the
    ''' result.Count bytes actually received are returned, together with the message type.
    ''' </summary>
    Friend Shared Function Receive(socket As ClientWebSocket) As Tuple(Of WebSocketMessageType, Byte())
        Dim buffer(65535) As Byte
        Dim result = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), New CancellationTokenSource(5000).Token).Result
        Return Tuple.Create(result.MessageType, buffer.Take(result.Count).ToArray())
    End Function

    ''' <summary>
    ''' The session goes in as a JSESSIONID cookie. The query carries the source group and, by
    ''' default, "&amp;encoderrate=64000"; passing rate:="" leaves the rate out.
    ''' </summary>
    Private Shared Function Connect(session As String, Optional source As String = "239.192.0.1", Optional rate As String = "&encoderrate=64000") As ClientWebSocket
        Dim socket As New ClientWebSocket
        socket.Options.Cookies = New CookieContainer
        socket.Options.Cookies.Add(New Uri("http://127.0.0.1:83/"), New Cookie("JSESSIONID", session))
        socket.ConnectAsync(New Uri("ws://127.0.0.1:83/?source=" & source & rate), CancellationToken.None).Wait()
        Return socket
    End Function

    ''' <summary>
    ''' Reads a listener's messages until it has 30 Opus frames; returns its texts and the power of
    ''' the left channel at 440 Hz and at 1000 Hz in the frames decoded after the first five.
    ''' </summary>
    Private Shared Function Listen(listener As ClientWebSocket) As Tuple(Of List(Of String), Double, Double)
        Dim texts As New List(Of String)
        ' Decodes at 48 kHz with two channels, so each 20 ms Opus frame yields 960 samples per
        ' channel.
        Dim decoder As New Concentus.Structs.OpusDecoder(48000, 2)
        Dim left As New List(Of Double)
        Dim frames = 0
        Do While frames < 30
            Dim message = Receive(listener)
            If message.Item1 = WebSocketMessageType.Text Then
                texts.Add(Text.Encoding.UTF8.GetString(message.Item2))
                Continue Do
            End If
            ' 1920 shorts hold 960 interleaved stereo samples: the left channel sits at even
            ' indexes and the right at odd ones.
            Dim pcm(1919) As Short
            Assert.Equal(960, decoder.Decode(message.Item2, 0, message.Item2.Length, pcm, 0, 960, False))
            frames += 1
            ' Skipping the first five frames leaves 25 × 960 = 24000 left-channel samples, which
            ' is half a second of audio.
            If frames > 5 Then left.AddRange(Enumerable.Range(0, 960).Select(Function(i) CDbl(pcm(i * 2))))
        Loop
        ' Gives the squared magnitude of a single DFT bin, (Σ x·cos)² + (Σ x·sin)², where i counts
        ' samples at 48000 Hz. A tone at hz gives a large value, and other tones largely cancel.
        Dim power = Function(hz As Double) left.Select(Function(x, i) x * Math.Cos(2 * Math.PI * hz * i / 48000)).Sum() ^ 2 + left.Select(Function(x, i) x * Math.Sin(2 * Math.PI * hz * i / 48000)).Sum() ^ 2
        Return Tuple.Create(texts, power(440), power(1000))
    End Function

    <Fact>
    Public Sub ListenerWithSessionGetsOpusFramesOfTheSource()
        LivewireService.logger = log4net.LogManager.GetLogger("StreamTests")
        Dim db As New LiteDB.LiteDatabase(New MemoryStream())
        Dim cookies = db.GetCollection(Of RPCookie)("cookies")
        ' Expirey uses a UTC ISO-8601 text form. "live" lasts another hour, while "old" is already
        ' at its expiry when the test connects.
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "live", .Expirey = DateTime.UtcNow.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ")})
        cookies.Insert(New RPCookie With {.Username = "admin", .SessionID = "old", .Expirey = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")})
        Dim licence As New Licence(LivewireService.logger, db)
        licence.tlli = New TLLInterface(New Byte() {}, "", False)
        ' Validity is taken from the grace-period flag of a licence built from an empty key.
        licence.isValid = licence.isGracePeriodEnabled
        Dim service As New LivewireService With {.AxiaBind = "127.0.0.1"}
        Dim http As New Http(LivewireService.logger, 8085, "127.0.0.1", Nothing, service, Nothing, False, Nothing) With {.db = db, .EPLicence = licence, .websocketport = 8095}
        http.Start()
        Try
            ' Two listeners of two sources at once, each hearing only its own tone.
            Dim first = Connect("live")
            ' The first message a listener receives is the text "Encoder_Rate=" followed by the
            ' requested rate.
            Assert.Equal("Encoder_Rate=64000", Text.Encoding.UTF8.GetString(Receive(first).Item2))
            Dim second = Connect("live", "239.192.0.2")
            Dim sender As New Thread(Sub()
                                         Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                                             For n As Integer = 0 To 399
                                                 For Each tone In {Tuple.Create("239.192.0.1", 440), Tuple.Create("239.192.0.2", 1000)}
                                                     ' Each packet is a 12-byte header plus 240 stereo
                                                     ' samples of 3 bytes each: 12 + 1440 = 1452 bytes.
                                                     ' The first byte &H80 marks RTP version 2.
                                                     Dim packet(12 + 240 * 6 - 1) As Byte
                                                     packet(0) = &H80
                                                     For i As Integer = 0 To 479
                                                         ' i \ 2 gives both channels of a sample the same
                                                         ' value. An amplitude of 4000000 stays within the
                                                         ' signed 24-bit range of ±8388607.
                                                         Dim sample = CInt(4000000 * Math.Sin((n * 240 + i \ 2) * 2 * Math.PI * tone.Item2 / 48000))
                                                         ' Each sample is written as 24-bit big-endian,
                                                         ' taking its high, middle and low bytes.
                                                         packet(12 + i * 3) = CByte((sample >> 16) And &HFF)
                                                         packet(13 + i * 3) = CByte((sample >> 8) And &HFF)
                                                         packet(14 + i * 3) = CByte(sample And &HFF)
                                                     Next
                                                     ' Each tone goes to its own multicast group on port
                                                     ' 5004, so each listener should hear only its own
                                                     ' source.
                                                     udp.Send(packet, packet.Length, tone.Item1, 5004)
                                                 Next
                                                 ' At 48 kHz, 240 samples last 5 ms, so 400 rounds
                                                 ' with a 5 ms pause send about 2 s of audio at
                                                 ' roughly real-time pace.
                                                 Thread.Sleep(5)
                                             Next
                                         End Using
                                     End Sub) With {.IsBackground = True}
            sender.Start()
            Dim low = Listen(first)
            Dim high = Listen(second)
            Assert.Contains("Source_Updated", low.Item1)
            ' A factor of 10 between the two bins is the margin by which one source's tone must
            ' dominate the other's.
            Assert.True(low.Item2 > 10 * low.Item3, "440 Hz listener: " & low.Item2 & " at 440 Hz, " & low.Item3 & " at 1000 Hz")
            Assert.True(high.Item3 > 10 * high.Item2, "1000 Hz listener: " & high.Item2 & " at 440 Hz, " & high.Item3 & " at 1000 Hz")

            ' Without an encoder rate in the query, the listener gets the default one.
            Dim norate = Connect("live", rate:="")
            Dim texts As New List(Of String)
            ' Text messages are gathered until the second-to-last one is "Encoder_Updated"; the
            ' message after it is expected to carry the default rate.
            Do Until texts.Count > 1 AndAlso texts(texts.Count - 2) = "Encoder_Updated"
                Dim message = Receive(norate)
                If message.Item1 = WebSocketMessageType.Text Then texts.Add(Text.Encoding.UTF8.GetString(message.Item2))
            Loop
            Assert.Equal("Encoder_Rate=64000", texts.Last())

            ' A session at its expiry is closed and marked expired; so is one that isn't stored.
            Dim expired = Connect("old")
            ' The server answers a session at its expiry with a Close message. It also marks the
            ' stored cookie as expired, which the next line checks.
            Assert.Equal(WebSocketMessageType.Close, Receive(expired).Item1)
            Assert.True(cookies.FindOne(Function(c) c.SessionID.Equals("old")).isExpired)
            ' A session ID that isn't stored at all is closed in the same way.
            Assert.Equal(WebSocketMessageType.Close, Receive(Connect("none")).Item1)
        Finally
            http.Stop()
        End Try
    End Sub
End Class
