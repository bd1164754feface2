Option Compare Text
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports HttpMultipartParser
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports MulticastReceiver
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.DirectoryServices
Imports System.ServiceProcess
Imports System.Xml
Imports System.Web

''' <summary>
''' Serves a small HTTP/1.0 API on a TcpListener and runs two websocket servers beside it. One pool
''' task runs the accept loop and queues each connection as its own task. That task reads the
''' request line and headers byte by byte and dispatches on the method. Responses are written as raw
''' status lines and headers, and the connection is closed at the end of each request.
''' </summary>
Public Class Http
    Public Property Cookies As New CookieCollection
    Public requirehomeauth As Boolean = False
    Public Shared Property ServiceControllerStatus
    ''' <summary>
    ''' Runs the accept loop queued by Start and every per-connection task that the loop queues.
    ''' </summary>
    Private ReadOnly myPool As New MicroThreadPool
    ''' <summary>
    ''' Start sets this before the accept loop is queued and Stop clears it. The loop reads it only
    ''' between accepts, so a loop blocked in AcceptTcpClient ends only when the listener is
    ''' stopped.
    ''' </summary>
    Private myIsRunning As Boolean
    Private myServer As TcpListener
    ''' <summary>
    ''' Raised by BroadcastData with a buffer and the number of valid bytes in it. Because the event
    ''' is private, only code inside this class can attach a handler.
    ''' </summary>
    Private Event OnData As Action(Of Byte(), Integer)

    Private myPort As Integer = 80
    ''' <summary>
    ''' Each rpsocket session on the listen server shares this object. Start fills in its db and
    ''' axiabind before that server opens.
    ''' </summary>
    Public settings As New RemoteServerSettings
    Public isLicenced As Boolean
    Public site As String
    Public debug As String
    ''' <summary>
    ''' The TCP port that Start binds the HTTP listener to, together with portInterface.
    ''' </summary>
    Public port As Integer
    ''' <summary>
    ''' The port of the live-message websocket server, which is also reported to clients by
    ''' /getsettings.
    ''' </summary>
    Public websocketport As Integer = 0
    ''' <summary>
    ''' Json.NET skips this field when the object is serialized, as it does for service.
    ''' </summary>
    <JsonIgnore> Public logger As log4net.ILog
    Event AddNewPlayer()
    Event DeletePlayer(guid As String)
    ''' <summary>
    ''' Raised after a successful password change, so that the owner can persist EPLicence.
    ''' </summary>
    Event SaveSettings()
    ''' <summary>
    ''' Supplies the stored login password used by CheckAuth, the validity flag checked by the
    ''' command routes, and the licence object sent by /serial and /getsettings.
    ''' </summary>
    Public EPLicence As Licence
    <JsonIgnore> Public service As LivewireService

    Public axiagpio As AxiaGPIO
    Public advd As LivewireAdvertismentClient
    Private ReadOnly myExitEvent As New ManualResetEvent(False)
    ''' <summary>
    ''' Both constructors pass through here, so every instance starts with isLicenced True.
    ''' </summary>
    Public Sub New(site As String, logger As log4net.ILog, port As Integer, ByRef service As LivewireService, ByRef axiagpio As AxiaGPIO, advd As LivewireAdvertismentClient, Optional debug As Boolean = False)
        Me.site = site
        Me.advd = advd
        Me.isLicenced = True
        Me.debug = debug
        Me.port = port
        Me.logger = logger
        Me.service = service
        Me.axiagpio = axiagpio
    End Sub

    Public Enum bootstrapTheme
        [Default] = 0
    End Enum
    Public db As LiteDB.LiteDatabase
    Public cssTheme As bootstrapTheme
    Event WebSocketClientConnected()
    Event WebSocketClientDisconnected()
    Private portInterface As String = "0.0.0.0"
    ''' <summary>
    ''' When set, OpenStream wraps each connection in TLS using sslcert.
    ''' </summary>
    Private useSSL As Boolean
    Private sslcert As System.Security.Cryptography.X509Certificates.X509Certificate2
    Private liveServer As WebSocketSharp.Server.WebSocketServer
    Private listenServer As WebSocketSharp.Server.WebSocketServer

    ''' <summary>
    ''' Chains to the main constructor with an empty site and takes advd from service, so service
    ''' must not be Nothing here. The debug flag keeps its default.
    ''' </summary>
    Public Sub New(logger As log4net.ILog, port As Integer, portInterface As String, mailsettings As EmailSettings, service As LivewireService, axiagpio As AxiaGPIO, useSSL As Boolean, sslcert As System.Security.Cryptography.X509Certificates.X509Certificate2)
        Me.New("", logger, port, service, axiagpio, service.advd)
        Me.portInterface = portInterface
        Me.useSSL = useSSL
        Me.sslcert = sslcert
    End Sub

    ''' <summary>
    ''' Sends a line to every client of the live messages websocket.
    ''' </summary>
    Public Sub BroadcastMessage(text As String)
        ' liveServer exists only after Start, so before Start this broadcast does nothing.
        If liveServer IsNot Nothing Then
            liveServer.WebSocketServices.Broadcast(text)
        End If
    End Sub

    ''' <summary>
    ''' The status of each Livewire service this program depends on. A status that cannot be read
    ''' (no service control manager, or no such service) is reported as Unknown.
    ''' </summary>
    Public Shared Function GetServiceStatusAsJson() As JArray
        Dim result As New JArray
        ' The services are queried in this fixed order, and the array keeps that order.
        For Each name As String In {"axiaadvd", "axiagpior", "axialwrd"}
            Dim status As String
            ' Each lookup is caught on its own, so one service that cannot be queried does not
            ' stop the others from being reported.
            Try
                Using sc As New ServiceController(name)
                    status = sc.Status.ToString
                End Using
            Catch ex As Exception
                status = "Unknown"
            End Try
            ' An entry looks like {"name":"axialwrd","status":"Running"}, where the status is the
            ' ServiceControllerStatus enum name.
            result.Add(New JObject(New JProperty("name", name), New JProperty("status", status)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The stream of the embedded resource whose name ends with name.
    ''' </summary>
    Public Shared Function GetEmbeddedResource(name As String) As Stream
        Dim asm = Reflection.Assembly.GetExecutingAssembly()
        ' The match is by suffix, so the name "index.html" finds a resource whose full manifest
        ' name ends in ".index.html". If several match, the first in manifest order wins. If none
        ' match, First throws InvalidOperationException.
        Return asm.GetManifestResourceStream(asm.GetManifestResourceNames().First(Function(n) n.EndsWith(name)))
    End Function

    ''' <summary>
    ''' Returns either the raw socket stream or a server-side TLS 1.2 stream. The handshake blocks
    ''' this pool thread and throws on failure, and ProcessRequest's outer Try catches that.
    ''' </summary>
    Private Function OpenStream(conn As TcpClient) As Stream
        If Not useSSL Then
            Return conn.GetStream()
        End If
        ' Passing False for leaveInnerStreamOpen means that disposing the SslStream also closes
        ' the socket stream.
        Dim ssl As New System.Net.Security.SslStream(conn.GetStream(), False)
        ssl.AuthenticateAsServer(sslcert, False, System.Security.Authentication.SslProtocols.Tls12, False)
        Return ssl
    End Function
    Public Sub BroadcastData(data As Byte(), sz As Integer)
        RaiseEvent OnData(data, sz)
    End Sub
    Public Sub Start()

        ' The listener is started before the loop is queued, because the loop calls
        ' AcceptTcpClient on it straight away.
        myServer = New TcpListener(IPAddress.Parse(portInterface), port)
        myServer.Start()
        myIsRunning = True
        myPool.EnqueueTask(AddressOf ProcessRequest)

        liveServer = New WebSocketSharp.Server.WebSocketServer(websocketport)
        ' Each live-websocket session gets handlers that re-raise its connect and disconnect as
        ' this class's events, so owners need not know about the session objects.
        liveServer.AddWebSocketService(Of lwwebsocket)("/", Sub(client)
                                                                AddHandler client.ClientConnected, Sub() RaiseEvent WebSocketClientConnected()
                                                                AddHandler client.ClientDisconnected, Sub() RaiseEvent WebSocketClientDisconnected()
                                                            End Sub)
        liveServer.Start()

        ' These two assignments must come before the listen server is created, since each rpsocket
        ' built by the factory below reads settings. db has to be set by the caller before Start.
        settings.db = db
        settings.axiabind = service.AxiaBind
        listenServer = New WebSocketSharp.Server.WebSocketServer(settings.webservport)
        ' The factory builds a fresh rpsocket for each session, and all sessions share one
        ' settings object and one licence object.
        listenServer.AddWebSocketService(Of rpsocket)("/", Function() New rpsocket(settings, EPLicence))
        listenServer.Start()
    End Sub

    Public Sub [Stop]()

        ' Clearing the flag first means that when myServer.Stop makes the blocked AcceptTcpClient
        ' throw a SocketException, the loop logs it and then exits instead of accepting again.
        myIsRunning = False

        ' Set(tell) the event so that the server that is blocking on the event to exit

        myExitEvent.Set()

        ' Stop the server

        myServer.Stop()
        liveServer.Stop()
        listenServer.Stop()
    End Sub
    ''' <summary>
    ''' The accept loop. Each connection is numbered from 10000 upward, in the order its queued
    ''' tasks start running.
    ''' </summary>
    Private Sub ProcessRequest()

        ' We will use this ID to uniquely identify each call

        Dim id = 10000

        ' Start accepting connections.

        While myIsRunning

            ' Only SocketException is caught, which is what a stopped listener raises. Any other
            ' exception ends the loop.
            Try

                Dim newConn As TcpClient = myServer.AcceptTcpClient
                ' newConn and header are declared inside the loop body, so each queued lambda
                ' captures its own pair. Interlocked.Increment runs when the task starts, so the
                ' first task gets 10001 - 1 = 10000.
                Dim header As New HttpHeader

                ' Queue the connection in our MicroThreadPool to be processed.

                myPool.EnqueueTask(Function() ProcessRequest(Interlocked.Increment(id) - 1, newConn, header))

            Catch ex As SocketException

                Me.logger.Debug(ex.ToString)
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Writes an HTTP/1.0 200 with Connection: close and no Content-Length, so the client treats
    ''' everything up to the socket close as the body. An empty content type falls back to
    ''' text/html, which is what sendHttpString's default of "" produces.
    ''' </summary>
    Public Sub writeSuccess(outputStream As StreamWriter, Optional content_type As String = "text/html", Optional content_type1 As String = "")
        If content_type = "" Then
            content_type = "text/html"
        End If
        outputStream.WriteLine("HTTP/1.0 200 OK")
        outputStream.WriteLine("Content-Type: " & content_type)
        outputStream.WriteLine("Connection: close")
        outputStream.WriteLine("")

        ' The flush puts the headers on the wire before callers that write the body through the
        ' separate BinaryWriter.
        outputStream.Flush()

    End Sub

    ''' <summary>
    ''' Writes a streaming-audio response header in ICY style. Identity transfer encoding and
    ''' Connection: close mean the MP3 body runs until the socket closes.
    ''' </summary>
    Public Sub WriteIcy(sw As StreamWriter, guid As String)
        sw.WriteLine("HTTP/1.1 200 OK")
        sw.WriteLine("Access-Control-Allow-Origin: *")
        sw.WriteLine("Content-Type: audio/mpeg")
        sw.WriteLine("rp-guid: " + guid)
        sw.WriteLine("icy-br: 8")
        sw.WriteLine("ice-audio-info: bitrate=8;samplerate=48000;channels=2")
        sw.WriteLine("icy-description: MP3 8 Kbps")
        sw.WriteLine("icy-genre: ProfanityDelayService")
        sw.WriteLine("icy-name: ProfanityDelayService")
        sw.WriteLine("icy-pub: 1")
        sw.WriteLine("icy-url: http://www.vendor.example")
        sw.WriteLine("Transfer-Encoding: identity")
        sw.WriteLine("Connection: close")
        sw.WriteLine()
        sw.Flush()
    End Sub
    ''' <summary>
    ''' Reads one byte at a time directly from the connection stream, so no byte past the line end
    ''' is consumed. This leaves the body intact for the BufferedStream that HandlePostRequest reads
    ''' from. CR is dropped and LF ends the line. The method never returns Nothing: at end of stream
    ''' it returns what it has, possibly "".
    ''' </summary>
    Private Function streamReadLine(inputStream As Stream) As String
        Dim data As String = ""
        Dim nextChar As Integer
        While True
            nextChar = inputStream.ReadByte()
            If nextChar = Asc(vbLf) Then
                Exit While
            End If
            If nextChar = Asc(vbCr) Then
                Continue While
            End If
            If nextChar = -1 Then
                ' The end of the stream: the client has closed the connection
                Exit While
            End If
            ' Each byte becomes one Char, so multi-byte UTF-8 sequences in the line turn into one
            ' character per byte.
            data = data + Convert.ToChar(nextChar)
        End While
        Return data
    End Function
    Public Sub parseRequest(inputStream As Stream, header As HttpHeader)
        ' Splitting on single spaces must give exactly three tokens. "GET / HTTP/1.1" gives
        ' method, URL and version. A URL containing a space, or an empty line from a closed
        ' connection, throws, and ProcessRequest turns that into a 404.
        Dim tokens = streamReadLine(inputStream).Split(" "c)
        If tokens.Length <> 3 Then
            Throw New Exception("invalid http request line")
        End If
        header.http_method = tokens(0).ToUpper()
        header.http_url = tokens(1)
        header.http_protocol_versionstring = tokens(2)
    End Sub

    ''' <summary>
    ''' Reads "Name: value" lines until the blank line that ends the header block. A closed
    ''' connection also returns "" and so also ends the loop.
    ''' </summary>
    Public Sub readHeaders(inputStream As Stream, header As HttpHeader)
        Dim line As String = streamReadLine(inputStream)
        While line IsNot Nothing
            If line.Equals("") Then
                Exit While
            End If

            Dim separator = line.IndexOf(":"c)
            If separator = -1 Then
                Throw New Exception("invalid http header line: " + line)
            End If
            Dim name = line.Substring(0, separator)
            Dim pos = separator + 1
            ' Skips every space after the colon. "Content-Length:   12" is stored under
            ' "Content-Length" with the value "12". The name is kept exactly as sent, and a
            ' repeated header overwrites the earlier value.
            Do While pos < line.Length AndAlso line(pos) = " "c
                pos += 1
            Loop
            Dim value = line.Substring(pos, line.Length - pos)
            header.httpHeaders(name) = value
            line = streamReadLine(inputStream)
        End While
    End Sub
    ''' <summary>
    ''' Copies exactly Content-Length bytes of body into memory and hands the result to
    ''' ProcessPOSTRequest. Without that header the body is taken as empty, and a non-numeric length
    ''' throws from Convert.ToInt32.
    ''' </summary>
    Private Function HandlePostRequest(sr As StreamReader, sw As StreamWriter, br As BinaryReader, bw As BinaryWriter, id As Integer, header As HttpHeader, inputStream As Stream) As Object
        Dim buf_size As Integer = 4096
        Dim url = header.http_url
        Dim content_len = 0
        Dim ms As MemoryStream = New MemoryStream()
        If header.httpHeaders.ContainsKey("Content-Length") Then
            content_len = Convert.ToInt32(header.httpHeaders("Content-Length"))

            Dim buf = New Byte(buf_size - 1) {}
            Dim to_read = content_len
            ' Reads in pieces of at most 4096 bytes. A length of 10000 reads 4096, 4096 and then
            ' 1808. A read that returns 0 while bytes are still owed means the client went away,
            ' so the method throws.
            While to_read > 0
                Console.WriteLine("starting Read, to_read={0}", to_read)
                Dim numread = inputStream.Read(buf, 0, Math.Min(buf_size, to_read))
                Console.WriteLine("read finished, numread={0}", numread)
                If numread = 0 Then
                    If to_read = 0 Then
                        Exit While
                    Else
                        Throw New Exception("client disconnected during post")
                    End If
                End If
                to_read -= numread
                ms.Write(buf, 0, numread)
            End While
            ' Rewinds the buffer so that the StreamReader built from it reads the body from its
            ' first byte.
            ms.Seek(0, SeekOrigin.Begin)
        End If
        ProcessPOSTRequest(sr, sw, br, bw, id, header, New StreamReader(ms), ms)
        Return False
    End Function

    ''' <summary>
    ''' Handles every POST route. Except for the early homepage check, any route needs isLicenced
    ''' and a valid Basic Authorization header, and anything else gets 401. When isLicenced is False
    ''' nothing is written, and the client sees the connection close with no reply.
    ''' </summary>
    Public Sub ProcessPOSTRequest(sr As StreamReader, sw As StreamWriter, br As BinaryReader, bw As BinaryWriter, id As Integer, header As HttpHeader, inputData As StreamReader, Optional rawdata As MemoryStream = Nothing)

        Dim change As Integer = 0
        ' This early check only rejects a bad header that is present. A missing Authorization
        ' header passes here and is refused by the route checks below.
        If My.Settings.homepage_auth = True AndAlso header.httpHeaders.ContainsKey("Authorization") Then
            If Not CheckAuth(header.httpHeaders("Authorization")) Then
                writeUnAuth(sw)
                Exit Sub
            End If
        End If


        'possibly add non raw data
        Dim data As String = inputData.ReadToEnd()

        If isLicenced Then
            If header.httpHeaders.ContainsKey("Authorization") Then
                If CheckAuth(header.httpHeaders("Authorization")) Then
                    If header.http_url.Equals("/updatedelaysettings") Then

                    ElseIf header.http_url.Equals("/actiongpiocmd") Then
                        ' Without a valid licence the reply is a 400 whose reason phrase is the
                        ' message, followed by the same text as a JSON string body.
                        If Not EPLicence.isValid Then
                            writeError(sw, "Error - Invalid Licence")
                            sw.WriteLine(JsonConvert.SerializeObject("Error - Invalid Licence").ToString)
                            sw.Flush()
                            logger.Info("Invalid Licence")
                        Else
                            ' The body is a JSON array, and element 1 is sent on with a newline
                            ' added. For the body ["a","b"], UpdateAxia receives "b" and a
                            ' newline.
                            Dim cmd As JArray = JsonConvert.DeserializeObject(data)
                            service.UpdateAxia(TryCast(cmd(1), JValue).Value & vbNewLine)
                            Me.writeSuccess(sw)
                            logger.Info("HTTP Update ActionGPIOCMD - " & JsonConvert.SerializeObject(cmd))
                        End If
                    ElseIf header.http_url.Equals("/lwrpcmd") Then
                        If Not EPLicence.isValid Then
                            Me.writeError(sw, "Error - Invalid Licence")
                            sw.WriteLine(JsonConvert.SerializeObject("Error - Invalid Licence").ToString)
                            sw.Flush()
                            logger.Info("Invalid Licence")
                        Else
                            ' Takes a form-encoded body and decodes only "+" as a space, not %xx
                            ' escapes. "command=a+b" is sent as "a b" with a newline.
                            service.UpdateAxia(data.Replace("command=", "").Replace("+", " ") & vbNewLine)
                            Me.writeSuccess(sw)
                        End If
                    ElseIf header.http_url.Equals("/getgpicount") Then
                        Dim helpobj As JArray = New JArray
                        ' The count is serialized to text first, so the property holds a JSON
                        ' string. An ngpi of 8 produces [{"gpiCount":"8"}].
                        helpobj.Add(New JObject(New JProperty("gpiCount", JsonConvert.SerializeObject(Me.axiagpio.ngpi))))
                        sendHttpString(sw, helpobj.ToString)
                    ElseIf header.http_url.Equals("/getgpocount") Then
                        Dim helpobj As JArray = New JArray
                        helpobj.Add(New JObject(New JProperty("gpoCount", JsonConvert.SerializeObject(Me.axiagpio.ngpo))))
                        sendHttpString(sw, helpobj.ToString)
                    ElseIf header.http_url.Equals("/serial") Then
                        Dim cmd As JArray = JsonConvert.DeserializeObject(data)
                        ' Element 0 of the body array is the serial, and the other three arguments
                        ' are passed empty. Only the exact reply "OK", compared case-insensitively
                        ' under Option Compare Text, counts as success and returns the licence as
                        ' JSON.
                        Dim res As String = EPLicence.tlli.ActivateSerial(CStr(TryCast(cmd(0), JValue).Value), "", "", "")
                        If res = "OK" Then
                            sendHttpString(sw, JsonConvert.SerializeObject(EPLicence.tlli.MyLicense).ToString)
                        Else
                            Me.writeError(sw, res)
                            sw.WriteLine(JsonConvert.SerializeObject(res).ToString)
                            sw.Flush()
                            logger.Error("HTTP Update Serial - " & JsonConvert.SerializeObject(cmd))
                        End If

                    ElseIf header.http_url.Equals("/updatecred") Then
                        'update password
                        Dim cmd As JArray = JsonConvert.DeserializeObject(data)
                        ' The body is [newPassword, currentPassword]. The current one is hashed
                        ' and compared with the stored hash, and only on a match is the hash of
                        ' the new one stored and SaveSettings raised.
                        If cmd.Count > 1 Then
                            If PasswordHash.Encode(CStr(TryCast(cmd(1), JValue).Value)) = EPLicence.loginpassword Then
                                EPLicence.loginpassword = PasswordHash.Encode(CStr(TryCast(cmd(0), JValue).Value))
                                RaiseEvent SaveSettings()
                                writeSuccess(sw)
                                Me.writeUnAuth(sw)
                            Else
                                Me.writeFailure(sw)
                            End If
                        Else
                            Me.writeFailure(sw)
                        End If
                        Me.writeFailure(sw)

                    ElseIf header.http_url.Equals("/restart") Then
                        ' The 200 header is flushed before the restart, so the client has its
                        ' reply before the blocking wait begins. RestartService waits up to 5000
                        ' ms for the stop and again up to 5000 ms for the start.
                        If header.httpHeaders.ContainsKey("Authorization") Then
                            If CheckAuth(header.httpHeaders("Authorization")) Then
                                Me.writeSuccess(sw)
                                RestartService("LivewireWebService", 5000)
                            Else
                                writeUnAuth(sw)
                            End If
                        Else
                            writeUnAuth(sw)
                        End If
                    End If
                Else
                    Me.writeUnAuth(sw)
                End If
            Else
                Me.writeUnAuth(sw)
            End If
        End If
        If change Then
            RaiseEvent SaveSettings()
        End If
    End Sub
    ''' <summary>
    ''' Parses a Set-Cookie style header into Cookie objects. An empty header yields an empty
    ''' collection, and cookies without path or domain default to "/" and strHost.
    ''' </summary>
    Public Shared Function GetAllCookiesFromHeader(strHeader As String, strHost As String) As CookieCollection
        Dim al As New ArrayList
        Dim cc As New CookieCollection
        If strHeader <> String.Empty Then
            al = Http.ConvertCookieHeaderToArrayList(strHeader)
            cc = Http.ConvertCookieArraysToCookieCollection(al, strHost)
        End If

        Return cc
    End Function
    'this Function takes the cookie header as passed by the remote server and breaks it up into individual cookies based upon the location of the expires attribute
    Private Shared Function ConvertCookieHeaderToArrayList(strCookHeader As String) As ArrayList
        ' Removing CR and LF joins a folded header into one line before it is split.
        strCookHeader = strCookHeader.Replace(vbCr, "")
        strCookHeader = strCookHeader.Replace(vbLf, "")

        'break up cookie string at comma preceding path, as cookie content cannot contain a comma (ref RFC #2109)
        Dim strCookTemp As String() = strCookHeader.Split(","c)
        Dim alReturn As New ArrayList()
        Dim x As Integer = 0
        Dim i As Integer = strCookTemp.Length

        While x < i
            ' A comma splits cookies, but the expires date also contains a comma after the
            ' weekday. A piece that contains "expires=" after its first character is therefore
            ' rejoined with the next piece. "a=1; expires=Mon, rest, b=2" splits into three pieces
            ' and yields the two entries "a=1; expires=Mon, rest" and " b=2".
            If strCookTemp(x).IndexOf("expires=", StringComparison.OrdinalIgnoreCase) > 0 Then
                alReturn.Add(strCookTemp(x) + "," + strCookTemp(x + 1))
                x = x + 1
            Else
                alReturn.Add(strCookTemp(x))
            End If
            x = x + 1
        End While

        Return alReturn
    End Function

    'this Function converts the subcookie ArrayList created in ConvertCookieHeaderToArrayList into cookies and ADDs 'em
    'to the cookie collection which is the return of this Function.
    Private Shared Function ConvertCookieArraysToCookieCollection(al As ArrayList, strHost As String) As CookieCollection
        Dim cc As New CookieCollection()

        Dim x As Integer = 0
        Dim i As Integer = al.Count

        While x < i
            Dim strEachCook As String() = al(x).ToString().Split(";"c)
            Dim y As Integer = 0
            Dim intEachCookLen As Integer = strEachCook.Length

            Dim strCNameAndCValue As String = String.Empty
            Dim strPNameAndPValue As String = String.Empty
            Dim strDNameAndDValue As String = String.Empty

            Dim cookTemp As New Cookie()

            'break it out further by the internal attributes each cookie would have
            While y < intEachCookLen
                If y = 0 Then
                    strCNameAndCValue = strEachCook(y)

                    If strCNameAndCValue <> String.Empty Then
                        ' Splits at the first '=' only, so values may contain '='. "t=a=b" gives
                        ' the name "t" and the value "a=b".
                        Dim firstEqual As Int32 = strCNameAndCValue.IndexOf("=")
                        Dim strCName As String = strCNameAndCValue.Substring(0, firstEqual)
                        Dim strCValue As String = strCNameAndCValue.Substring(firstEqual + 1, strCNameAndCValue.Length - (firstEqual + 1))

                        'Extract the name and value for this cookie and add ADD these to the cookie
                        cookTemp.Name = strCName
                        cookTemp.Value = strCValue
                    Else
                        'Do nothing as the string was empty. 
                    End If
                ElseIf strEachCook(y).IndexOf("path", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    strPNameAndPValue = strEachCook(y)

                    If strPNameAndPValue <> String.Empty Then
                        ' Takes the text after the first '=' as the path. "path=/x" sets "/x", and
                        ' "path=" falls back to the root "/".
                        Dim aPath As String() = strPNameAndPValue.Split("="c)

                        If aPath(1) <> String.Empty Then
                            'set its path
                            cookTemp.Path = aPath(1)
                        Else
                            'set its path to root
                            cookTemp.Path = "/"
                        End If
                    Else
                        'Do nothing as the string was empty. 
                    End If
                ElseIf strEachCook(y).IndexOf("domain", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    strDNameAndDValue = strEachCook(y)

                    If strDNameAndDValue <> String.Empty Then
                        ' Takes the text after the first '=' as the domain. An empty value falls
                        ' back to the host the header came from.
                        Dim aDomain As String() = strDNameAndDValue.Split("="c)

                        If aDomain(1) <> String.Empty Then
                            'set its domain
                            cookTemp.Domain = aDomain(1)
                        Else
                            'set its domain
                            cookTemp.Domain = strHost
                        End If
                    Else
                        'Do nothing as the string was empty. 
                    End If
                Else
                    'do nothing
                End If

                y = y + 1
            End While

            'make sure cookie has some attributes here before adding it to our cookie collection
            If cookTemp.Path = String.Empty Then
                cookTemp.Path = "/"
            End If

            If cookTemp.Domain = String.Empty Then
                cookTemp.Domain = strHost
            End If

            cc.Add(cookTemp)

            x = x + 1
        End While

        Return cc
    End Function
    ''' <summary>
    ''' Stops the service, waits for Stopped, starts it and waits for Running. Each wait has its own
    ''' timeout, and WaitForStatus throws when a state is not reached in time.
    ''' </summary>
    Public Shared Sub RestartService(serviceName As String, timeoutMilliseconds As Integer)
        Dim timeout = TimeSpan.FromMilliseconds(timeoutMilliseconds)
        Using sc As New ServiceController(serviceName)
            sc.Stop()
            ' The enum is written with its full namespace because the class's own shared
            ' ServiceControllerStatus property would otherwise be found first.
            sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, timeout)
            sc.Start()
            sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, timeout)
        End Using
    End Sub
    ''' <summary>
    ''' Handles GET routes, tested in order so that the first match wins. Tests use StartsWith,
    ''' Contains or Equals on the raw URL, query string included. When homepage_auth is on, every
    ''' GET needs valid Basic credentials. Otherwise GETs are served without credentials.
    ''' </summary>
    Private Function HandleGetRequest(sr As StreamReader, sw As StreamWriter, br As BinaryReader, bw As BinaryWriter, id As Integer, header As HttpHeader) As Boolean

        Dim url As String = header.http_url
        If My.Settings.homepage_auth = True Then
            If header.httpHeaders.ContainsKey("Authorization") Then
                If Not CheckAuth(header.httpHeaders("Authorization")) Then
                    writeUnAuth(sw)
                    Exit Function
                End If
            Else
                writeUnAuth(sw)
                Exit Function
            End If
        End If

        ' Matches but writes nothing, so the client sees the connection close with an empty reply.
        If url.StartsWith("/keepalive") Then
        ElseIf url.StartsWith("/getlwrpstats") Then
            sendHttpString(sw, JsonConvert.SerializeObject(service.LWRPStatsServer.GlobalLWRPStatistics))

        ElseIf url.Equals("/gpio") Then
            Dim outline As JArray = New JArray
            ' Each list is serialized to a JSON string inside the array, so the client has to
            ' parse each value a second time.
            outline.Add(New JObject(New JProperty("GPO", JsonConvert.SerializeObject(service.gpolist).ToString)))
            outline.Add(New JObject(New JProperty("GPI", JsonConvert.SerializeObject(service.gpilist).ToString)))
            sendHttpString(sw, outline.ToString, "text")
        ElseIf url.StartsWith("/getlwrpdata") Then
            Dim outline As JArray = New JArray

            outline.Add(New JObject(New JProperty("gpo", JsonConvert.SerializeObject(service.gpolist).ToString)))
            outline.Add(New JObject(New JProperty("gpi", JsonConvert.SerializeObject(service.gpilist).ToString)))
            outline.Add(New JObject(New JProperty("src", JsonConvert.SerializeObject(service.srclist).ToString)))
            outline.Add(New JObject(New JProperty("dst", JsonConvert.SerializeObject(service.dstlist).ToString)))
            sendHttpString(sw, outline.ToString)
        ElseIf url.StartsWith("/licence") Then
            ' No flush is needed here, because disposing the StreamWriter at the end of
            ' ProcessRequest flushes the body.
            writeSuccess(sw)
            sw.WriteLine(buildJsonArray_licence())

        ElseIf url.Contains("/serial=") Then

        ElseIf url.Contains("/advertise") Then
            Dim retval As JArray = New JArray
            Try
                ' Builds the same device and source list as buildJsonArray_deviceadvdsrc, minus
                ' the sourcelocked flag. If anything throws, no response is written at all.
                For Each t As KeyValuePair(Of Integer, LivewireTerminal) In advd.Terminals
                    Dim sources As JArray = New JArray
                    For Each s In t.Value.Sources
                        sources.Add(New JObject(New JProperty("name", s.Value.name),
                                                                    New JProperty("sourcenumber", get_livewirenumber(s.Value.sourceaddress.ToString)),
                                                                    New JProperty("sourcetype", s.Value.fast),
                                                                    New JProperty("mcastnumber", s.Value.sourceaddress.ToString)))
                    Next
                    retval.Add(New JObject(New JProperty("name", t.Value.TerminalName), New JProperty("ip", t.Value.IpAddress.ToString), New JProperty("sources", sources)))
                Next
                Dim toutput As JObject = New JObject(New JProperty("devices", retval))
                sendHttpString(sw, toutput.ToString)
            Catch ex As Exception
                Exit Function
            End Try
        ElseIf url.StartsWith("/licence") Then
            writeSuccess(sw)
            sw.WriteLine(buildJsonArray_licence())
        ElseIf url.StartsWith("/getsources") Then
            writeSuccess(sw)
            ' Authenticated callers get sourcelocked False for every source, while others see each
            ' source's own locked state.
            sw.WriteLine(buildJsonArray_deviceadvdsrc(CheckAuth(header.httpHeaders("Authorization"))))

        ElseIf url.Contains("/getaudiofile?src=") Then
            ' Expects the query parameters src, guid and type in that order.
            ' "/getaudiofile?src=a%20b.wav&guid=1&type=DumpFiles" becomes the values "a b.wav",
            ' "1" and "type=DumpFiles". That resolves to the file "a b.wav" in the DumpFiles
            ' folder under the application base directory.
            url = url.Replace("/getaudiofile?src=", "").Replace("guid=", "")
            Dim vals As String() = url.Split("&"c)
            vals(0) = System.Uri.UnescapeDataString(vals(0))
            Dim audioPath As String = AppDomain.CurrentDomain.BaseDirectory() & "\" & vals(2).Replace("type=", "") & "\" & vals(0)
            ' The full-path check refuses any name that resolves outside the base directory, such
            ' as one that climbs out with "..", and sends a 404 instead.
            If IsPathInsideFolder(AppDomain.CurrentDomain.BaseDirectory(), audioPath) Then
                sendBinaryFile(br, audioPath, bw, sw, False, "audio/wav")
            Else
                writeFailure(sw)
            End If
        ElseIf url.Contains("/getsettingsfile") Then
            ' Sent as an XML attachment named settings.xml, so a browser downloads it rather than
            ' showing it.
            sendSettingsFile(br, AppDomain.CurrentDomain.BaseDirectory() & "\" & "settings.xml", bw, sw, False, "text/xml")
        ElseIf url.Contains("/getaudiofiledump?src=") Then
            ' The replaced prefix does not occur in this URL, so vals(0) keeps
            ' "/getaudiofiledump?src=" and loses it only when the page is built. For
            ' "...src=x.wav&guid=g&type=t&socket=8080", the audio element points back at this
            ' host's getaudiofile route on port 8080, with the type fixed to DumpFiles.
            url = url.Replace("/getaudiofile?src=", "").Replace("guid=", "")
            Dim vals As String() = url.Split("&"c)
            vals(0) = System.Uri.UnescapeDataString(vals(0))
            Dim html As String = "<html><body>" & vbCrLf

            html += "<head>
      <meta http-equiv=""X-UA-Compatible"" content=""IE=edge"" />
      <title>Profanity Delay Dump File</title>
   </head>"

            ' Both the port and the file name are HTML-encoded before being placed in the
            ' attribute. The file name has already been unescaped above.
            html += "<audio controls><source src=""" & "http://" + GetIPv4Address() + ":" + WebUtility.HtmlEncode(vals(3).Replace("socket=", "")) + "/" & "getaudiofile?src=" & WebUtility.HtmlEncode(vals(0).Replace("/getaudiofiledump?src=", "")) & "&guid=" & "''&type=DumpFiles"" type=""audio/mpeg"">Your browser does not support the audio element.</audio>"
            html += vbCrLf & "</body></html>"
            sendHttpString(sw, html)
        ElseIf url.Equals("/getlogs") Then
            writeSuccess(sw)
            sw.WriteLine(buildJsonArray_Logs())

        ElseIf url.Equals("/getsettings") Then
            writeSuccess(sw)
            sw.WriteLine(buildJsonArray_settings())

        ElseIf url.Contains("/favicon.ico") Then
            sendBinaryFile(br, AppDomain.CurrentDomain.BaseDirectory() & "\www\favicon.ico", bw, sw, False, "image/x-icon")

        ElseIf url.Equals("/") Then
            sendHttpFile(sw, sr, AppDomain.CurrentDomain.BaseDirectory() & "\www\index.html", "text")
        Else

            ' Any other URL is reduced to its last path segment, so "/www/js/app.js" and "/app.js"
            ' are looked up by the same name, "app.js". The first file found is served, with a
            ' content type chosen from its parent folder.
            Dim pathParts As String() = url.Split("/"c)

            Dim files = SearchForFiles(AppDomain.CurrentDomain.BaseDirectory(), {pathParts(pathParts.Count - 1)})

            If files.Count <> 0 Then
                sendHttpFile(sw, sr, files(0), GetFileType(files(0)))
                sw.Flush()
            Else
                writeFailure(sw)
                Exit Function

            End If
        End If
    End Function
    ''' <summary>
    ''' Decodes Basic credentials ("admin:secret" after base64) as ASCII and splits them at ':'. The
    ''' user must be admin and the password must equal the decoded stored password. Under Option
    ''' Compare Text both = comparisons ignore case, and invalid base64 throws FormatException to
    ''' the caller.
    ''' </summary>
    Public Function CheckAuth(base64 As String) As Boolean
        If base64 Is Nothing Then
            Return False
        End If
        base64 = base64.Replace("Basic ", "")
        Dim valid As String() = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(base64)).Split(":"c)
        If Not valid.Count >= 2 Then
            Return False
        End If
        If valid(0) = "admin" AndAlso valid(1) = PasswordHash.Decode(EPLicence.loginpassword) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Lists each advertised terminal with its sources as {"devices":[...]}. Any exception yields
    ''' "", which the /getsources route still sends after its 200 header.
    ''' </summary>
    Private Function buildJsonArray_deviceadvdsrc(Optional auth As Boolean = False) As String
        Try
            Dim retval As JArray = New JArray
            For Each t As KeyValuePair(Of Integer, LivewireTerminal) In advd.Terminals
                Dim sources As JArray = New JArray
                For Each s In t.Value.Sources
                    sources.Add(New JObject(New JProperty("name", s.Value.name),
                                                                    New JProperty("sourcenumber", get_livewirenumber(s.Value.sourceaddress.ToString)),
                                                                    New JProperty("sourcetype", s.Value.fast),
                                                                    New JProperty("sourcelocked", Not auth AndAlso s.Value.locked),
                                                                    New JProperty("mcastnumber", s.Value.sourceaddress.ToString)))
                Next
                retval.Add(New JObject(New JProperty("name", t.Value.TerminalName), New JProperty("ip", t.Value.IpAddress.ToString), New JProperty("sources", sources)))
            Next
            Dim toutput As JObject = New JObject(New JProperty("devices", retval))
            Return toutput.ToString
        Catch ex As Exception

        End Try
        Return ""
    End Function

    Private Function isAuth(guid As String) As Boolean
        Return ""
    End Function
    ''' <summary>
    ''' Puts msg in the reason phrase of a 400. It does not flush, so callers flush after writing
    ''' their body.
    ''' </summary>
    Public Sub writeError(outputStream As StreamWriter, Optional msg As String = "Bad Request")
        outputStream.WriteLine("HTTP/1.1 400 " & msg)
        outputStream.WriteLine("")
    End Sub

    ''' <summary>
    ''' Sorts the service's lists by id in place, so the service itself keeps the sorted order
    ''' afterwards. It then returns an array of one-property objects in a fixed order, each list
    ''' serialized to a JSON string or replaced by a "no..." placeholder when it is Nothing. Without
    ''' a service only the port, the version and the licence are included.
    ''' </summary>
    Private Function buildJsonArray_settings() As String
        Dim retval As JArray = New JArray
        If service IsNot Nothing Then
            If service.lvloch IsNot Nothing Then
                service.lvloch.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.lvlich IsNot Nothing Then
                service.lvlich.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.mtroch IsNot Nothing Then
                service.mtroch.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.mtrich IsNot Nothing Then
                service.mtrich.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.gpolist IsNot Nothing Then
                service.gpolist.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.gpilist IsNot Nothing Then
                service.gpilist.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.srclist IsNot Nothing Then
                service.srclist.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            If service.dstlist IsNot Nothing Then
                service.dstlist.Sort(Function(x, y) x.id.CompareTo(y.id))
            End If
            retval.Add(New JObject(New JProperty("gpo", If(service.gpolist IsNot Nothing, JsonConvert.SerializeObject(service.gpolist).ToString, "nogpo"))))
            retval.Add(New JObject(New JProperty("gpi", If(service.gpilist IsNot Nothing, JsonConvert.SerializeObject(service.gpilist).ToString, "nogpi"))))
            retval.Add(New JObject(New JProperty("src", If(service.srclist IsNot Nothing, JsonConvert.SerializeObject(service.srclist).ToString, "nosrc"))))
            retval.Add(New JObject(New JProperty("dst", If(service.dstlist IsNot Nothing, JsonConvert.SerializeObject(service.dstlist).ToString, "nodst"))))
            retval.Add(New JObject(New JProperty("lvlich", If(service.lvlich IsNot Nothing, JsonConvert.SerializeObject(service.lvlich).ToString, "nolvlich"))))
            retval.Add(New JObject(New JProperty("lvloch", If(service.lvloch IsNot Nothing, JsonConvert.SerializeObject(service.lvloch).ToString, "nolvloch"))))
            retval.Add(New JObject(New JProperty("mtrich", If(service.mtrich IsNot Nothing, JsonConvert.SerializeObject(service.mtrich).ToString, "nomtrich"))))
            retval.Add(New JObject(New JProperty("mtroch", If(service.mtroch IsNot Nothing, JsonConvert.SerializeObject(service.mtroch).ToString, "nomtroch"))))

            retval.Add(New JObject(New JProperty("setconfig", If(service.setConfig IsNot Nothing, JsonConvert.SerializeObject(service.setConfig).ToString, "nomtroch"))))
            retval.Add(New JObject(New JProperty("ver", If(service.AxiaGpioObj IsNot Nothing, JsonConvert.SerializeObject(service.AxiaGpioObj).ToString, "nover"))))
        End If
        retval.Add(New JObject(New JProperty("webSocketPort", Me.websocketport)))
        retval.Add(New JObject(New JProperty("fileVersion", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())))
        retval.Add(New JObject(New JProperty("licence", If(EPLicence.tlli.MyLicense IsNot Nothing, JsonConvert.SerializeObject(EPLicence.tlli.MyLicense).ToString, ""))))
        Return retval.ToString

    End Function
    ''' <summary>
    ''' Each log line becomes an object keyed by its index, so the lines "a" and "b" give
    ''' [{"Logs":[{"0":"a"},{"1":"b"}]}].
    ''' </summary>
    Private Function buildJsonArray_Logs() As String
        Dim retval As JArray = New JArray
        Dim logs As List(Of String) = GetLogs()
        Dim loges As JArray = New JArray
        For i As Integer = 0 To logs.Count - 1
            loges.Add(New JObject(New JProperty(i, logs(i))))
        Next
        retval.Add(New JObject(New JProperty("Logs", loges)))
        Return retval.ToString
    End Function
    Private Function buildJsonArray_licence() As String
        Try
            ' Licensed instances report an empty name, and everything else, including an
            ' exception, reports "Not License".
            If isLicenced Then
                Return New JObject(New JProperty("name", "")).ToString
            End If
            Return New JObject(New JProperty("name", "Not License")).ToString
        Catch ex As Exception
            Return New JObject(New JProperty("name", "Not License")).ToString
        End Try

    End Function

    ''' <summary>
    ''' Turns "/deletefile?file=X" into the path X inside the fillfiles folder. The file is deleted
    ''' only when that path stays inside the folder and the file exists. No unescaping is done, so
    ''' "%20" stays literal. A False result makes the caller write no reply.
    ''' </summary>
    Private Function ProcessDeleteRequest(header As HttpHeader) As Boolean
        Dim worked As Boolean = False
        Dim file2del As String = header.http_url.Replace("/deletefile?file=", "")
        Dim fillFolder As String = AppDomain.CurrentDomain.BaseDirectory() & "\" & "fillfiles"
        Dim target As String = fillFolder & "\" & file2del
        If IsPathInsideFolder(fillFolder, target) AndAlso System.IO.File.Exists(target) Then
            System.IO.File.Delete(target)
            worked = True
        End If
        Return worked
    End Function

    ''' <summary>
    ''' Both paths are made absolute, which resolves ".." segments. The base gets a trailing
    ''' separator before the case-insensitive prefix test. This keeps a sibling folder such as
    ''' "fillfiles2" from matching "fillfiles", and "fillfiles\..\settings.xml" resolves outside the
    ''' folder and returns False.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(baseFolder As String, candidate As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseFolder.Replace("\"c, "/"c)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullCandidate As String = Path.GetFullPath(candidate.Replace("\"c, "/"c))
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Answers a preflight with 204 and the four methods this server dispatches. No flush is
    ''' needed, because disposing the writer at the end of ProcessRequest sends it.
    ''' </summary>
    Public Sub SendOptionsHeader(ByVal sw As System.IO.StreamWriter)
        sw.WriteLine("HTTP/1.1 204 No Content")
        sw.WriteLine("Allow:  OPTIONS, GET, DELETE, POST")
        sw.WriteLine("x-ec - custom -error: 1")
        sw.WriteLine()
    End Sub

    ''' <summary>
    ''' Handles one connection. All the readers and writers wrap the same stream: the request line
    ''' and headers are read straight from ns, the POST body through bs, text headers through sw and
    ''' file bytes through bw. The Usings dispose from the inside out, so sw flushes before the
    ''' stream, and with it the connection, closes.
    ''' </summary>
    Private Function ProcessRequest(id As Integer, newConn As TcpClient, header As HttpHeader)
        Try
            Dim RemoteEndpoint = CType(newConn.Client.RemoteEndPoint, IPEndPoint)
            Using ns = OpenStream(newConn)
                Using bs = New BufferedStream(ns)
                    Using sr = New StreamReader(ns)
                        Using bw = New BinaryWriter(ns)
                            Using br = New BinaryReader(ns)
                                Using sw = New StreamWriter(ns)
                                    Try
                                        ' Parsing must come before dispatch because it fills
                                        ' header. Any exception up to the end of dispatch is
                                        ' logged, written to the Windows event log and answered
                                        ' with a 404.
                                        parseRequest(ns, header)
                                        readHeaders(ns, header)
                                        If header.http_method.Equals("GET") Then
                                            HandleGetRequest(sr, sw, br, bw, id, header)
                                        ElseIf header.http_method.Equals("POST") Then
                                            HandlePostRequest(sr, sw, br, bw, id, header, bs)
                                        ElseIf header.http_method.Equals("OPTIONS") Then
                                            SendOptionsHeader(sw)
                                        ElseIf header.http_method.Equals("DELETE") AndAlso Not CheckAuth(header.httpHeaders("Authorization")) Then
                                            writeUnAuth(sw)
                                        ElseIf header.http_method.Equals("DELETE") Then
                                            Dim worked As Boolean = ProcessDeleteRequest(header)
                                            If worked Then
                                                ' Chr(34) is a double quote, so a successful delete
                                                ' returns the fixed body {"":2,"":1}.
                                                sendHttpString(sw, "{" & Chr(34) & Chr(34) & ":2," & Chr(34) & Chr(34) & ":1}")
                                            End If
                                        End If

                                    Catch ex As Exception
                                        Me.logger.Debug(ex.ToString)
                                        System.Diagnostics.EventLog.WriteEntry("ProfanityDelayService", "Process() Error" & ex.ToString)
                                        writeFailure(sw)
                                    End Try
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
            ' The return value is not used. The function only has to be a Function to fit the
            ' pool's EnqueueTask lambda.
            Return ("")
        Catch ex As Exception
            Me.logger.Debug(ex.ToString)
        End Try
        Return ("")
    End Function
    ''' <summary>
    ''' Writes a 200 header unless sendsuccess is False, then the text and a newline, then flushes.
    ''' With no content type given, the reply is text/html.
    ''' </summary>
    Private Sub sendHttpString(sw As StreamWriter, str As String, Optional contenttype As String = "", Optional sendsuccess As Boolean = True)
        If sendsuccess Then
            writeSuccess(sw, contenttype)
        End If

        sw.WriteLine(str)
        sw.Flush()
    End Sub
    ''' <summary>
    ''' Copies a text file line by line. The caller's reader is only a placeholder, because r is
    ''' replaced by a new reader on the file. Line endings become the writer's CRLF, and the final
    ''' WriteLine of Nothing adds one empty line at the end.
    ''' </summary>
    Private Sub sendHttpFile(sw As StreamWriter, r As StreamReader, filetoopen As String, Optional contenttype As String = "")
        writeSuccess(sw, contenttype)
        r = File.OpenText(filetoopen)
        Dim tmp As String = r.ReadLine()
        sw.WriteLine(tmp)
        While tmp IsNot Nothing
            tmp = r.ReadLine()
            sw.WriteLine(tmp)
        End While
        r.Close()
        sw.Flush()
    End Sub
    ''' <summary>
    ''' Unlike writeSuccess, this sends a Content-Length and CORS header. sendBinaryFile uses it
    ''' only when both font is True and a content type is given.
    ''' </summary>
    Public Sub writeFont(size As String, outputStream As StreamWriter)
        outputStream.WriteLine("HTTP/1.0 200 OK")
        outputStream.WriteLine("Accept-Ranges: bytes")
        outputStream.WriteLine("Access-Control-Allow-Origin:*")
        outputStream.WriteLine("Content-Length:" & size)
        outputStream.WriteLine("Content-Type: application/font-woff2")
        outputStream.WriteLine("Cache-Control: no-cache")
        outputStream.WriteLine("")
        outputStream.Flush()
    End Sub
    ''' <summary>
    ''' Used as the reply for missing files and for any exception during dispatch. It does not
    ''' flush, and disposal of the writer sends it.
    ''' </summary>
    Public Sub writeFailure(outputStream As StreamWriter)
        outputStream.WriteLine("HTTP/1.0 404 File Not found")
        outputStream.WriteLine("Connection: close")
        outputStream.WriteLine("")
    End Sub
    ''' <summary>
    ''' The Basic challenge makes a browser ask for credentials and resend the request with an
    ''' Authorization header.
    ''' </summary>
    Public Sub writeUnAuth(outputStream As StreamWriter)

        outputStream.WriteLine("HTTP/1.1 401 Unauthorized")
        outputStream.WriteLine("WWW-Authenticate: Basic realm=""Access to staging site""")
        outputStream.WriteLine("")
    End Sub
    ''' <summary>
    ''' Chooses the type from the parent folder name, compared case-insensitively under Option
    ''' Compare Text. A file under "js" gives JavaScript, one under "css" gives text/css, and
    ''' anything else gives "text".
    ''' </summary>
    Public Function GetFileType(ByVal filepath As String) As String
        Dim dir As String() = filepath.Split("\"c, "/"c)
        If dir(dir.Count - 2) = "js" Then
            Return "text/javascript; charset=UTF-8"

        ElseIf dir(dir.Count - 2) = "css" Then
            Return "text/css"
        End If
        Return "text"
    End Function

    ''' <summary>
    ''' The headers go out through sw and are flushed before the raw bytes go through p, so the
    ''' header block comes first on the wire. Closing r closes the shared connection stream, which
    ''' ends the response.
    ''' </summary>
    Private Sub sendSettingsFile(r As BinaryReader, filetoopen As String, p As BinaryWriter, sw As StreamWriter, font As Boolean, Optional contenttype As String = "")
        sw.WriteLine("HTTP/1.0 200 OK")
        sw.WriteLine("Content-Type: text/xml")
        sw.WriteLine("Content-Disposition: attachment; filename=""settings.xml""")
        sw.WriteLine("Connection: close")
        sw.WriteLine("")
        sw.Flush()
        Dim tosend As Byte() = File.ReadAllBytes(filetoopen)
        p.Write(tosend)
        p.Flush()

        r.Close()
    End Sub
    ''' <summary>
    ''' Sends a whole file read into memory. The font path sends writeFont's header with
    ''' Content-Length in place of writeSuccess. As in sendSettingsFile, closing r closes the
    ''' connection stream after the bytes are flushed.
    ''' </summary>
    Private Sub sendBinaryFile(r As BinaryReader, filetoopen As String, p As BinaryWriter, sw As StreamWriter, font As Boolean, Optional contenttype As String = "")
        If Not font Then
            writeSuccess(sw, contenttype)
        End If
        Dim tosend As Byte() = File.ReadAllBytes(filetoopen)
        If contenttype <> "" Then
            If font = True Then
                writeFont(tosend.Length.ToString, sw)
            End If
        End If
        p.Write(tosend)
        p.Flush()

        r.Close()
    End Sub
    ''' <summary>
    ''' Writes an exception to the console prefixed with the connection id. An IOException with an
    ''' inner exception is unwrapped recursively, and a SocketException prints only its message.
    ''' </summary>
    Private Shared Sub LogException(id As Integer, e As Exception)
        ' this gets called if an exception occurs. Log it whatever you deem fit
        ' most times you'll want to ignore common socket exceptions caused by
        ' clients disconnecting that could result in things like a ConnectionReset

        ' exception - the Default Is to log them, so that you can see
        If TypeOf e Is IOException AndAlso e.InnerException IsNot Nothing Then
            ' The real reason a IOException Is thrown
            ' Is usually In the inner Exception. It might
            ' also Be enough To just ignore it.
            LogException(id, e.InnerException)
        ElseIf TypeOf e Is SocketException Then
            Console.Out.WriteLine("{0}  {1}", id, e.Message)
        Else
            Console.Out.WriteLine("{0} {1}", id, e.Message)

            ' Splits the full exception text on both CR and LF and drops empty pieces, then prints
            ' each non-blank trimmed line with the id.
            Dim lines As String() = e.ToString().Split(ControlChars.CrLf.ToCharArray(),
               StringSplitOptions.RemoveEmptyEntries)

            For Each line As String In lines.Select(Function(x) x.TrimEnd()).Where(Function(x) x.Length > 0)
                Console.Out.WriteLine("{0}    {1}", id, line)
            Next
        End If
    End Sub
End Class
