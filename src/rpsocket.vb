' Streams live audio to a browser as Opus packets over a WebSocket, taking it from multicast RTP
' streams or from a sound card. rpsocket serves one session: OnOpen checks the session cookie and
' licence, then installs a source. Each source fills a 16-bit stereo 48 kHz buffer that feeds a
' float mixer. Each arrival of data calls Encode, which reads the mixed audio, cuts it into
' fixed-size frames and sends each encoded frame as a binary message. RTPStream wraps one
' multicast receiver as a mixer input whose packet event drives that encoding, and the websocket
' class is a separate raw-socket listener that performs the upgrade handshake and decodes one
' masked client frame.
Option Compare Text

Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.Text
Imports System.Globalization
Imports WebSocketSharp
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports FragLabs.Audio.Codecs
Imports NF
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Web

''' <summary>
''' Each instance holds the state of one session; the mixer is the only path from any source to the
''' encoder, and isLoggedIn decides whether client messages are acted on.
''' </summary>
Public Class rpsocket
    Inherits WebSocketSharp.Server.WebSocketBehavior

    ' --- bandwidth monitoring ---
    Private _segmentFrames As Integer
    ''' <summary>
    ''' Size in bytes of one encodable frame of 16-bit PCM: 960 frames × 2 channels × 2 bytes =
    ''' 3840. Encode cuts its input into pieces of exactly this size.
    ''' </summary>
    Private _bytesPerSegment As Integer
    ''' <summary>
    ''' Running total of encoded bytes produced by Encode; it only ever grows.
    ''' </summary>
    Private _bytesSent As ULong


    ''' <summary>
    ''' Set only by the parameterised constructor; with the empty constructor it stays Nothing, so
    ''' Encode and updateEncodingRate need that constructor to have run.
    ''' </summary>
    Public _encoder As OpusEncoder
    Public _wavein As WaveInEvent
    Public Event DropMcast(ByVal mcast As String)
    ''' <summary>
    ''' Holds the last chosen source: a comma-separated address list for multicast, or a device name
    ''' for sound card capture.
    ''' </summary>
    Public currentsource As String = "239.192.0.1"
    Public settings As RemoteServerSettings
    ''' <summary>
    ''' Queue of 16-bit stereo 48 kHz bytes filled by RecieveRTPBytes and RecieveSoundCardBytes and
    ''' read by the mixer through a converter.
    ''' </summary>
    Public buffer As BufferedWaveProvider
    ''' <summary>
    ''' Produces 32-bit float stereo at 48 kHz; every input must have this same format, so 16-bit
    ''' sources are wrapped in a float converter before being added.
    ''' </summary>
    Public mixer As MixingSampleProvider
    Public upconvert As Wave16ToFloatProvider
    Public downconvert As WaveFloatTo16Provider
    Public sessionid As String = ""
    Public user As lwuser = Nothing
    Public cuser As CookieUser = Nothing
    ''' <summary>
    ''' Set to True only in OnOpen after the cookie's expiry check passes; OnMessage ignores every
    ''' message while it is False.
    ''' </summary>
    Public isLoggedIn As Boolean = False
    Public _guid As String = Guid.NewGuid.ToString
    Public tlli As Licence
    ''' <summary>
    ''' Leaves settings, mixer, buffer and encoder as Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Bytes left over from the previous Encode call, always fewer than one frame; they are put in
    ''' front of the next call's input.
    ''' </summary>
    Private _notEncodedBuffer() As Byte = {}

    ''' <summary>
    ''' Builds the audio chain in a fixed order: the buffer, then the mixer reading that buffer,
    ''' then the encoder whose frame size sets _bytesPerSegment.
    ''' </summary>
    Public Sub New(settings As RemoteServerSettings, tlli As Licence)
        logger.Info("Constructor started.")
        logger.Info(JsonConvert.SerializeObject(settings))

        Me.settings = settings
        Me.tlli = tlli

        buffer = New BufferedWaveProvider(New WaveFormat(48000, 16, 2))
        mixer = New MixingSampleProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2))
        ' The session buffer becomes the mixer's first input; the Add and Remove receiver methods
        ' later clear all inputs and install their own.
        mixer.AddMixerInput(buffer.ToSampleProvider)
        logger.Info("Buffer and mixer initialized.")

        ' Create encoder with audio quality and application (voip, etc.)
        _encoder = OpusEncoder.Create(48000, 2, Opus.Application.Audio)

        ' --- bandwidth monitoring ---
        _bytesSent = 0
        ' number of samples per second divided by 1000 (for ms) * number of milliseconds requested
        ' assuming 48000hz
        _segmentFrames = 960
        ' 64000 bits per second, the same default updateEncodingRate uses.
        _encoder.Bitrate = 64000
        logger.Info("Encoder settings initialized.")

        ' establish the number of bytes in each encodable segment
        _bytesPerSegment = _encoder.FrameByteCount(_segmentFrames)
        ' A zero frame size ends construction at this point, and the completion log line is
        ' skipped.
        If _bytesPerSegment = 0 Then
            logger.Info("Encoder settings initialized.")
            Exit Sub
        End If
        logger.Info("Constructor completed.")
    End Sub

    ''' <summary>
    ''' Zeroes the carried bytes and empties the buffer before a source change. Array.Clear keeps
    ''' the array's length, so the next Encode still puts that many zero bytes in front of its
    ''' input.
    ''' </summary>
    Public Sub eraseBuffers()
        Array.Clear(_notEncodedBuffer, 0, _notEncodedBuffer.Length)
        buffer.ClearBuffer()

    End Sub
    ''' <summary>
    ''' Worked example: with 3000 bytes carried over and length 1000, the input is 4000 bytes; 4000
    ''' / 3840 floors to 1 frame, 3840 bytes are encoded and sent, and 160 bytes are kept for the
    ''' next call.
    ''' </summary>
    Private Sub Encode(length As Integer)


        Try

            Dim mixed(length - 1) As Byte
            ' Pulls length bytes of mixed 16-bit audio, which reads from every mixer input at
            ' once, not only from the source that triggered this call.
            mixer.ToWaveProvider16.Read(mixed, 0, length)

            ' prepend any bytes we have left in the buffer from last Encode()
            Dim encodingInputBuffer(length + (_notEncodedBuffer.Length - 1)) As Byte
            ' Copies the carried remainder to the start, then the new bytes after it, so samples
            ' stay in time order.
            For i As Integer = 0 To _notEncodedBuffer.Length - 1
                encodingInputBuffer(i) = _notEncodedBuffer(i)
            Next

            For i As Integer = 0 To length - 1
                encodingInputBuffer(i + _notEncodedBuffer.Length) = mixed(i)
            Next

            ' establish the number of bytes in each encodable segment
            Dim bytesPerSegment As Int32 = _bytesPerSegment
            ' Decimal division then Floor gives the number of whole frames; a partial frame never
            ' goes to the encoder.
            Dim segmentCount As Integer = Convert.ToInt32(Math.Floor(CDec(encodingInputBuffer.Length) / CDec(bytesPerSegment)))
            Dim segmentedBytes = segmentCount * bytesPerSegment
            Dim notEncodedCount = encodingInputBuffer.Length - segmentedBytes
            ' When the input divides evenly, notEncodedCount is 0, and this leaves an empty array.
            ReDim _notEncodedBuffer(notEncodedCount - 1)
            ' store the bytes that missed making the cut-off this time for the next pass
            For i As Integer = 0 To notEncodedCount - 1
                _notEncodedBuffer(i) = encodingInputBuffer(segmentedBytes + i)
            Next
            For segment As Integer = 0 To segmentCount - 1
                Dim segmentToEncode(bytesPerSegment - 1) As Byte
                For j As Integer = 0 To segmentToEncode.Length - 1
                    ' Frame number segment starts at segment × bytesPerSegment in the combined
                    ' input.
                    segmentToEncode(j) = encodingInputBuffer((segment * bytesPerSegment) + j)
                Next

                Dim bytesEncoded As Integer
                ' The encoder returns a buffer together with the count of valid bytes in
                ' bytesEncoded; only that many bytes are copied into toSend.
                Dim encoded = _encoder.Encode(segmentToEncode, segmentToEncode.Length, bytesEncoded)

                ' --- bandwidth monitoring ---
                _bytesSent += CULng(bytesEncoded)
                Dim toSend(bytesEncoded - 1) As Byte

                Array.Copy(encoded, toSend, bytesEncoded)

                ' Without a session context the frame is dropped, though its size has already been
                ' added to _bytesSent.
                If Not Context Is Nothing Then
                    Context.WebSocket.Send(toSend)
                End If

            Next
        Catch ex As Exception
        End Try


    End Sub
    Public ReadOnly Property EndPoint() As String
        Get
            ' Remote address and port of the connected client.
            Return Context.UserEndPoint.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Stops every source: each RTP input leaves its multicast group and disconnects, then all
    ''' inputs are removed and any sound card capture is stopped and released. Called on close, on
    ''' error and when the login checks fail.
    ''' </summary>
    Public Sub Dispose()
        If Not mixer Is Nothing Then
            For i As Integer = 0 To mixer.MixerInputs.Count - 1
                ' The type is recognised by its name; Option Compare Text makes this comparison
                ' case-insensitive.
                If mixer.MixerInputs(i).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(i), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(i), RTPStream).Disconnect()
                End If

            Next
            mixer.RemoveAllMixerInputs()
        End If

        If Not _wavein Is Nothing Then
            _wavein.StopRecording()
            _wavein.Dispose()
            _wavein = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Changes the bitrate for the following frames, then confirms to the client with two text
    ''' messages. The second message reports the value the encoder reads back.
    ''' </summary>
    Public Sub updateEncodingRate(Optional rate As Integer = 64000)
        _encoder.Bitrate = rate
        Context.WebSocket.Send("Encoder_Updated")
        Context.WebSocket.Send("Encoder_Rate=" & _encoder.Bitrate.ToString)
    End Sub
    ''' <summary>
    ''' Removes the existing RTP inputs and their multicast groups first, records the new source,
    ''' then AddMcastReciever rebuilds the inputs from the comma-separated list.
    ''' </summary>
    Public Sub UpdateSourceMcast(Source As String)
        GetAddress(Source)
        RemoveMcastReciever()
        currentsource = Source
        mixer.RemoveAllMixerInputs()
        AddMcastReciever(Source)

    End Sub
    Public Function IsValidIPAddress(ip As String) As Boolean
        Dim ipAddress As System.Net.IPAddress = Nothing
        ' Accepts both IPv4 and IPv6 text forms.
        Return System.Net.IPAddress.TryParse(ip, ipAddress)
    End Function
    Public Function GetAddress(source As String) As List(Of String)
        Dim validips As New List(Of String)
        Dim ips() As String = source.Split(",")
        For i As Integer = 0 To ips.Count - 1
            If IsValidIPAddress(ips(i)) Then
                validips.Add(ips(i))
            End If
        Next
        Return validips
    End Function
    ''' <summary>
    ''' Stops and releases an existing capture first, because AddSoundCardReciever only starts a
    ''' capture when _wavein is Nothing.
    ''' </summary>
    Public Sub UpdateSourceSoundCard(Source As Integer)
        If Not _wavein Is Nothing Then
            _wavein.StopRecording()
            currentsource = GetSoundCardName(Source)
            _wavein.Dispose()
            _wavein = Nothing
            AddSoundCardReciever(Source)
        Else
            AddSoundCardReciever(Source)
        End If

    End Sub
    ''' <summary>
    ''' Creates one RTPStream per valid address as a mixer input. Only the first stream's packet
    ''' event calls Encode, so with "a,b" the packets from a set the pace, and each Encode reads the
    ''' mix of both streams.
    ''' </summary>
    Public Sub AddMcastReciever(source As String)
        logger.Info("AddMcastReciever started.")
        eraseBuffers()
        RemoveSoundCardReciever()
        Dim addresses = GetAddress(source)
        logger.Info($"Received {addresses.Count} addresses for source '{source}'.")
        mixer.RemoveAllMixerInputs()

        For i As Integer = 0 To addresses.Count - 1
            If IsValidIPAddress(addresses(i)) Then
                logger.Info($"Adding mixer input for address: {addresses(i)}.")
                ' Joins the group on port 5004, bound to the interface given by settings.axiabind.
                Dim mixerstream = New RTPStream(addresses(i), settings.axiabind)
                mixer.AddMixerInput(mixerstream)
                If i = 0 Then
                    AddHandler mixerstream.DataReceived2, Sub(ByVal length As Integer)
                                                              Encode(length)
                                                          End Sub
                    logger.Info($"DataReceived2 handler added for address: {addresses(i)}.")
                End If
            Else
                logger.Warn($"Invalid IP address skipped: {addresses(i)}.")
            End If
        Next

        ' The client hears Source_Updated only if at least one stream was added.
        If mixer.MixerInputs.Count > 0 Then
            Context.WebSocket.Send("Source_Updated")
            logger.Info("Source updated notification sent to WebSocket.")
        Else
            logger.Warn("No valid mixer inputs found.")
        End If
        logger.Info("AddMcastReciever finished.")
    End Sub
    ''' <summary>
    ''' Parses an RTP packet and repacks its payload to 16-bit stereo. It then queues those bytes in
    ''' the session buffer and encodes the same number of bytes.
    ''' </summary>
    Public Sub RecieveRTPBytes(rx As MulticastReceiver, bytes() As Byte)
        Dim packet As New NF.RTPPacket(bytes)

        Dim rawpcm() As Byte = MulticastReceiver.RepackStream(packet.Data, 16, 2)
        Dim stoadd = rawpcm.Length
        buffer.AddSamples(rawpcm, 0, stoadd)
        Encode(stoadd)
    End Sub
    ''' <summary>
    ''' ind is untyped, so it may arrive as a query-string value. It is parsed as Int16 and falls
    ''' back to device 0 when parsing fails.
    ''' </summary>
    Public Sub AddSoundCardReciever(Optional ind = 0)
        logger.Info("AddSoundCardReciever started.")
        eraseBuffers()

        Try
            ind = Int16.Parse(ind)
            logger.Info($"Parsed 'ind' as: {ind}")
        Catch ex As Exception
            ind = 0
            logger.Error($"Error parsing 'ind'. Defaulted to 0. Exception: {ex.Message}")
        End Try

        ' Only one capture runs at a time; while _wavein exists, the call only logs.
        If _wavein Is Nothing Then
            _wavein = New WaveInEvent()
            _wavein.DeviceNumber = ind
            currentsource = GetSoundCardName(ind)
            ' No matching device name ends the call before recording starts. _wavein stays
            ' assigned, so a later call takes the Else branch unless UpdateSourceSoundCard clears
            ' it first.
            If currentsource = "" Then
                logger.Warn("Failed to get sound card name. Sending 'Source_Failed'.")
                Context.WebSocket.Send("Source_Failed")
                Exit Sub
            End If

            _wavein.WaveFormat = New WaveFormat(48000, 16, 2)
            RemoveMcastReciever()
            ' RemoveMcastReciever has just cleared all inputs, so this float view of the session
            ' buffer becomes the mixer's only input.
            mixer.AddMixerInput(New Wave16ToFloatProvider(buffer))

            ' Each captured block is queued and then encoded by RecieveSoundCardBytes.
            AddHandler _wavein.DataAvailable, AddressOf RecieveSoundCardBytes
            _wavein.StartRecording()
            Context.WebSocket.Send("Source_Updated")
            logger.Info("Sound card source updated and recording started.")
        Else
            logger.Warn("_wavein is not Nothing. Skipped initializing and starting recording.")
        End If

    End Sub
    ''' <summary>
    ''' Also clears all mixer inputs, so the caller must install the next source afterwards.
    ''' </summary>
    Public Sub RemoveSoundCardReciever()
        If Not _wavein Is Nothing Then
            mixer.RemoveAllMixerInputs()
            RemoveHandler _wavein.DataAvailable, AddressOf RecieveSoundCardBytes
            _wavein.StopRecording()
            _wavein.Dispose()
            _wavein = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Each RTP input leaves its multicast group and disconnects before the mixer's input list is
    ''' emptied.
    ''' </summary>
    Public Sub RemoveMcastReciever()
        If Not mixer Is Nothing Then
            For i = 0 To mixer.MixerInputs.Count - 1
                If mixer.MixerInputs(i).GetType.Name = "RTPStream" Then
                    TryCast(mixer.MixerInputs(i), RTPStream).DropMcast()
                    TryCast(mixer.MixerInputs(i), RTPStream).Disconnect()
                End If

            Next
            mixer.RemoveAllMixerInputs()
        End If

    End Sub
    Public Sub RecieveSoundCardBytes(ByVal sender As Object, ByVal args As WaveInEventArgs)
        buffer.AddSamples(args.Buffer, 0, args.BytesRecorded)
        ' Encodes as many bytes as the device recorded, so the capture block size sets the pace of
        ' sending.
        Encode(args.BytesRecorded)
    End Sub

    ''' <summary>
    ''' Returns the name of the input device that matches the fixed pattern for indx, or an empty
    ''' string when none matches. The loop starts at -1, which NAudio uses for the default mapper
    ''' device.
    ''' </summary>
    Public Function GetSoundCardName(indx As Integer) As String
        ' The index is formatted as two digits, so 3 becomes "03". Option Compare Text makes the
        ' comparison below case-insensitive.
        Dim cardname As String = "Livewire In " & indx.ToString("00") & " (AXIA IP-Driver "
        For i = -1 To NAudio.Wave.WaveIn.DeviceCount - 1
            Dim info As WaveInCapabilities = WaveIn.GetCapabilities(i)
            If info.ProductName = cardname Then
                Return info.ProductName
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Without a JSESSIONID cookie that maps to a stored, unexpired token, the session is disposed
    ''' and then closed at the end of this method. After login, the licence is checked, a source is
    ''' chosen from the query string, and the bitrate is applied.
    ''' </summary>
    Protected Overrides Sub OnOpen()
        logger.Info("OnOpen started.")

        If Not Context.CookieCollection("JSESSIONID") Is Nothing Then
            logger.Info("JSESSIONID found in cookies.")

            Dim rcc As RPCookie = getTokenBySessionID(settings.db, Context.CookieCollection("JSESSIONID").Value)
            If Not rcc Is Nothing Then
                logger.Info("Cookie found in database.")

                sessionid = rcc.SessionID
                Dim u = getUserFromSessionID(settings.db, Context.CookieCollection("JSESSIONID").Value)
                Dim cu As New CookieUser
                cu.cookie = rcc

                Dim expirydate As DateTime
                ' If parsing fails, expirydate stays at DateTime.MinValue, so the check below
                ' fails and the cookie is treated as expired.
                DateTime.TryParseExact(rcc.Expirey, "yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, expirydate)

                If expirydate > DateTime.UtcNow Then
                    cu.isExpiryDateVerified = True
                End If

                If cu.isExpiryDateVerified Then
                    cu.isLoggedIn = True
                    cuser = cu
                    user = u
                    isLoggedIn = True
                    Context.WebSocket.Send("Encoder_Rate=" & _encoder.Bitrate.ToString)
                    logger.Info("Encoder rate sent.")

                    ' The licence is checked only after login, and the client has already received
                    ' the encoder rate at this point. On failure the method returns before any
                    ' source is added.
                    If Not tlli.isValid Then
                        Context.WebSocket.Send("Licence=Not Valid")
                        logger.Info("License not valid.")
                        Dispose()
                        Exit Sub
                    End If

                    ' audiotype "4" or "soundcard" (case-insensitive) selects capture; any other
                    ' value or a missing one selects multicast with the source list.
                    If Context.QueryString("audiotype") = "4" Or Context.QueryString("audiotype") = "soundcard" Then
                        AddSoundCardReciever(Context.QueryString("source"))
                    Else
                        AddMcastReciever(Context.QueryString("source"))
                    End If

                    ' Falls back to "64000" when encoderrate is absent.
                    updateEncodingRate(If(Context.QueryString("encoderrate"), "64000"))
                    logger.Info("Exited after updating encoding rate.")
                Else
                    logger.Info("Cookie has expired.")

                    ' The cookie is marked expired in the cookies collection, so later lookups can
                    ' see its state.
                    rcc.isExpired = True
                    settings.db.GetCollection(Of RPCookie)("cookies").Update(rcc)
                    Dispose()
                End If
            Else
                Dispose()
            End If
        Else
            Dispose()
        End If
        ' A client without a live session is closed.
        If Not isLoggedIn Then Context.WebSocket.Close()
    End Sub
    ''' <summary>
    ''' The message must be a JSON object; each property is handled in order, so one message can
    ''' change both the bitrate and the source.
    ''' </summary>
    Protected Overrides Sub OnMessage(ByVal e As WebSocketSharp.MessageEventArgs)
        If Not isLoggedIn Then Exit Sub

        Dim o As JObject = JsonConvert.DeserializeObject(e.Data)
        For Each item As JProperty In CType(o, IEnumerable(Of JToken))
            Dim val = item.Value
            Dim nam = item.Name
            Select Case nam
                Case "encodingrate"
                    updateEncodingRate(val)
                Case "rtpsource"
                    ' The other kind of source is removed before the new one is installed, so both
                    ' never feed the mixer at once.
                    RemoveSoundCardReciever()
                    UpdateSourceMcast(val)
                Case "soundcardsource"
                    RemoveMcastReciever()
                    UpdateSourceSoundCard(val)
            End Select
        Next
    End Sub
    Protected Overrides Sub OnClose(ByVal e As WebSocketSharp.CloseEventArgs)
        Dispose()

    End Sub
    Protected Overrides Sub OnError(ByVal e As WebSocketSharp.ErrorEventArgs)
        Dispose()
    End Sub
End Class
''' <summary>
''' A mixer input over one multicast RTP stream. Packets are repacked into a 16-bit buffer, and Read
''' returns them as float samples.
''' </summary>
Public Class RTPStream
    Implements ISampleProvider

    Public upconvert As Wave16ToFloatProvider
    Public buff As BufferedWaveProvider
    Public rtp As New MulticastReceiver(4096)

    Public Event DataReceived2(ByVal length As Integer)

    Private ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
    Get
        Return _waveformat
    End Get
    End Property
    ''' <summary>
    ''' Must equal the mixer's float stereo 48 kHz format for AddMixerInput to accept this input.
    ''' </summary>
    Private _waveformat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)

    Public Sub New(source As String, axiabind As String)
        rtp.Connect(source, 5004, True, System.Net.IPAddress.Parse(axiabind))
        ' Dropping data on overflow means that when the mixer reads too slowly, new packets are
        ' lost instead of raising an error.
        buff = New BufferedWaveProvider(New WaveFormat(48000, 16, 2)) With {.DiscardOnBufferOverflow = True}
        upconvert = New Wave16ToFloatProvider(buff)
        AddHandler rtp.DataReceived2, AddressOf RecieveRTPBytesMixer
    End Sub
    ''' <summary>
    ''' Raises DataReceived2 with the count of repacked 16-bit bytes just queued; AddMcastReciever
    ''' uses this count as Encode's length.
    ''' </summary>
    Public Sub RecieveRTPBytesMixer(rx As MulticastReceiver, bytes() As Byte)
        Dim packet As New NF.RTPPacket(bytes)

        Dim rawpcm() As Byte = MulticastReceiver.RepackStream(packet.Data, 16, 2)
        Dim stoadd = rawpcm.Length
        buff.AddSamples(rawpcm, 0, stoadd)
        RaiseEvent DataReceived2(stoadd)
    End Sub
    Public Sub UpdateMcast(source As String)
        rtp.UpdateMcast(source)
    End Sub
    Public Sub DropMcast()
        rtp.DropMcast()
    End Sub
    Public Sub Disconnect()
        rtp.Disconnect()
    End Sub
    ''' <summary>
    ''' Leaves the multicast connection and empties the buffer; Read fails after this because buff
    ''' is Nothing.
    ''' </summary>
    Public Sub dispose()
        rtp.Disconnect()
        buff.ClearBuffer()
        buff = Nothing

    End Sub

    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        ' Converts buffered 16-bit data to float on each call; when too little data is queued,
        ' BufferedWaveProvider pads with silence, so the mixer gets the full count.
        Return buff.ToSampleProvider.Read(buffer, offset, count)
    End Function
End Class

''' <summary>
''' A raw TCP listener that performs the WebSocket upgrade and decodes a client's first frame. The
''' listening socket, the client list and the hash object are shared by every instance.
''' </summary>
Public Class websocket
    Public Port As Integer


    ''' <summary>
    ''' Shared, so every instance uses the same listening socket.
    ''' </summary>
    Private Shared serverSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
    ''' <summary>
    ''' AcceptKey appends this fixed string to the client key before hashing.
    ''' </summary>
    Private Shared guid As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
    Public Shared connectedSockets As New List(Of Socket)()
    Private Shared sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
    Private data() As Byte
    ''' <summary>
    ''' Values of the four-bit opcode in a frame's first byte.
    ''' </summary>
    Public Enum EOpcodeType As Integer
        ''' <summary>
        ''' Denotes a continuation code
        ''' </summary>
        Fragment = 0

        ''' <summary>
        ''' Denotes a text code
        ''' </summary>
        Text = 1

        ''' <summary>
        ''' Denotes a binary code
        ''' </summary>
        Binary = 2

        ' 3-7 are reserved.

        ''' <summary>
        ''' Denotes a closed connection
        ''' </summary>
        ClosedConnection = 8

        ''' <summary>
        ''' Denotes a ping
        ''' </summary>
        Ping = 9

        ''' <summary>
        ''' Denotes a pong
        ''' </summary>
        Pong = 10

        ' 11-14 are reserved.
        ' 15 is reserved.
    End Enum
    Public Sub New(port As Integer, tcpconnection As TCPConnection)
        Me.Port = port
    End Sub

    ''' <summary>
    ''' Binds to every IPv4 interface on Port with a backlog of 1; each OnAccept starts the next
    ''' accept.
    ''' </summary>
    Public Sub Start()

        serverSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, Port))

        serverSocket.Listen(1)
        serverSocket.BeginAccept(Nothing, 0, AddressOf OnAccept, Nothing)

    End Sub
    Public Sub StopServer()
        ' Goes backwards so that RemoveAt does not shift the sockets that have not been visited
        ' yet.
        For i = connectedSockets.Count - 1 To 0 Step -1
            Dim sock = connectedSockets(i)
            sock.Disconnect(False)
            sock.Dispose()
            connectedSockets.RemoveAt(i)
        Next
    End Sub
    Private Shared Sub OnDisconnect(result As IAsyncResult)

    End Sub

    ''' <summary>
    ''' Accepts one client, reads one block as the upgrade request and replies with 101. It then
    ''' reads one more block as a frame and prints it. The Finally block always starts the next
    ''' accept while the socket is still bound.
    ''' </summary>
    Private Shared Sub OnAccept(result As IAsyncResult)
        Dim buffer(1023) As Byte
        Dim clientsocket As Socket = Nothing

        Try
            Dim request = ""
            Dim readyToRecieve = False
            If Not serverSocket Is Nothing Then
                If serverSocket.IsBound Then
                    readyToRecieve = True
                End If
            End If

            If readyToRecieve Then
                clientsocket = serverSocket.EndAccept(result)
                connectedSockets.Add(clientsocket)
                Dim i As Integer = clientsocket.Receive(buffer)
                ' Only the first i characters are kept, which matches the byte count for
                ' single-byte text.
                request = Encoding.UTF8.GetString(buffer).Substring(0, i)
                Console.WriteLine(request)
                Console.WriteLine("=====================")
            End If

            If Not clientsocket Is Nothing Then
                ' Everything after the first "ey:" is taken, carriage returns are removed, the
                ' text is cut at the first line feed and trimmed. For example, "Sec-WebSocket-Key:
                ' abc==\r\n" gives "abc==". A request without such text throws here.
                Dim key As String = request.Replace("ey:", "`").Split("`")(1).Replace(vbCr, "").Split(vbLf)(0).Trim()
                Dim acceptValue As String = AcceptKey(key)
                Dim newLine = vbCr + vbLf

                ' The blank line at the end marks the end of the response headers.
                Dim response As String = "HTTP/1.1 101 Switching Protocols" + newLine + "Upgrade: websocket" + newLine + "Connection: Upgrade" + newLine + "Sec-WebSocket-Accept: " + acceptValue + newLine + newLine
                clientsocket.Send(Encoding.UTF8.GetBytes(response))

                ' The first frame is read into the same 1024-byte buffer that held the request.
                Dim bytes = clientsocket.Receive(buffer)
                Dim frame As String
                Try
                    frame = GetDecodedData(buffer, bytes)
                Catch ex As Exception
                    Console.WriteLine("Frame could not be decoded: " & ex.Message)
                    Console.WriteLine("=====================")
                    Return
                End Try
                Console.WriteLine("BrowserSent: " & frame)
                Console.WriteLine("=====================")
            End If

        Catch ex As Exception
            ' A reset or a request without the key ends this client, not the process.
            Console.WriteLine("Connection failed: " & ex.Message)
            ' The failed client is removed from the shared list and closed, so StopServer does not
            ' touch it later.
            If Not clientsocket Is Nothing Then
                connectedSockets.Remove(clientsocket)
                clientsocket.Close()
            End If
        Finally
            ' Accepting continues after success or failure as long as the listener is bound.
            If Not serverSocket Is Nothing Then
                If serverSocket.IsBound Then
                    serverSocket.BeginAccept(Nothing, 0, AddressOf OnAccept, Nothing)
                End If
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Copies length items starting at index; a range outside data makes Array.Copy throw.
    ''' </summary>
    Public Shared Function SubArray(Of T)(ByVal data() As T, ByVal index As Integer, ByVal length As Integer) As T()
        Dim result(0 To length - 1) As T
        Array.Copy(data, index, result, 0, length)
        Return result
    End Function
    ''' <summary>
    ''' Hashes key plus the fixed string with SHA-1 over ASCII bytes. The 20-byte hash becomes a
    ''' 28-character Base64 value, which is what the client expects in Sec-WebSocket-Accept.
    ''' </summary>
    Public Shared Function AcceptKey(ByRef key As String) As String
        Dim longKey As String = key + guid
        Dim hashBytes As Byte() = ComputeHash(longKey)
        Return Convert.ToBase64String(hashBytes)
    End Function

    Public Shared Function ComputeHash(ByVal str As String) As Byte()
        Return sha1.ComputeHash(System.Text.Encoding.ASCII.GetBytes(str))
    End Function
    ''' <summary>
    ''' Byte 1 holds the mask bit (128) and a 7-bit length code. Example: 0x85 (133) means masked
    ''' with 5 payload bytes; the key is at bytes 2–5, the payload at 6–10, and totalLength is 11.
    ''' </summary>
    Public Shared Function GetDecodedData(buffer() As Byte, length As Integer) As String
        If buffer Is Nothing OrElse length < 2 OrElse length > buffer.Length Then
            Throw New Exception("The buffer length is small than the data length")
        End If

        Dim b = buffer(1)
        Dim dataLength As Integer = 0
        Dim totalLength As Integer = 0
        Dim keyIndex As Integer = 0

        ' A value below 128 has the mask bit clear; only masked client frames are decoded.
        If b < 128 Then
            Throw New Exception("The frame is not masked")
        End If

        If b - 128 <= 125 Then
            dataLength = b - 128
            keyIndex = 2
            totalLength = dataLength + 6
        End If

        If b - 128 = 126 Then
            If length < 4 Then
                Throw New Exception("The buffer length is small than the data length")
            End If
            ' Code 126 means a 16-bit big-endian length in bytes 2–3. The bytes are passed in
            ' reverse so BitConverter reads them correctly on a little-endian machine.
            dataLength = BitConverter.ToUInt16(New Byte() {buffer(3), buffer(2)}, 0)
            keyIndex = 4
            totalLength = dataLength + 8
        End If

        If b - 128 = 127 Then
            If length < 10 Then
                Throw New Exception("The buffer length is small than the data length")
            End If
            ' Code 127 means a 64-bit big-endian length in bytes 2–9; lengths that are negative or
            ' larger than the received data are rejected.
            Dim longLength As Long = BitConverter.ToInt64(New Byte() {buffer(9), buffer(8), buffer(7), buffer(6), buffer(5), buffer(4), buffer(3), buffer(2)}, 0)
            If longLength < 0 OrElse longLength > length Then
                Throw New Exception("The buffer length is small than the data length")
            End If
            dataLength = CInt(longLength)
            keyIndex = 10
            totalLength = dataLength + 14
        End If

        ' Ensures the four key bytes and the whole payload lie inside the bytes actually received.
        If keyIndex + 4 > length OrElse totalLength > length Then
            Throw New Exception("The buffer length is small than the data length")
        End If

        Dim key As Byte() = New Byte() {buffer(keyIndex), buffer(keyIndex + 1), buffer(keyIndex + 2), buffer(keyIndex + 3)}

        Dim dataIndex As Integer = keyIndex + 4
        Dim count As Integer = 0
        ' Unmasks in place: payload byte n is XORed with key byte n mod 4, so the caller's buffer
        ' is changed.
        For i As Integer = dataIndex To totalLength - 1
            buffer(i) = buffer(i) Xor key(count Mod 4)
            count = count + 1
        Next

        ' The payload is decoded as ASCII, so bytes above 127 do not come back as their UTF-8
        ' characters.
        Return Encoding.ASCII.GetString(buffer, dataIndex, dataLength)
    End Function
    ''' <summary>
    ''' A websocket text frame of message in UTF-8, unmasked as a server sends it.
    ''' </summary>
    Public Shared Function TextFrame(message As String) As Byte()
        Dim payload As Byte() = Encoding.UTF8.GetBytes(message)
        ' &H81 sets the final-fragment bit and text opcode 1; no mask bit is set, because servers
        ' send unmasked frames.
        Dim frame As New List(Of Byte) From {&H81}
        ' Lengths below 126 fit in one byte. For example, a 200-byte payload is written as 126
        ' followed by 0x00 0xC8.
        If payload.Length < 126 Then
            frame.Add(CByte(payload.Length))
        ElseIf payload.Length <= UInt16.MaxValue Then
            frame.Add(126)
            frame.AddRange(BitConverter.GetBytes(CUShort(payload.Length)).Reverse())
        Else
            ' Longer payloads use code 127 followed by an 8-byte big-endian length.
            frame.Add(127)
            frame.AddRange(BitConverter.GetBytes(CLng(payload.Length)).Reverse())
        End If
        frame.AddRange(payload)
        Return frame.ToArray()
    End Function


End Class
