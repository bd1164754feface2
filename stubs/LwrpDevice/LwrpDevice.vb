' Stand-in for a Livewire device's LWRP port, hardware this machine lacks. It listens on
' 127.0.0.1 port 93 (or the port given as the first argument) and answers the commands
' LivewireWebService sends from a small state of its own; a command that sets values changes that
' state and is answered with the new line.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module LwrpDevice
    Private ReadOnly State As New Dictionary(Of String, String) From {
        {"SRC 1", "PSNM:""Studio A"" RTPE:1 RTPA:""239.192.0.1"" INGN:0 NCHN:2 RTPP:240 TXTO:0"},
        {"SRC 2", "PSNM:""Studio 2"" RTPE:1 RTPA:""239.192.0.2"" INGN:0 NCHN:2 RTPP:240 TXTO:0"},
        {"DST 1", "NAME:""Out 1"" ADDR:""239.192.0.1<Studio A>"" NCHN:2 OUGN:0"},
        {"DST 2", "NAME:""Out 2"" ADDR:""239.192.0.2"" NCHN:2 OUGN:0"},
        {"GPI 1", "hhhhh"}, {"GPI 2", "hhhhh"},
        {"GPO 1", "hhhhh"}, {"GPO 2", "hhhhh"},
        {"CFG GPO 1", "SRCA:""239.192.0.1"" FUNC:""ON-AIR"""}, {"CFG GPO 2", "SRCA:"""" FUNC:"""""},
        {"SET", "IPCLK_ADDR:""127.0.0.1"" ADIP:""127.0.0.1"" NIC_IPADDR:""127.0.0.1"" NIC_NAME:""lo"" PTP_DOM:0 RTP_IP_TOS:0 LWCLK_MODE:0"}
    }

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 93))
        listener.Start()
        Console.WriteLine("LWRP device stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream())
            Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            Try
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    line = line.Trim()
                    If line <> "" Then
                        SyncLock State
                            For Each reply In Answer(line)
                                writer.WriteLine(reply)
                            Next
                        End SyncLock
                    End If
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function Lines(prefix As String) As IEnumerable(Of String)
        Return State.Where(Function(p) p.Key.StartsWith(prefix & " ")).Select(Function(p) p.Key & " " & p.Value).ToList()
    End Function

    ''' <summary>
    ''' Merges KEY:value pairs into the values kept under key and returns the new line.
    ''' </summary>
    Private Function Apply(key As String, values As String) As String
        Dim pairs = Regex.Matches(State(key) & " " & values, "(\S+?):(""[^""]*""|\S+)").Cast(Of Match)()
        Dim merged As New Dictionary(Of String, String)
        For Each m In pairs
            merged(m.Groups(1).Value) = m.Groups(2).Value
        Next
        State(key) = String.Join(" ", merged.Select(Function(p) p.Key & ":" & p.Value))
        Return key & " " & State(key)
    End Function

    Private Function Answer(line As String) As IEnumerable(Of String)
        Dim m = Regex.Match(line, "^(LOGIN|VER|SRC|DST|ADD GPI|ADD GPO|CFG GPO|MTR|SET|GPI|GPO|LVL ICH|LVL OCH)\b\s*(\d+)?\s*(.*)$")
        If Not m.Success Then Return {"ERROR 1000 bad command"}
        Dim command = m.Groups(1).Value, id = m.Groups(2).Value, rest = m.Groups(3).Value
        Dim key = command & " " & id
        Select Case command
            Case "LOGIN"
                Return {}
            Case "VER"
                Return {String.Format("VER LWRP:1.4 DEVN:""Stand-in"" SYSV:1.0 NSRC:{0}/0 NDST:{1} NGPI:{2} NGPO:{3}", Lines("SRC").Count, Lines("DST").Count, Lines("GPI").Count, Lines("GPO").Count)}
            Case "ADD GPI"
                Return Lines("GPI")
            Case "ADD GPO"
                Return Lines("GPO")
            Case "MTR"
                ' Every meter line carries the same fixed levels, one input line per source and
                ' one output line per destination, whereas a real device reports the levels it
                ' measures.
                Return Lines("SRC").Select(Function(l, i) "MTR ICH " & (i + 1) & " RMS:-300:-310 PEEK:-200:-210").Concat(
                       Lines("DST").Select(Function(l, i) "MTR OCH " & (i + 1) & " RMS:-300:-310 PEEK:-200:-210"))
            Case "LVL ICH", "LVL OCH"
                ' Both channels of any input or output are always answered as LOW, whatever level
                ' was asked for, whereas a real device reports the level it finds.
                Return {key & ".L LOW", key & ".R LOW"}
            Case "SET"
                Return {If(rest = "", "SET " & State("SET"), Apply("SET", rest))}
            Case "GPI", "GPO"
                If Not State.ContainsKey(key) Then Return {"ERROR 1000 bad command"}
                If rest <> "" Then
                    Dim pins = State(key).ToCharArray()
                    For i As Integer = 0 To Math.Min(4, rest.Length - 1)
                        If Char.ToLower(rest(i)) <> "x"c Then pins(i) = rest(i)
                    Next
                    State(key) = New String(pins)
                End If
                Return {key & " " & State(key)}
            Case Else ' SRC, DST, CFG GPO
                If id = "" Then Return Lines(command)
                If Not State.ContainsKey(key) Then Return {"ERROR 1000 bad command"}
                Return {If(rest = "", key & " " & State(key), Apply(key, rest))}
        End Select
    End Function
End Module
