' Keeps a live table of Livewire terminals and their sources, built from advertisement messages,
' and sends allocation and request messages back to nodes. Datagrams arrive on two paths: a socket
' bound to port 4001 with multicast membership, read by a low-priority background thread, and a
' UdpClient on port 4000 read through chained BeginReceive callbacks. Both paths decode a
' RUDPPacket and its CMsgPacket and dispatch on the message id and advertisement type to the same
' Process methods. Those methods, the 15-second lapse timer and the Sources property all change
' _Terminals while holding _TerminalsSync and raise change events from inside that lock. Outgoing
' messages go through SendMsg on the port 4000 client, each with its own transaction id.
Option Compare Text

Imports System.Net.Sockets.UdpClient
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Sockets


''' <summary>
''' Owns both receive sockets, the lapse timer and the terminal table, so Close or Dispose must be
''' called to stop the listener thread and the timer.
''' </summary>
Public Class LivewireAdvertismentClient
    Implements IDisposable

    ''' <summary>
    ''' Group address for callers to pass to the constructor; the class itself only uses the group
    ''' it is given.
    ''' </summary>
    Public Shared ReadOnly DefaultMulticastGroup As IPAddress = IPAddress.Parse("239.192.255.3")

    Private _MulticastUdp As UdpClient
    Private _multicastGroup As IPAddress


    ''' <summary>
    ''' Both the port 4001 socket and the port 4000 client are bound to this address, and it is also
    ''' the sender string handed to the Process methods.
    ''' </summary>
    Public _LocalIP As IPAddress
    Public _NodeUdp As UdpClient


    Public Event SourceListChanged As EventHandler
    Public Event TerminalChanged(sender As Object, e As TerminalChangeEventArgs)
    Public Event FullAdvertismentRequestReceived(sender As Object, e As StartEventArgs)
    Public Event SAChanged(sender As Object, e As LivewireSourceAllocationChangeEventArgs)
    Public advdv_version As Integer
    Public mcastSocket As Socket
    ''' <summary>
    ''' Keyed by hardware id; every change to it goes through _TerminalsSync, except
    ''' ProcessShortAdvertisment, which only reads it.
    ''' </summary>
    Public _Terminals As New SortedList(Of Integer, LivewireTerminal)
    Private _TerminalsSync As New Object
    Public bufferlength As Integer = 20000

    ''' <summary>
    ''' Sized in the constructor by ReDim to bufferlength + 1 elements (20001 with the default), and
    ''' reused for every ReceiveFrom on the listener thread.
    ''' </summary>
    Public dataBuffer As Byte()

    ''' <summary>
    ''' Transaction id stamped into each outgoing RUDPPacket; it starts at a random value and
    ''' SendMsg advances it.
    ''' </summary>
    Dim _SendMessageTid As UInt32
    ''' <summary>
    ''' Interval in milliseconds; each Elapsed event removes terminals that report Lapsed.
    ''' </summary>
    Private _Timer_CheckTerminals As New Timers.Timer(15000)
    Public stop_receive As Boolean = False
    Public ListenThread As System.Threading.Thread
    Public sourcecount As Integer = 0

    Dim send_lock As New Object

    Dim source_lock As New Object

    ''' <summary>
    ''' Addresses that are locked, loaded once in the constructor and passed to terminals and
    ''' sources so they can mark their locked state.
    ''' </summary>
    Public locklist As New Dictionary(Of IPAddress, String)


    ''' <summary>
    ''' Each socket setup sits in its own Try and failures are swallowed, so a port that cannot be
    ''' bound leaves that receive path inactive while the object still gets built.
    ''' </summary>
    Public Sub New(multicastGroup As IPAddress, LocalIP As IPAddress)
        _LocalIP = LocalIP
        _multicastGroup = multicastGroup


        ' Uses the local address's family so the socket matches the interface it is bound to.
        mcastSocket =
    New Socket(LocalIP.AddressFamily, SocketType.Dgram, ProtocolType.Udp)

        Try
            Dim localEP As New IPEndPoint(LocalIP, 4001)
            ' ReuseAddress only takes effect when it is set before Bind, and lets other processes
            ' on this host bind port 4001 as well.
            mcastSocket.SetSocketOption(SocketOptionLevel.Socket,
                            SocketOptionName.ReuseAddress, True)
            mcastSocket.Bind(localEP)

            Dim multicastOption As New Sockets.MulticastOption(multicastGroup, LocalIP)

            mcastSocket.SetSocketOption(SocketOptionLevel.IP,
              SocketOptionName.AddMembership,
              multicastOption)

            advdv_version = 1
        Catch ex As Exception

        End Try

        ' ReDim takes the upper bound, so the buffer gets bufferlength + 1 bytes.
        ReDim dataBuffer(Me.bufferlength)

        Try


            ' A background thread does not keep the process alive, and the lowest priority keeps
            ' the blocking receive loop from competing with other work.
            ListenThread = New Threading.Thread(AddressOf BeginListen)
            ListenThread.Priority = Threading.ThreadPriority.Lowest
            ListenThread.IsBackground = True
            ' Without port 4001 there is nothing to listen on.
            If mcastSocket.IsBound Then ListenThread.Start()

        Catch ex As Exception

        End Try



        Try
            Dim nodebindingEP As New IPEndPoint(LocalIP, 4000)
            _NodeUdp = New UdpClient()

            ' Set before Bind for the same reason as on port 4001, so port 4000 can be shared.
            _NodeUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            _NodeUdp.Client.Bind(nodebindingEP)
            ' Starts the receive chain; each callback re-arms the next receive in its Finally
            ' block.
            _NodeUdp.BeginReceive(AddressOf ReceiveMulticastCallback, _NodeUdp)

        Catch ex As Exception

        End Try


        ' The decoded configuration is a JSON object whose keys are parsed as IP addresses and
        ' whose values are kept as strings; a null result leaves the lock list empty.
        Dim obj As JObject = JsonConvert.DeserializeObject(PasswordHash.DecodeConfig)
        If Not obj Is Nothing Then
            For Each el In obj
                locklist.Add(IPAddress.Parse(el.Key), el.Value)
            Next
        End If

        AddHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
        _Timer_CheckTerminals.Start()

        Dim Rand As New Random
        ' Random.Next(1, Int32.MaxValue) returns 1 to Int32.MaxValue - 1, so the starting id is
        ' never zero.
        _SendMessageTid = Convert.ToUInt32(Rand.Next(1, Int32.MaxValue))

    End Sub

    ''' <summary>
    ''' Lets outside code raise FullAdvertismentRequestReceived and choose the sender it reports.
    ''' </summary>
    Sub Raisefullad(client As LivewireAdvertismentClient)
        RaiseEvent FullAdvertismentRequestReceived(client, New StartEventArgs())
    End Sub

    ''' <summary>
    ''' EndReceive must be paired with the BeginReceive that armed this callback; the UdpClient
    ''' arrives through AsyncState so the same instance is re-armed.
    ''' </summary>
    Private Sub ReceiveMulticastCallback(ByVal ar As IAsyncResult)
        Try
            Dim u As UdpClient = DirectCast(ar.AsyncState, UdpClient)
            ' UdpClient closed?

            If u.Client Is Nothing Then Exit Sub
            ' Pick up message
            Dim ep As IPEndPoint = Nothing

            Try
                Try
                    ' A local buffer of exactly the received length, so it does not touch the
                    ' shared field used by the listener thread.
                    Dim dataBuffer As Byte() = u.EndReceive(ar, ep)
                    Dim udp_packet As New RUDPPacket(dataBuffer)
                    Try
                        Dim cmsg As CMsgPacket = CMsgPacket.GetCMsg(udp_packet.Data)
                        ' With Option Compare Text these Select Case string tests ignore case, so
                        ' an id of "nest" also matches.
                        Select Case cmsg.Id
                            Case "NEST"
                                Dim t As Object = Nothing
                                If (cmsg.Values.TryGetValue("bADVT", t)) Then
                                    ' Type 1 carries the full terminal and source list, type 2
                                    ' only identifies the terminal, and types 3 and 4 carry
                                    ' allocation state; any other value is ignored.
                                    Select Case Convert.ToInt16(t)
                                        Case 1
                                            ProcessFullAdvertisment(cmsg, _LocalIP.ToString)

                                        Case 2
                                            ProcessShortAdvertisment(cmsg, _LocalIP.ToString)

                                        Case 3, 4
                                            ProcessSACAdvertisment(cmsg)

                                    End Select
                                End If

                            Case "READ"
                                Dim t As Object = Nothing
                                If (cmsg.Values.TryGetValue("bADVD", t)) Then

                                    ' Only value 1 is handled; a READ without bADVD or with
                                    ' another value is dropped.
                                    Select Case Convert.ToInt16(t)
                                        Case 1
                                            RaiseEvent FullAdvertismentRequestReceived(Me, New StartEventArgs())
                                    End Select

                                End If
                        End Select
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try
            Finally
                ' Receiving is re-armed in Finally, so one bad packet or failed receive does not stop
                ' the port 4000 listener. After Close, BeginReceive throws ObjectDisposedException,
                ' which ends the loop.
                u.BeginReceive(AddressOf ReceiveMulticastCallback, u)
            End Try
        Catch ex As ObjectDisposedException

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Blocks in ReceiveFrom until a datagram arrives; Close sets stop_receive and closes the
    ''' socket, which unblocks the call so the loop can see the flag and end.
    ''' </summary>
    Private Sub BeginListen()
        Dim localEP As New IPEndPoint(_LocalIP, 0)
        Dim tempRemoteEp As EndPoint = localEP

        While Not stop_receive
            Try
                ' ReceiveFrom overwrites tempRemoteEp with the sender's endpoint, which is then
                ' read back through localEP.
                Dim requestSize As Integer =
            mcastSocket.ReceiveFrom(dataBuffer, tempRemoteEp)
                localEP = tempRemoteEp
                Process_mcast_message(dataBuffer, requestSize, localEP.Address.ToString)
            Catch e As SocketException
                Console.WriteLine("Multicast ReceiveFrom() failed: " & e.Message)
            End Try
        End While
        mcastSocket.Close()
    End Sub

    ''' <summary>
    ''' Works on the whole shared buffer, not just count bytes; the dispatch matches
    ''' ReceiveMulticastCallback, and any parse or handler exception drops the datagram.
    ''' </summary>
    Private Sub Process_mcast_message(bteReceiveData As Byte(), count As Integer, sender As String)

        Try
            Try

                Dim udp_msg As New RUDPPacket(bteReceiveData)
                Try
                    Dim cmsg As CMsgPacket = CMsgPacket.GetCMsg(udp_msg.Data)
                    Select Case cmsg.Id
                        Case "NEST"
                            Dim t As Object = Nothing
                            If (cmsg.Values.TryGetValue("bADVT", t)) Then
                                Select Case Convert.ToInt16(t)
                                    Case 1
                                        ProcessFullAdvertisment(cmsg, _LocalIP.ToString)

                                    Case 2
                                        ProcessShortAdvertisment(cmsg, _LocalIP.ToString)

                                    Case 3, 4
                                        ProcessSACAdvertisment(cmsg)

                                End Select
                            End If

                        Case "READ"
                            Dim t As Object = Nothing
                            If (cmsg.Values.TryGetValue("bADVD", t)) Then

                                Select Case Convert.ToInt16(t)
                                    Case 1
                                        RaiseEvent FullAdvertismentRequestReceived(Me, New StartEventArgs())
                                End Select

                            End If
                    End Select
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try

        Catch ex As ObjectDisposedException

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' With a hardware id, asks each matching terminal for a full advertisement at its stored
    ''' address and listen port.
    ''' </summary>
    Public Sub SendClientUpdate(Optional term As String = "")

        Dim sourcecount As Integer = 0

        SyncLock _TerminalsSync

            ' Totals the source count of all terminals into a local variable, which hides the
            ' public sourcecount field.
            For Each pair As KeyValuePair(Of Integer, LivewireTerminal) In _Terminals
                sourcecount = pair.Value.Sources.Count + sourcecount
            Next


            If term = "" Then

                For Each pair As KeyValuePair(Of Integer, LivewireTerminal) In _Terminals

                    For Each s As KeyValuePair(Of System.Net.IPAddress, LivewireSource) In pair.Value.Sources

                    Next

                Next

            Else

                ' HardwareId is an Integer compared with a String here, so VB converts between
                ' them before comparing.
                For Each pair As KeyValuePair(Of Integer, LivewireTerminal) In _Terminals
                    If pair.Value.HardwareId = term Then
                        RequestFullAdvertisment(New IPEndPoint(pair.Value.IpAddress, pair.Value.ListenPort))

                    End If

                Next


            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' A full advertisement can arrive spread across several datagrams; source entries are cached
    ''' per terminal by source address and applied only once the number of entries seen equals the
    ''' announced wNUMS.
    ''' </summary>
    Public Sub ProcessFullAdvertisment(cMsg As CMsgPacket, sender As String)

        Dim terminalChanged As Boolean = False

        Dim nterminal As CMsgPacket = cMsg.Values.Item("mTERM")
        Dim dadvv As Integer = Convert.ToInt32(nterminal.Values.Item("dADVV"))    'advertisement version
        Dim hardwareId As Integer = Convert.ToInt32(nterminal.Values.Item("wHWID"))   'hardware id
        Dim numberOfSources As Short = Convert.ToInt16(nterminal.Values.Item("wNUMS"))   'number of sources
        Dim IP_address As IPAddress = Common.GetIp(Convert.ToInt32(nterminal.Values.Item("dINIP")))
        Dim wudpc As Short = Convert.ToInt16(nterminal.Values.Item("wUDPC"))   'udp port
        Dim terminalName As String = Common.GetString(nterminal.Values.Item("bvATRN"))
        Dim terminal As LivewireTerminal = Nothing
        SyncLock _TerminalsSync
            Try

                If _Terminals.TryGetValue(hardwareId, terminal) Then
                    terminal.UpdateLastContact()

                Else
                    terminal = New LivewireTerminal(hardwareId, 0, IP_address, wudpc, terminalName, numberOfSources, locklist)
                    _Terminals.Add(hardwareId, terminal)
                End If

                ' A partial cache is thrown away when no new source has been added to it for over
                ' 10 seconds, so an incomplete set does not merge with a later round.
                If terminal.CachedSourceMessages.Count > 0 AndAlso (DateTime.UtcNow - terminal.CachedSourceMessagesChanged > TimeSpan.FromSeconds(10)) Then
                    terminal.CachedSourceMessages.Clear()
                    terminal.ProcessCount = 0
                End If

                ' Find all sources
                For Each kvPair As KeyValuePair(Of String, Object) In cMsg.Values
                    ' Keys starting with "mS" are per-source sub-messages; other keys are skipped.
                    If kvPair.Key.StartsWith("mS") Then
                        Dim sourceMsg As CMsgPacket = DirectCast(kvPair.Value, CMsgPacket)
                        Dim primarySourceId As Integer = Convert.ToInt32(sourceMsg.Values("dPSID"))
                        Dim sourceAddress As IPAddress = Common.GetIp(Convert.ToInt32(sourceMsg.Values("dFSID")))
                        ' Counts every source entry, including duplicates of an address already
                        ' cached. Example: wNUMS = 10 sent as 6 entries, then 4: the first
                        ' datagram leaves the count at 6 and exits, the second brings it to 10 and
                        ' applies.
                        terminal.ProcessCount += 1

                        If Not terminal.CachedSourceMessages.ContainsKey(sourceAddress) Then
                            terminal.CachedSourceMessages.Add(sourceAddress, sourceMsg)
                            terminal.CachedSourceMessagesChanged = DateTime.UtcNow
                        End If

                    End If
                Next

                ' Exiting inside SyncLock still releases the lock; the cache and count stay for
                ' the next datagram.
                If terminal.ProcessCount <> numberOfSources Then
                    Exit Sub
                End If

                ' Terminal-level fields are refreshed only once the source set is complete.
                terminal.Update(dadvv, IP_address, wudpc, terminalName, numberOfSources)
                ' Iterates over a copy of the keys so that entries can be removed from Sources
                ' during the loop.
                terminal.Sources.Keys.ToList.ForEach(Sub(addr)
                                                         If Not terminal.CachedSourceMessages.ContainsKey(addr) Then
                                                             terminal.Sources.Remove(addr)
                                                             terminalChanged = True
                                                         End If
                                                     End Sub)


                ' Sources are keyed by the dFSID address, the same key used for the cache.
                For Each sourceMsgPair As KeyValuePair(Of System.Net.IPAddress, CMsgPacket) In terminal.CachedSourceMessages
                    Dim sourceMsg As CMsgPacket = sourceMsgPair.Value
                    Dim sourceName As String = Common.GetString(sourceMsg.Values("bvPSNM"))
                    Dim fast As Byte = Convert.ToByte(sourceMsg.Values("bFAST"))
                    Dim source_multicast_addr As IPAddress = Common.GetIp(CInt(sourceMsg.Values("dFSID")))
                    Dim backfeedAddress As IPAddress = Common.GetIp(CInt(sourceMsg.Values("dBSID")))

                    Dim source As LivewireSource = Nothing

                    ' An existing source is rewritten only when HasChanged reports a difference
                    ' for this advertisement version, and then its locked state is checked again.
                    If terminal.Sources.TryGetValue(source_multicast_addr, source) Then
                        If source.HasChanged(dadvv) Then
                            source.Update(dadvv, sourceName, fast, source_multicast_addr, backfeedAddress, checkLockStatus(source_multicast_addr, locklist))
                            terminalChanged = True
                        End If
                    Else
                        terminal.CreateSource(sourceName, fast, source_multicast_addr, backfeedAddress, locklist)

                        terminalChanged = True
                    End If

                Next

                ' Resets the cache so the next advertisement round starts from an empty set.
                terminal.CachedSourceMessages.Clear()
                terminal.ProcessCount = 0

                ' Events fire only if a source was added, removed or updated, and they run while
                ' _TerminalsSync is still held.
                If terminalChanged Then
                    RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = terminal})
                    OnSourceListChanged()
                End If

            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the address is a key in the lock list; the string stored for it is not looked at.
    ''' </summary>
    Shared Function checkLockStatus(ip As IPAddress, ByRef locklist As Dictionary(Of System.Net.IPAddress, String)) As Boolean
        If locklist.ContainsKey(ip) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A known terminal only gets its last-contact time refreshed; an unknown one is asked directly
    ''' for a full advertisement, which then creates it through ProcessFullAdvertisment.
    ''' </summary>
    Public Sub ProcessShortAdvertisment(cMsg As CMsgPacket, sender As String)
        Dim wterm As CMsgPacket = cMsg.Values("mTERM")
        Dim terminal As LivewireTerminal = Nothing
        Dim hardwareId As Integer = Convert.ToInt32(wterm.Values("wHWID"))

        If _Terminals.TryGetValue(hardwareId, terminal) Then
            terminal.UpdateLastContact()
            Return
        End If

        Dim IP_address As IPAddress = Common.GetIp(Convert.ToInt32(wterm.Values("dINIP")))
        Dim wudpc As UInt16 = Convert.ToUInt16(wterm.Values("wUDPC"))
        RequestFullAdvertisment(New IPEndPoint(IP_address, wudpc))
    End Sub

    ''' <summary>
    ''' Updates allocation state for sources of a terminal already in the table; advertisements for
    ''' unknown terminals or unknown sources are ignored.
    ''' </summary>
    Public Sub ProcessSACAdvertisment(cMsg As CMsgPacket)

        Dim wterm As CMsgPacket = cMsg.Values("mTERM")
        Dim terminal As LivewireTerminal = Nothing
        Dim hardwareId As Integer = Convert.ToInt32(wterm.Values("wHWID"))

        SyncLock _TerminalsSync
            If _Terminals.TryGetValue(hardwareId, terminal) Then
                ' We should update all sources under this terminal
                For Each entry As KeyValuePair(Of String, Object) In cMsg.Values
                    If entry.Key.StartsWith("mS") Then
                        Dim sourceMsg As CMsgPacket = entry.Value
                        Dim source As LivewireSource = Nothing
                        ' Looks the source up by an address derived from dPSID through
                        ' Common.ToLivewireAddress, not from dFSID as in ProcessFullAdvertisment.
                        Dim sourceAddress As IPAddress = Common.ToLivewireAddress(Convert.ToInt32(sourceMsg.Values("dPSID")))
                        If terminal.Sources.TryGetValue(sourceAddress, source) Then
                            Dim busy As Int64 = Convert.ToInt64(sourceMsg.Values("qBUSY"))
                            ' Fires on the first allocation message for a source or when the busy
                            ' value changes, so repeats of the same state raise no event.
                            If (Not source.AllocationRcvd) OrElse (source.Busy <> busy) Then
                                source.Busy = busy
                                Dim bfa As IPEndPoint = source.BusyFaderAddress
                                If bfa IsNot Nothing Then
                                    ' Turns the busy address into a terminal name through
                                    ' ResolveTerminalName, falling back to the address text.
                                    source.AllocatedTerminal = ResolveTerminalName(bfa.Address)
                                Else
                                    source.AllocatedTerminal = Nothing
                                End If

                                RaiseEvent SAChanged(Me, New LivewireSourceAllocationChangeEventArgs() With {.Source = source})

                            End If
                        End If


                    End If
                Next

            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Sent to the endpoint given, normally the address and UDP port taken from the terminal's
    ''' advertisement.
    ''' </summary>
    Private Sub RequestFullAdvertisment(ep As IPEndPoint)
        Dim cmsg As New CMsgPacket("READ")
        cmsg.Values.Add("ADVD", Convert.ToByte(1))  'request full advertisement
        cmsg.Values.Add("PVER", Convert.ToUInt16(3))    'Protocol version

        SendMsg(cmsg, ep)

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Closes the port 4000 client and the multicast socket, which ends the listen thread, and
    ''' stops the lapse timer.
    ''' </summary>
    Sub Close()
        stop_receive = True
        mcastSocket.Close()
        _Timer_CheckTerminals.Stop()


        If _MulticastUdp IsNot Nothing Then
            _MulticastUdp.DropMulticastGroup(Me._multicastGroup)
            _MulticastUdp.Close()
            _MulticastUdp = Nothing
        End If

        If _NodeUdp IsNot Nothing Then
            _NodeUdp.Close()
            _NodeUdp = Nothing
        End If
        RemoveHandler _Timer_CheckTerminals.Elapsed, AddressOf _Timer_CheckTerminals_Elapsed
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Close runs only on the first explicit Dispose; later calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                Me.Close()
            End If


        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Runs on a thread-pool thread; it takes the same lock as the receive paths, so removals
    ''' cannot interleave with a full advertisement being applied.
    ''' </summary>
    Private Sub _Timer_CheckTerminals_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)

        Try
            SyncLock _TerminalsSync
                ' Iterates over a copy of the values because RemoveTerminal removes entries from
                ' _Terminals.
                _Terminals.Values.ToList.ForEach(Function(p)
                                                     If p.Lapsed Then
                                                         RemoveTerminal(p)
                                                     End If
                                                 End Function)
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The caller must hold _TerminalsSync; the event reports the removed terminal with Removed
    ''' set.
    ''' </summary>
    Private Sub RemoveTerminal(terminal As LivewireTerminal)
        _Terminals.Remove(terminal.HardwareId)

        RaiseEvent TerminalChanged(Me, New TerminalChangeEventArgs() With {.Terminal = terminal, .Removed = True})
        OnSourceListChanged()
    End Sub

    Public Function ResolveTerminalName(busyAddress As IPAddress) As String
        If busyAddress Is Nothing Then
            Return Nothing
        End If

        ' Reverse the bytes in the busy address, we want to compare as a word in lower endianness
        Dim addressbytes As Byte() = busyAddress.GetAddressBytes()
        Array.Reverse(addressbytes)
        ' BitConverter uses the host's byte order, so this yields octet3 * 256 + octet4 only on
        ' little-endian hosts.
        Dim busyWord As UInt16 = BitConverter.ToUInt16(addressbytes, 0)

        ' Reads _Terminals without taking _TerminalsSync itself; the SAC path calls it while
        ' already holding the lock.
        Dim terminal As LivewireTerminal = _Terminals.Values.FirstOrDefault(Function(t) t.HardwareId = busyWord)
        If terminal Is Nothing Then
            Return busyAddress.ToString
        Else
            Return terminal.TerminalName
        End If
    End Function


    ''' <summary>
    ''' Each entry begins with a line break, so the text starts with an empty line and an empty
    ''' table gives an empty string.
    ''' </summary>
    ReadOnly Property SourceList As String

        Get
            Dim sb As New Text.StringBuilder()
            Sources.ToList.ForEach(Sub(s)
                                       sb.AppendLine()
                                       sb.AppendFormat("{0} - {1}@{2} - Address: {3} - Allocated: {4}", s.PrimarySourceId, s.SourceName, s.Terminal.TerminalName, s.sourceaddress, s.AllocationText)
                                   End Sub)
            Return sb.ToString
        End Get

    End Property

    Private Sub OnSourceListChanged()
        RaiseEvent SourceListChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns a new list built under the lock, and removes lapsed terminals on the way, so reading
    ''' this property can raise TerminalChanged and SourceListChanged.
    ''' </summary>
    Public ReadOnly Property Sources As List(Of LivewireSource)
        Get
            Dim ss As New List(Of LivewireSource)
            SyncLock _TerminalsSync
                Me._Terminals.Values.ToList.ForEach(Sub(t)
                                                        If t.Lapsed Then
                                                            RemoveTerminal(t)
                                                        Else
                                                            t.Sources.Values.ToList.ForEach(Sub(s)
                                                                                                ss.Add(s)
                                                                                            End Sub)
                                                        End If
                                                    End Sub)
            End SyncLock

            Return ss
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared table itself, not a copy, so callers read it without _TerminalsSync.
    ''' </summary>
    Public ReadOnly Property Terminals As SortedList(Of Integer, LivewireTerminal)
        Get
            Return Me._Terminals
        End Get
    End Property

    ''' <summary>
    ''' Wraps the message in a RUDPPacket with the next transaction id and sends it from the port
    ''' 4000 client.
    ''' </summary>
    Private Sub SendMsg(msg As CMsgPacket, dest As IPEndPoint)

        ' Wraps from the maximum back to 1, skipping zero, so adding one never overflows.
        If _SendMessageTid = UInt32.MaxValue Then
            _SendMessageTid = 1
        Else
            _SendMessageTid += 1UI
        End If

        Dim msgb As Byte() = msg.ToBytes()

        Dim p As New RUDPPacket(3, 0, 2, 7, _SendMessageTid, 0, 0, 0, msgb)
        Dim msgPacket As Byte() = p.ToBytes()

        ' After Close the client is Nothing and the message is not sent.
        If _NodeUdp IsNot Nothing Then
            _NodeUdp.Send(msgPacket, msgPacket.Length, dest)

        End If

    End Sub


    Public Sub SendSourceAllocated(psid As Integer, nodeAddress As IPAddress, allocatedAddress As IPEndPoint)
        Dim cmsg As New CMsgPacket("NEST")
        Dim mts As New CMsgPacket("WRIN")
        Dim ipb = allocatedAddress.Address.GetAddressBytes
        Dim portb = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        ' Octets are swapped in pairs and the port goes in its host byte order from GetBytes,
        ' followed by the fixed bytes 2 and 0.
        Dim busyval As Long = BitConverter.ToInt64(New Byte() {ipb(1), ipb(0), portb(0), portb(1), ipb(3), ipb(2), 2, 0}, 0)
        mts.Values.Add("PSID", psid)
        mts.Values.Add("BUSY", busyval)
        cmsg.Values.Add("S001", mts)

        SendMsg(cmsg, New IPEndPoint(nodeAddress, 4000))

    End Sub

    ''' <summary>
    ''' Clears the source's BUSY to zero and sends the address encoding used in SendSourceAllocated
    ''' under a separate tag.
    ''' </summary>
    Public Sub SendSourceReleased(psid As Integer, nodeAddress As IPAddress, allocatedAddress As IPEndPoint)
        Dim cmsg As New CMsgPacket("NEST")
        Dim mts As New CMsgPacket("WRIN")

        Dim ipbb = allocatedAddress.Address.GetAddressBytes
        Dim portbb = BitConverter.GetBytes(Convert.ToUInt16(allocatedAddress.Port))
        ' Eight zero bytes, so clearbuffer is 0.
        Dim clearbuffer As Long = BitConverter.ToInt64(New Byte(7) {}, 0)

        Dim setbuffer As Long = BitConverter.ToInt64(New Byte() {ipbb(1), ipbb(0), portbb(0), portbb(1), ipbb(3), ipbb(2), 2, 0}, 0)

        mts.Values.Add("PSID", psid)
        mts.Values.Add("BUSY", clearbuffer)
        cmsg.Values.Add("S001", mts)
        cmsg.Values.Add(CMsgPacket.SPECIALTAG2, setbuffer)
        SendMsg(cmsg, New IPEndPoint(nodeAddress, 4000))

    End Sub

    ''' <summary>
    ''' Field values for one source; the constructor fixes fasm, bast, basm and stpl and takes the
    ''' rest from its arguments.
    ''' </summary>
    Structure Source
        Dim primarySourceId As Integer
        Dim shareable As Byte
        Dim sourceAddress As IPAddress
        Dim fast As Byte
        Dim fasm As Byte
        Dim backfeedAddress As IPAddress
        Dim bast As Byte
        Dim basm As Byte
        Dim lwProtocolId As Integer
        Dim stpl As Byte
        Dim sourceName As String

        Sub New(primarySourceId As Integer, shareable As Byte, sourceAddress As IPAddress, fast As Byte, backfeedAddress As IPAddress, lwProtocolId As Integer, sourceName As String)
            Me.primarySourceId = primarySourceId
            Me.shareable = shareable
            Me.sourceAddress = sourceAddress
            Me.fast = fast
            Me.fasm = &H2
            Me.backfeedAddress = backfeedAddress
            Me.bast = &H1
            Me.basm = &H0
            Me.lwProtocolId = lwProtocolId
            Me.stpl = &H0
            Me.sourceName = sourceName

        End Sub
    End Structure

End Class
