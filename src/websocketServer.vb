Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each instance wraps one accepted TcpClient and runs its own asynchronous read loop, while the
''' shared collections track every live client so broadcasts and bulk disconnects can reach them
''' all.
''' </summary>
Public Class websocketControl
    ''' <summary>
    ''' Keyed by the client's "IP:port" string; Hashtable.Add throws on a duplicate key, so the
    ''' constructor fails if that endpoint is already registered.
    ''' </summary>
    Public Shared AllConnectedClients As New Hashtable
    Private _client As TcpClient
    Private data As Byte()
    Public Shared AllConnectedClientList As New List(Of websocketControl)
    Public Shared Event whocon(whoConnected As String)
    Public Shared Event whodiscon(whoDisconnected As String)
    Public messageReceived, whoDisconnected, whoConnected As String
    Public whologgedin, whologgedin_dst, whologgedin_src As Boolean
    Public is_crlf As Boolean
    Public Shared wait_aSec As String = ""
    ''' <summary>
    ''' Boolean properties like these can be chosen by name in broadcastmessage's subclass argument
    ''' to restrict delivery to clients where the property is True.
    ''' </summary>
    Public Property subtoBuild As Boolean = False
    Public Property subtoExit As Boolean = False
    Public tcpconnection As TCPConnection
    Private _clientIP As String           ' client IP:port as string

    ''' <summary>
    ''' Parses the decoded frame text as JSON; GetValue returns Nothing for a missing key, so a
    ''' message without "delayunit" throws on ToString and the catch ends the call before "control"
    ''' is read.
    ''' </summary>
    Public Sub HandleWebSocketReceive(command As String)
        Try
            Dim jObject As JObject = JObject.Parse(command)

            Dim jdelayUnit = jObject.GetValue("delayunit").ToString()
            Select Case jObject.GetValue("control").ToString()
                Case "censoron"
                Case "censoroff"
                Case "coughon"
                Case "coughoff"
                Case Else
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Registers the client in both shared collections and raises whocon before the first
    ''' BeginRead, so listeners see the connection before any data arrives.
    ''' </summary>
    Public Sub New(client As TcpClient, ByRef tcpconnection As TCPConnection)
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString()
        Me.tcpconnection = tcpconnection
        AllConnectedClients.Add(_clientIP, Me)
        AllConnectedClientList.Add(Me)
        whoConnected = _clientIP
        whologgedin = False
        RaiseEvent whocon(whoConnected)
        ' The receive buffer is sized to the socket's ReceiveBufferSize; each read fills at most
        ' that many bytes and is decoded on its own.
        ReDim Me.data(0 To _client.ReceiveBufferSize - 1)
        _client.GetStream().BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub
    ''' <summary>
    ''' Callback for BeginRead: zero bytes means the peer closed the connection; otherwise the chunk
    ''' is handled as a handshake or a frame and a new read is started. Any exception skips the
    ''' re-arm, so reading stops for this client.
    ''' </summary>
    Public Sub ReceiveMessage(ar As IAsyncResult)
        Try
            If Me._client.Connected Then

                Dim bytesRead As Integer
                ' GetStream returns the same NetworkStream each time, so locking it serialises
                ' EndRead with SendMessage's writes.
                SyncLock _client.GetStream
                    bytesRead = Me._client.GetStream().EndRead(ar)
                End SyncLock
                If bytesRead < 1 Then
                    'the client has disconnected from the server
                    _client.Close()
                    AllConnectedClients.Remove(_clientIP)
                    whoDisconnected = _clientIP
                    Dim i As Integer
                    ' Exit For right after RemoveAt keeps the loop from indexing past the
                    ' shortened list.
                    For i = 0 To AllConnectedClientList.Count - 1
                        If AllConnectedClientList.Item(i)._clientIP = _clientIP Then
                            AllConnectedClientList.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    _clientIP = Nothing
                    RaiseEvent whodiscon(whoDisconnected)
                    Exit Sub
                End If

                'Get the data out of the stream
                Dim _dataReceived As String = Encoding.UTF8.GetString(data, 0, bytesRead)

                ' Any chunk containing "HTTP/1.1" is treated as the opening handshake; all other
                ' chunks go to the frame decoder.
                If _dataReceived.Contains("HTTP/1.1") Then 'this is the handshake message

                    Dim vl As String
                    ' Takes the text after the first "ey:", drops carriage returns and keeps it up
                    ' to the next line feed, trimmed; for "Sec-WebSocket-Key: abc==\r\n" this
                    ' yields "abc==", which the server must echo back in derived form as
                    ' Sec-WebSocket-Accept.
                    vl = _dataReceived.Replace("ey:", "`").Split(New Char() {"`"c})(1).Replace(ControlChars.Cr, "").Split(vbLf)(0).Trim()

                    'compute the accept key from the client's key
                    Dim swk As String = websocket.AcceptKey(vl)

                    'this is the response header for the handshake
                    Dim message As String = "HTTP/1.1 101 Switching Protocols" & vbCrLf _
            & "Upgrade: websocket" & vbCrLf _
            & "Connection: Upgrade" & vbCrLf _
            & "Sec-WebSocket-Accept: " & swk & vbCrLf & vbCrLf

                    'convert the message into bytes and send them to the browser for the handshake.
                    Dim y() As Byte = Encoding.UTF8.GetBytes(message)
                    ' The handshake reply is plain HTTP text, so it is written raw rather than
                    ' through websocket.TextFrame.
                    _client.GetStream.Write(y, 0, y.Length)
                Else
                    Dim processedData As String = websocket.GetDecodedData(data, bytesRead)
                    HandleWebSocketReceive(processedData)
                End If

                'Now start listening for another message, so the same code will handle everything.
                SyncLock _client.GetStream
                    If Me._client.Connected Then
                        Me._client.GetStream().BeginRead(Me.data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Frames the text and writes it under the stream lock only while connected; write errors are
    ''' swallowed, so a failed send is silent.
    ''' </summary>
    Public Sub SendMessage(message As String)
        Try
            SyncLock _client.GetStream
                Dim stream As NetworkStream = _client.GetStream
                Dim data As Byte() = websocket.TextFrame(message)
                If _client.Connected Then
                    stream.Write(data, 0, data.Length)
                    stream.Flush()
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Closes every tracked client, raising whodiscon for each; per-client errors are caught so one
    ''' failure doesn't stop the rest, and the list is cleared only after the loop.
    ''' </summary>
    Public Sub purgeConnected4010Client()
        Dim i As Integer
        For i = 0 To AllConnectedClientList.Count - 1
            Dim thisconnect As websocketControl = AllConnectedClientList.Item(i)
            Try
                thisconnect._client.Close()
                AllConnectedClients.Remove(thisconnect._clientIP)
                whoDisconnected = thisconnect._clientIP
                RaiseEvent whodiscon(whoDisconnected)
            Catch ex As Exception

            End Try
        Next
        AllConnectedClientList.Clear()
    End Sub
    Public Sub disconnectConnected4010Client(ip As String, port As String)
        Dim i As Integer
        For i = 0 To AllConnectedClientList.Count - 1
            Dim thisconnect As websocketControl = AllConnectedClientList.Item(i)
            ' Matches on whoConnected, which holds the same "IP:port" string used as the hashtable
            ' key.
            If thisconnect.whoConnected = ip & ":" & port Then   'was it this one?
                thisconnect._client.Close()
                AllConnectedClients.Remove(ip & ":" & port)
                AllConnectedClientList.RemoveAt(i)
                whoDisconnected = thisconnect.whoConnected
                RaiseEvent whodiscon(whoDisconnected)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' With subclass empty, or naming no property of this class, every connected client gets the
    ''' message; otherwise only clients whose named property converts to True do.
    ''' </summary>
    Public Shared Sub broadcastmessage(msg As String, Optional subclass As String = "")  'if subclass specified, only to that subclass
        Dim i As Integer
        For i = 0 To AllConnectedClientList.Count - 1
            Try
                Dim thisconnect As websocketControl = AllConnectedClientList.Item(i)
                ' A client whose named property is False receives nothing, even though it is
                ' connected.
                If subclass <> "" And thisconnect.GetType.GetProperty(subclass) IsNot Nothing Then
                    If CBool(thisconnect.GetType.GetProperty(subclass).GetValue(thisconnect)) Then
                        Dim clientstream As NetworkStream = thisconnect._client.GetStream
                        Dim data As Byte() = websocket.TextFrame(msg)
                        clientstream.Write(data, 0, data.Length)
                        clientstream.Flush()
                    End If
                Else
                    If thisconnect._client.Connected Then
                        Dim clientstream As NetworkStream = thisconnect._client.GetStream
                        Dim data As Byte() = websocket.TextFrame(msg)
                        clientstream.Write(data, 0, data.Length)
                        clientstream.Flush()
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Removes this client only from the hashtable; it stays in AllConnectedClientList.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
        AllConnectedClients.Remove(_clientIP)
    End Sub

End Class
''' <summary>
''' Owns one TcpListener on a given port; Listen blocks its calling thread accepting clients, each
''' handed to a new websocketControl sharing the server's tcpconnection.
''' </summary>
Public Class websocketServer
    Public Event RaiseFailure(port As Integer)
    Public tcpconnection As TCPConnection
    Private listener As TcpListener
    Public port As Integer
    Public Shared all_servers As New List(Of websocketServer)
    Public stop_server As Boolean = False        'true if we are to terminate our running threads

    Public Sub New(port As Integer, ByRef connection As TCPConnection)
        Me.port = port
        Me.tcpconnection = connection
        ' IPAddress.Any binds every local interface, so remote hosts can connect, not just this
        ' machine.
        listener = New TcpListener(IPAddress.Any, port)   'use this if you want to be able to listen remotely via internet or network
        all_servers.Add(Me)
    End Sub

    ''' <summary>
    ''' If Start fails, RaiseFailure fires and the accept loop then throws too, so a port conflict
    ''' can raise the event twice.
    ''' </summary>
    Public Sub Listen()
        Try
            listener.Start()
        Catch ex As Exception
            RaiseEvent RaiseFailure(port) 'this will trigger form to put out error message about port availability/conflict
        End Try

        Try
            ' The loop has no exit condition and ends only through an exception, such as the one
            ' AcceptTcpClient throws when StopListening stops the listener.
            While True
                Dim accepted As TcpClient = listener.AcceptTcpClient()
                ' A client that fails to start is closed; the others are still accepted.
                Try
                    Dim client As New websocketControl(accepted, tcpconnection)
                Catch ex As Exception
                    ' Closing the socket here releases a client whose constructor threw, for
                    ' example on a duplicate endpoint key.
                    accepted.Close()
                End Try
            End While
        Catch ex As Exception
            RaiseEvent RaiseFailure(port)
        End Try

        ' The null-conditional is needed because StopListening sets listener to Nothing while
        ' Listen may still be unwinding.
        listener?.Stop()
    End Sub
    ''' <summary>
    ''' Stopping the listener unblocks AcceptTcpClient in Listen; already-connected clients are left
    ''' open.
    ''' </summary>
    Public Sub StopListening()
        listener.Stop()
        listener.Server.Close()
        listener = Nothing
    End Sub
End Class
''' <summary>
''' Event arguments carrying a single GUID string.
''' </summary>
Public Class StartEventArgs
    Inherits EventArgs
    Property GUID As String
End Class
