Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class AdvertisementTests
    ''' <summary>
    ''' A full advertisement of terminal hardwareId, two sources in all, holding the given ones.
    ''' </summary>
    Friend Shared Function FullAdvertisement(hardwareId As Integer, ParamArray sources As Integer()) As CMsgPacket
        ' wNUMS is always 2, so a call with a single source gives a round that announces two
        ' sources but holds one, as the second test needs.
        Dim terminal As New CMsgPacket("TERM", New Object(,) {{"dADVV", 1}, {"wHWID", hardwareId}, {"wNUMS", 2}, {"dINIP", Common.EncodeIp(IPAddress.Loopback)}, {"wUDPC", 4000}, {"bvATRN", Encoding.ASCII.GetBytes("Node A")}})
        Dim advert As New CMsgPacket("NEST", New Object(,) {{"bADVT", 1}, {"mTERM", terminal}})
        For Each n In sources
            ' Each source goes under key S00n with multicast address 239.192.0.n, so n = 2 gives
            ' S002 and 239.192.0.2.
            advert.Values.Add("S00" & n, New CMsgPacket("SRC" & n, New Object(,) {{"dPSID", n}, {"dFSID", Common.EncodeIp(IPAddress.Parse("239.192.0." & n))}, {"dBSID", 0}, {"bvPSNM", Encoding.ASCII.GetBytes("Mic " & n)}, {"bFAST", 1}}))
        Next
        Return advert
    End Function

    <Fact>
    Public Sub ClientOfAnotherGroupListsItsTerminalsReleasesAHighPortAndStops()
        Dim client As New LivewireAdvertismentClient(IPAddress.Parse("239.192.255.4"), IPAddress.Any)
        Try
            ' The datagram goes to port 4001 of the group the client was built with, so the
            ' terminal can appear only if the client receives on that group and port.
            Dim packet = New RUDPPacket(3, 0, 2, 7, 1, 0, 0, 0, FullAdvertisement(88, 1, 2).ToBytes()).ToBytes()
            Using sender As New UdpClient()
                sender.Send(packet, packet.Length, "239.192.255.4", 4001)
            End Using
            Assert.True(ServiceTests.WaitFor(Function() client.Terminals.Count = 1))

            ' The release of a source allocated on a port above 32767 reaches the node's port 4000.
            Using node As New UdpClient()
                node.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                node.Client.Bind(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 4000))
                ' After 5 seconds without a datagram, Receive throws and fails the test instead of
                ' blocking forever.
                node.Client.ReceiveTimeout = 5000
                client.SendSourceReleased(1, IPAddress.Parse("127.0.0.2"), New IPEndPoint(IPAddress.Parse("239.192.0.1"), 40000))
                Assert.NotEmpty(New RUDPPacket(node.Receive(Nothing)).Data)
            End Using
        Finally
            client.Dispose()
        End Try
        ' Join returns False if the listening thread is still running 5 seconds after Dispose,
        ' which fails the test.
        Assert.True(client.ListenThread.Join(5000))
    End Sub

    <Fact>
    Public Sub FullAdvertisementAfterALostPacketUpdatesTheTerminal()
        Dim client As New LivewireAdvertismentClient(LivewireAdvertismentClient.DefaultMulticastGroup, IPAddress.Loopback)
        Try
            ' A round that lost one of its two sources, then a whole round after the 10 seconds.
            client.ProcessFullAdvertisment(CMsgPacket.GetCMsg(FullAdvertisement(99, 1).ToBytes()), "127.0.0.1")
            ' The cached sources now look changed 11 seconds ago, so the second round falls
            ' outside the window.
            client.Terminals(99).CachedSourceMessagesChanged = DateTime.UtcNow.AddSeconds(-11)
            client.ProcessFullAdvertisment(CMsgPacket.GetCMsg(FullAdvertisement(99, 1, 2).ToBytes()), "127.0.0.1")
            ' Two sources show that the full round replaced the single-source cache.
            Assert.Equal(2, client.Terminals(99).Sources.Count)
        Finally
            client.Dispose()
        End Try
    End Sub
End Class
