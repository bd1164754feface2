Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Starts the service through its own OnStart, as the service control manager does.
''' </summary>
Public Class StartableService
    Inherits LivewireService

    ''' <summary>
    ''' Exposes the protected OnStart of the service base to the tests.
    ''' </summary>
    Public Sub StartService(ParamArray args As String())
        OnStart(args)
    End Sub

    ''' <summary>
    ''' Tests call this from Finally blocks, so a failed assertion still stops the service before
    ''' the next test starts one.
    ''' </summary>
    Public Sub StopService()
        OnStop()
    End Sub
End Class

Public Class ServiceTests
    ''' <summary>
    ''' Settings.xml, the logs and the file folders are all placed under the test assembly's folder,
    ''' which these tests use as the service's folder.
    ''' </summary>
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Polls every 100 ms for up to 10 seconds. It returns False on timeout instead of throwing, so
    ''' callers wrap it in Assert.True.
    ''' </summary>
    Friend Shared Function WaitFor(check As Func(Of Boolean)) As Boolean
        Dim deadline = DateTime.UtcNow.AddSeconds(10)
        Do Until check()
            If DateTime.UtcNow > deadline Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes a raw HTTP/1.1 request by hand and reads until the server closes, so every reply
    ''' checked here must end with the connection closed.
    ''' </summary>
    Private Shared Function Request(method As String, path As String, Optional body As String = "", Optional auth As String = Nothing, Optional secure As Boolean = False) As String
        ' Always port 80, the webPort that every Settings.xml in this file names.
        Using client As New TcpClient("127.0.0.1", 80)
            Dim stream As Stream = client.GetStream()
            If secure Then
                ' The validation callback accepts only a certificate whose subject is
                ' CN=localhost, so the test checks which certificate is served without installing
                ' it in a store.
                Dim ssl As New Net.Security.SslStream(stream, False, Function(sender, certificate, chain, errors) certificate.Subject = "CN=localhost")
                ssl.AuthenticateAsClient("localhost")
                stream = ssl
            End If
            ' Content-Length counts characters, which equals the byte count because the request is
            ' encoded as ASCII.
            Dim text = method & " " & path & " HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf &
                If(auth Is Nothing, "", "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(auth)) & vbCrLf) &
                "Content-Length: " & body.Length & vbCrLf & vbCrLf & body
            Dim data = Encoding.ASCII.GetBytes(text)
            stream.Write(data, 0, data.Length)
            ' The returned text includes the status line and headers, so assertions can check
            ' status and body together.
            Return New StreamReader(stream).ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Waits for the web server that the service starts on its own thread, and returns its answer.
    ''' </summary>
    Private Shared Function FirstResponse(path As String, Optional secure As Boolean = False) As String
        ' Any exception while the server thread is still starting, such as a refused connection,
        ' simply counts as not ready yet.
        Dim response As String = Nothing
        Assert.True(WaitFor(Function()
                                Try
                                    response = Request("GET", path, secure:=secure)
                                    Return True
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function))
        Return response
    End Function

    <Fact>
    Public Sub StartMirrorsTheDeviceAndServesTheApi()
        ' A device on the LWRP port that answers the service's first commands.
        Dim device As New TcpListener(IPAddress.Loopback, 93)
        ' Started before the service, so the service's first connection finds a listener.
        device.Start()
        ' The device thread appends to received and the test thread reads it, so both sides lock
        ' on it.
        Dim received As New StringBuilder
        Dim deviceThread As New Thread(Sub()
                                           Using client = device.AcceptTcpClient()
                                               Dim stream = client.GetStream()
                                               ' One greeting carries the counts, one source and
                                               ' one GPI, and is written before anything is read.
                                               Dim reply = Encoding.ASCII.GetBytes("VER LWRP:1.4 SYSV:2.0 NSRC:1/0 NDST:1 NGPI:1 NGPO:1" & vbCrLf & "SRC 1 PSNM:""Studio A"" RTPE:1 RTPA:""239.192.0.1"" INGN:0 NCHN:2 RTPP:240 TXTO:0" & vbCrLf & "GPI 1 hhlhh" & vbCrLf)
                                               stream.Write(reply, 0, reply.Length)
                                               Dim buffer(4095) As Byte
                                               Do
                                                   ' A single Read may hold several commands or part of
                                                   ' one, so received keeps the joined text and
                                                   ' substring checks work across reads.
                                                   Dim count = stream.Read(buffer, 0, buffer.Length)
                                                   ' Zero bytes means the service closed the
                                                   ' connection, which ends the thread.
                                                   If count <= 0 Then Exit Do
                                                   Dim command = Encoding.ASCII.GetString(buffer, 0, count)
                                                   SyncLock received
                                                       received.Append(command)
                                                   End SyncLock
                                                   ' The device reports a renamed source, as a real one does.
                                                   If command.Contains("Studio B") Then
                                                       Dim report = Encoding.ASCII.GetBytes("SRC 1 PSNM:""Studio B""" & vbCrLf)
                                                       stream.Write(report, 0, report.Length)
                                                   End If
                                               Loop
                                           End Using
                                       End Sub) With {.IsBackground = True}
        ' As a background thread, it cannot keep the test process alive if the service never
        ' connects.
        deviceThread.Start()

        ' Settings.xml naming a local mail server and a mail group of two addresses.
        File.WriteAllText(Path.Combine(Base, "Settings.xml"),
            "<configuration><globalSettings><password>" & PasswordHash.Encode("old") & "</password><websocketPort>8090</websocketPort><webPort>80</webPort>" &
            "<clipLevel>-50</clipLevel><clipTime>1000</clipTime><lowLevel>-800</lowLevel><lowTime>1000</lowTime><mailServer>127.0.0.1</mailServer><mailPort>2525</mailPort>" &
            "<mailFrom>service@example.com</mailFrom><syslogEnabled>true</syslogEnabled><syslogRemoteAddress>127.0.0.1</syslogRemoteAddress><syslogRemotePort>5514</syslogRemotePort><mailGroups><mailGroup><name>ops</name><guid>g1</guid><addresss>" &
            "<address>a@example.com</address><address>b@example.com</address></addresss></mailGroup></mailGroups></globalSettings></configuration>")
        ' The mail server listens on the mailPort named in Settings.xml and is started before the
        ' service sends its first notices.
        Dim smtp = netDumbster.smtp.SimpleSmtpServer.Start(2525)
        ' Listens on the syslogRemotePort named in Settings.xml. The 5-second timeout bounds the
        ' later Receive.
        Dim syslog As New UdpClient(New IPEndPoint(IPAddress.Loopback, 5514)) With {.EnableBroadcast = False}
        syslog.Client.ReceiveTimeout = 5000
        ' Stored before start; /getsources is later expected to report one advertised source as
        ' locked.
        PasswordHash.EncodeConfig("{""239.192.0.2"":""locked""}")

        Dim service As New StartableService
        service.StartService("/delaystart=0")
        Try
            ' Log files exist as soon as StartService returns, so logging must be set up within
            ' OnStart itself.
            Assert.True(Directory.GetFiles(Path.Combine(Base, "logs")).Length > 0)
            ' address(1) is the second address of the group, read from inside the addresss
            ' element.
            Assert.Equal("b@example.com", service.mailGroups.Single().address(1))
            Assert.Equal("2525", service.mailPort)

            ' The grace period's notices at start (enabled, and expired as no record is stored yet) reach both addresses through mailPort.
            Assert.True(WaitFor(Function() smtp.ReceivedEmailCount = 2))
            ' Each notice goes to the whole group, so each has two recipients.
            Assert.All(smtp.ReceivedEmail, Sub(mail) Assert.Equal(2, mail.ToAddresses.Length))
            Assert.Contains(smtp.ReceivedEmail, Function(mail) mail.Data.Contains("Grace Period Enabled - Period Remaining - 30 Days"))
            ' A test mail through the mail server's port; with that server gone, its failure text.
            Dim testMail = New EmailSettings With {.Server = New EmailServerSettings With {.server = "127.0.0.1", .port = "2525", .mailfrom = "s@example.com"}}
            ' TestEmail takes its server from testMail and its recipients from the service's mail
            ' group.
            Assert.Equal("Email Sent Succesfully", Helpers.TestEmail(testMail, service.mailGroups.Single()))
            smtp.Dispose()
            Assert.NotEqual("Email Sent Succesfully", Helpers.TestEmail(testMail, service.mailGroups.Single()))
            ' Start must have seeded exactly one admin user in the users collection.
            Assert.Equal(1, service.db.GetCollection(Of lwuser)("users").Find(Function(u) u.Username.Equals("admin")).Count())

            ' Waits on both lists, since they fill from separate lines of the greeting.
            Assert.True(WaitFor(Function() service.gpilist.Count = 1 AndAlso service.srclist.Count = 1))
            Assert.Equal("hhlhh", service.gpilist(0).pins)
            Assert.Equal("Studio A", service.srclist(0).name)
            ' The level-alert request carries the clipLevel of -50 from Settings.xml, which shows
            ' the settings reached the device commands.
            Assert.True(WaitFor(Function()
                                    SyncLock received
                                        Return received.ToString.Contains("LVL ICH 1 CLIP.LEVEL:-50")
                                    End SyncLock
                                End Function))

            ' The first request that succeeds also shows the web server thread is up, so the later
            ' Requests need no retry.
            Dim settings = FirstResponse("/getsettings")
            ' The web server answers once the service has rewritten Settings.xml.
            Dim xml As New Xml.XmlDocument
            xml.Load(Path.Combine(Base, "Settings.xml"))
            ' The rewritten file keeps the mailServer value that was read in.
            Assert.Equal("127.0.0.1", xml.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText)
            Assert.StartsWith("HTTP/1.0 200", settings)
            ' The websocketPort setting from Settings.xml appears in the JSON under the key
            ' webSocketPort.
            Assert.Contains("""webSocketPort"": 8090", settings)
            Assert.Contains("Studio A", Request("GET", "/getlwrpdata"))
            Assert.Contains("<title>Livewire Web Service</title>", Request("GET", "/"))
            Assert.StartsWith("HTTP/1.0 200", Request("GET", "/favicon.ico"))
            Assert.Contains("LivewireWebServiceLogger", Request("GET", "/getlogs"))
            Assert.Contains("{""Rows"":[]}", Request("GET", "/getlwrpstats"))
            ' Receive blocks for up to the 5-second timeout; any datagram containing "[" passes.
            Assert.Contains("[", Encoding.ASCII.GetString(syslog.Receive(Nothing)))
            ' OPTIONS answers 204 in an HTTP/1.1 status line, unlike the HTTP/1.0 lines of
            ' ordinary replies.
            Assert.StartsWith("HTTP/1.1 204", Request("OPTIONS", "/gpio"))
            ' A request line cut short by the client's close gets its answer.
            Using client As New TcpClient("127.0.0.1", 80) With {.ReceiveTimeout = 5000}
                ' Nine bytes, exactly "GET /gpio" with no line ending, before the send side is
                ' shut.
                client.GetStream().Write(Encoding.ASCII.GetBytes("GET /gpio"), 0, 9)
                client.Client.Shutdown(SocketShutdown.Send)
                ' With ReceiveTimeout set, a missing answer throws after 5 seconds instead of
                ' hanging ReadToEnd.
                Assert.StartsWith("HTTP/1.0 404", New StreamReader(client.GetStream()).ReadToEnd())
            End Using

            ' A command reaches the device, and its answer reaches a client of the live messages.
            Dim live As New Net.WebSockets.ClientWebSocket
            ' The socket is opened before the command is sent, so the device's answer is not
            ' missed when it is pushed to live clients.
            live.ConnectAsync(New Uri("ws://127.0.0.1:8090/"), CancellationToken.None).Wait()
            Assert.StartsWith("HTTP/1.1 401", Request("POST", "/lwrpcmd", "command=SRC 1 PSNM:""X"""))
            ' Basic credentials are admin plus the password stored in Settings.xml; the body is
            ' form-encoded as command=...
            Assert.StartsWith("HTTP/1.0 200", Request("POST", "/lwrpcmd", "command=SRC 1 PSNM:""Studio B""", "admin:old"))
            Assert.True(WaitFor(Function()
                                    SyncLock received
                                        Return received.ToString.Contains("SRC 1 PSNM:""Studio B""")
                                    End SyncLock
                                End Function))
            Dim message As String
            ' Frames are read until one names Studio B, which skips any earlier live messages.
            Do
                message = Encoding.UTF8.GetString(StreamTests.Receive(live).Item2)
            Loop Until message.Contains("Studio B")
            ' The device line is wrapped as a JSON string under axiamsg with its quotes escaped.
            ' Trim removes surrounding whitespace such as the line ending.
            Assert.Equal("{""axiamsg"":""SRC 1 PSNM:\""Studio B\""""}", message.Trim())

            ' The new password by the old one: the new opens /lwrpcmd and the old no longer; a wrong old one is refused.
            Assert.StartsWith("HTTP/1.0 404", Request("POST", "/updatecred", "[""new"",""wrong""]", "admin:old"))
            ' The array holds the new password first and the old one second.
            Assert.StartsWith("HTTP/1.0 200", Request("POST", "/updatecred", "[""new"",""old""]", "admin:old"))
            ' The change takes effect at once, without a restart.
            Assert.StartsWith("HTTP/1.1 401", Request("POST", "/lwrpcmd", "command=VER", "admin:old"))
            Assert.StartsWith("HTTP/1.0 200", Request("POST", "/lwrpcmd", "command=VER", "admin:new"))
            ' With no licensing server reachable, the serial request answers 400 with that reason
            ' phrase.
            Assert.StartsWith("HTTP/1.1 400 Licensing server not available", Request("POST", "/serial", "[""ABC-123""]", "admin:new"))

            ' File delivery: a file under DumpFiles and its page, none outside the program's folder, a fill file deleted with credentials alone.
            Directory.CreateDirectory(Path.Combine(Base, "DumpFiles"))
            ' Both folders are created before the requests that read from them.
            Directory.CreateDirectory(Path.Combine(Base, "fillfiles"))
            File.WriteAllText(Path.Combine(Base, "DumpFiles", "a.wav"), "RIFF audio")
            ' From DumpFiles, ../../outside.wav resolves to the folder above the program folder,
            ' which is where this file is written.
            File.WriteAllText(Path.Combine(Base, "..", "outside.wav"), "outside")
            File.WriteAllText(Path.Combine(Base, "fillfiles", "x.wav"), "fill")
            ' EndsWith, because the file content follows the headers unchanged.
            Assert.EndsWith("RIFF audio", Request("GET", "/getaudiofile?src=a.wav&guid=&type=DumpFiles"))
            Assert.StartsWith("HTTP/1.0 404", Request("GET", "/getaudiofile?src=../../outside.wav&guid=&type=DumpFiles"))
            ' The src value, URL-decoded to Take "1".wav, must come back HTML-encoded in the
            ' page's link.
            Assert.Contains("getaudiofile?src=Take &quot;1&quot;.wav&", Request("GET", "/getaudiofiledump?src=Take%20%221%22.wav&guid=&type=DumpFiles&socket=80"))
            Assert.StartsWith("HTTP/1.1 401", Request("DELETE", "/deletefile?file=x.wav"))
            Assert.True(File.Exists(Path.Combine(Base, "fillfiles", "x.wav")))
            ' Only the name is sent; the file is found under fillfiles.
            Request("DELETE", "/deletefile?file=x.wav", "", "admin:new")
            Assert.False(File.Exists(Path.Combine(Base, "fillfiles", "x.wav")))

            ' A full advertisement of a terminal with two sources, sent to the unicast port.
            Dim packet = New RUDPPacket(3, 0, 2, 7, 1, 0, 0, 0, AdvertisementTests.FullAdvertisement(77, 1, 2).ToBytes()).ToBytes()
            Using udp As New UdpClient()
                udp.Send(packet, packet.Length, "127.0.0.1", 4000)
            End Using
            ' The datagram is handled off the test thread, so the terminal count is polled.
            Assert.True(WaitFor(Function() service.advd.Terminals.Count = 1))
            ' Declared as Object, so late binding lets sources hold first the raw response and
            ' then the parsed JSON.
            Dim sources As Object = Request("GET", "/getsources")
            ' The JSON starts at the first brace, after the HTTP headers.
            sources = Newtonsoft.Json.Linq.JObject.Parse(sources.Substring(sources.IndexOf("{")))
            Dim listed As Newtonsoft.Json.Linq.JArray = sources("devices")(0)("sources")
            Assert.Equal("Node A", sources("devices")(0)("name").ToString)
            Assert.Equal({"Mic 1", "Mic 2"}, listed.Select(Function(x) x("name").ToString).OrderBy(Function(x) x))
            Assert.Equal("2", listed.Single(Function(x) x("name").ToString = "Mic 2")("sourcenumber").ToString)
            ' Without credentials, the source covered by the config stored before start reports
            ' sourcelocked true.
            Assert.True(CBool(listed.Single(Function(x) x("name").ToString = "Mic 2")("sourcelocked")))
            Assert.False(CBool(listed.Single(Function(x) x("name").ToString = "Mic 1")("sourcelocked")))
            ' With credentials, "sourcelocked": false is still found after the Mic 1 text is
            ' removed, and no true appears at all. So the locked source reads as unlocked for a
            ' signed-in caller.
            Assert.Contains("""sourcelocked"": false", Request("GET", "/getsources", "", "admin:new").Replace("Mic 1", ""))
            Assert.DoesNotContain("""sourcelocked"": true", Request("GET", "/getsources", "", "admin:new"))
        Finally
            ' Errors from stopping are ignored, so device.Stop still runs and the original failure
            ' is the one reported.
            Try : service.StopService() : Catch : End Try
            device.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MailNoticesSignInWithTheMailUser()
        ' A mail server that signs in anyone over AUTH PLAIN and keeps each line it reads.
        Dim lines As New List(Of String)
        ' Port 2526 is distinct from the 2525 used by the other test and matches the mailPort in
        ' the Settings.xml below.
        Dim mailServer As New TcpListener(IPAddress.Loopback, 2526)
        mailServer.Start()
        ' Serves one client at a time with just enough SMTP: EHLO advertises AUTH PLAIN, and any
        ' AUTH line is accepted.
        Dim serve As New Thread(Sub()
                                    ' Stopping the listener makes AcceptTcpClient throw, which
                                    ' ends the loop and the thread.
                                    Try
                                        Do
                                            Using client = mailServer.AcceptTcpClient()
                                                Dim reader As New StreamReader(client.GetStream())
                                                Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                ' The greeting is sent first, because SMTP clients
                                                ' wait for 220 before sending EHLO.
                                                writer.WriteLine("220 test")
                                                Dim line = reader.ReadLine()
                                                Do Until line Is Nothing OrElse line = "QUIT"
                                                    SyncLock lines
                                                        lines.Add(line)
                                                    End SyncLock
                                                    If line.StartsWith("EHLO") Then
                                                        ' 250- marks a continuation line; the last line
                                                        ' advertises AUTH PLAIN so the client signs in.
                                                        writer.WriteLine("250-test" & vbCrLf & "250 AUTH PLAIN")
                                                    ElseIf line.StartsWith("AUTH") Then
                                                        writer.WriteLine("235 ok")
                                                    ElseIf line = "DATA" Then
                                                        writer.WriteLine("354 go")
                                                        ' Message lines up to the lone dot are skipped, so
                                                        ' only command lines are kept.
                                                        Do Until reader.ReadLine() = "."
                                                        Loop
                                                        writer.WriteLine("250 ok")
                                                    Else
                                                        writer.WriteLine("250 ok")
                                                    End If
                                                    line = reader.ReadLine()
                                                Loop
                                                writer.WriteLine("221 bye")
                                            End Using
                                        Loop
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()
        File.WriteAllText(Path.Combine(Base, "Settings.xml"),
            "<configuration><globalSettings><password>x</password><webPort>80</webPort><clipLevel>-50</clipLevel><clipTime>1000</clipTime><lowLevel>-800</lowLevel><lowTime>1000</lowTime>" &
            "<mailServer>127.0.0.1</mailServer><mailPort>2526</mailPort><mailAuth>True</mailAuth><mailUser>mailer</mailUser><mailPass>secret</mailPass><mailFrom>service@example.com</mailFrom>" &
            "<mailGroups><mailGroup><name>ops</name><guid>g1</guid><addresss><address>a@example.com</address></addresss></mailGroup></mailGroups></globalSettings></configuration>")
        Dim service As New StartableService
        service.StartService("/delaystart=0")
        Try
            ' AUTH PLAIN carries NUL, user, NUL, password in Base64, as SMTP's PLAIN mechanism
            ' defines; the values are the mailUser and mailPass from Settings.xml.
            Dim signIn = "AUTH PLAIN " & Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & "mailer" & vbNullChar & "secret"))
            Assert.True(WaitFor(Function()
                                    SyncLock lines
                                        ' Sign-in must come before DATA. Until DATA is sent,
                                        ' IndexOf returns -1, so the check keeps failing until
                                        ' DATA arrives.
                                        Return lines.Contains(signIn) AndAlso lines.IndexOf(signIn) < lines.IndexOf("DATA")
                                    End SyncLock
                                End Function))
        Finally
            service.StopService()
            mailServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub HttpsServesWithTheCertificateFileOrTheStoredOne()
        ' The {0} in sslCertPath is filled by String.Format inside serves.
        Dim settings = "<configuration><globalSettings><password>x</password><webPort>80</webPort><clipLevel>-50</clipLevel><clipTime>1000</clipTime>" &
            "<lowLevel>-800</lowLevel><lowTime>1000</lowTime><useSSL>True</useSSL><sslCertPath>{0}</sslCertPath><sslCertPass>secret</sslCertPass></globalSettings></configuration>"
        ' The service started with that sslCertPath answers over TLS with the test's certificate.
        Dim serves = Sub(certPath As String)
                         ' Each call rewrites Settings.xml and starts a fresh service, so the two
                         ' cases run one after another on port 80.
                         File.WriteAllText(Path.Combine(Base, "Settings.xml"), String.Format(settings, certPath))
                         Dim service As New StartableService
                         service.StartService("/delaystart=0")
                         Try
                             ' A secure request, whose handshake accepts only a CN=localhost
                             ' certificate.
                             Assert.StartsWith("HTTP/1.0 200", FirstResponse("/licence", True))
                         Finally
                             service.StopService()
                         End Try
                     End Sub
        ' sslCertPath naming a .pfx file.
        serves(Path.Combine(Base, "localhost.pfx"))

        ' sslCertPath naming the guid of a record of bdsserver.db, its file under cert/.
        Dim record As New sslcertificates With {.Filename = "stored.pfx", .Password = PasswordHash.Encode("secret")}
        ' The stored certificate is looked for under cert/ by its Filename; its password is stored
        ' encoded, like the one in Settings.xml.
        Directory.CreateDirectory(Path.Combine(Base, "cert"))
        ' Overwriting keeps reruns from failing on a copy left by an earlier run.
        File.Copy(Path.Combine(Base, "localhost.pfx"), Path.Combine(Base, "cert", "stored.pfx"), True)
        ' Disposed before the service starts, so the test does not hold the database file open
        ' while the service uses it.
        Using db As New LiteDB.LiteDatabase(Path.Combine(Base, "bdsserver.db"))
            db.GetCollection(Of sslcertificates)("sslcertificates").Insert(record)
        End Using
        ' Passing the record's guid as sslCertPath selects the stored certificate.
        serves(record._guid)
        Using db As New LiteDB.LiteDatabase(Path.Combine(Base, "bdsserver.db"))
            ' Serving from the stored record must mark it active in bdsserver.db.
            Assert.True(db.GetCollection(Of sslcertificates)("sslcertificates").FindOne(Function(x) x._guid.Equals(record._guid)).isActive)
        End Using
    End Sub
End Class
