Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LwrpTests
    Public Sub New()
        ' The shared static logger is assigned before any service is built in these tests.
        LivewireService.logger = log4net.LogManager.GetLogger("LwrpTests")
    End Sub

    <Fact>
    Public Sub HandlersTakeLinesSplitAcrossReads()
        ' Port 0 lets the system pick a free port, which the next line reads back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' AxiaGpioObj receives the counts parsed from the VER line.
        Dim service As New LivewireService With {.AxiaGpioObj = New AxiaGPIO(Nothing)}
        Dim disconnected As Boolean = False
        service.axiagpio = New TCPConnection("127.0.0.1", port)
        ' The service's own handlers are attached by hand, so the test drives its real parsing
        ' without starting the service.
        AddHandler service.axiagpio.Connected, AddressOf service.AxiaGpioConnected
        AddHandler service.axiagpio.DataReceived, AddressOf service.AxiaGpioDataReceived
        AddHandler service.axiagpio.Disconnected, Sub(sender) disconnected = True
        service.axiagpio.Connect()

        Using device = listener.AcceptTcpClient()
            Dim stream = device.GetStream()
            ' Each chunk cuts a line mid-token (NDST, the quoted name, the pin string), so the
            ' handler must hold partial text until CRLF arrives. The sleeps make each chunk likely
            ' to arrive as its own read.
            For Each part In {"VER LWRP:1.4 SYSV:2.0 NSRC:4/0 ND", "ST:2 NGPI:3 NGPO:1" & vbCrLf & "SRC 1 PSNM:""Stu", "dio A"" RTPE:1 RTPA:""239.192.0.1"" INGN:0 NCHN:2 RTPP:240 TXTO:0" & vbCrLf & "GPI 2 hhl", "hh" & vbCrLf}
                Dim data = Encoding.ASCII.GetBytes(part)
                stream.Write(data, 0, data.Length)
                Thread.Sleep(100)
            Next
            ' The GPI line is sent last, so once it is mirrored the earlier lines have been read
            ' as well.
            Assert.True(ServiceTests.WaitFor(Function() service.gpilist.Count = 1))
            ' 4 comes from NSRC:4/0, the number before the slash; 2 comes from the NDST that was
            ' split across two reads.
            Assert.Equal(4, service.AxiaGpioObj.nsrc)
            Assert.Equal(2, service.AxiaGpioObj.ndst)
            Assert.Equal("Studio A", service.srclist.Single().name)
            Assert.Equal("hhlhh", service.gpilist.Single().pins)

            ' The service logged in and asked for its lists, and asked for level alerts of the new source.
            Dim reader As New StreamReader(stream)
            Dim sent As New List(Of String)
            ' Collects the service's commands line by line up to its level-alert request for
            ' source 1.
            Do Until sent.Contains("LVL ICH 1")
                sent.Add(reader.ReadLine())
            Loop
            Assert.Contains("LOGIN user", sent)
            Assert.Contains("ADD GPI", sent)
        End Using
        ' Leaving the Using closes the device side, which must raise Disconnected on the
        ' connection.
        Assert.True(ServiceTests.WaitFor(Function() disconnected))
        listener.Stop()
    End Sub

    <Fact>
    Public Sub ParseRulesUpdateTheMirroredLists()
        ' The connection is never opened; the parse methods are called directly.
        Dim service As New LivewireService With {.axiagpio = New TCPConnection("127.0.0.1", 1)}

        service.UpdateGlobalSRC("SRC 3 PSNM:""One"" RTPE:1 RTPA:""239.192.0.3"" INGN:5 NCHN:2 TXTO:0")
        ' A second line for source 3 replaces the first in place, so the list still holds one
        ' entry. RTPA none clears the multicast, and with no RTPP given, rtpp reads 0.
        service.UpdateGlobalSRC("SRC 3 PSNM:""Two"" RTPE:0 RTPA:""none"" INGN:5 NCHN:1 TXTO:0")
        Dim src = service.srclist.Single()
        Assert.Equal("Two", src.name)
        Assert.False(src.enabled)
        Assert.Equal("", src.multicast)
        Assert.Equal(0, src.rtpp)

        ' An ADDR of the form address<name> is split into multicast and dstname, and INGN on a
        ' destination lands in ougn.
        service.UpdateGlobalDST("DST 1 NAME:""Out"" ADDR:""239.192.0.3<One>"" NCHN:2 INGN:-10")
        Dim dst = service.dstlist.Single()
        Assert.Equal("239.192.0.3", dst.multicast)
        Assert.Equal("One", dst.dstname)
        Assert.Equal(-10, dst.ougn)
        service.UpdateGlobalDST("DST 1 NAME:""Out"" ADDR:""239.192.0.4"" NCHN:2 OUGN:3 BUFF:1.5")
        ' dst was fetched before this update, so the same object must be changed in place rather
        ' than replaced.
        Assert.Equal("239.192.0.4", dst.multicast)
        Assert.Equal("", dst.dstname)
        Assert.Equal(3, dst.ougn)
        Assert.Equal(1.5, dst.buff)

        service.UpdateGlobalLVLICH("LVL ICH 2.L LOW")
        ' The left and right channel reports of source 2 merge into one entry.
        service.UpdateGlobalLVLICH("LVL ICH 2.R CLIP")
        Dim lvl = service.lvlich.Single()
        Assert.Equal("LOW", lvl.l_low)
        Assert.Equal("CLIP", lvl.r_clip)
        service.UpdateGlobalLVLOCH("LVL OCH 1.L CLIP")
        Assert.Equal("CLIP", service.lvloch.Single().l_clip)

        service.UpdateGlobalMTRICH("MTR ICH 2 RMS:-300:-310 PEEK:-200:-210")
        ' A later meter line with only PEEK still updates right, to -110.
        service.UpdateGlobalMTRICH("MTR ICH 2 PEEK:-100:-110")
        Assert.Equal(-110, service.mtrich.Single().right)
        service.UpdateGlobalMTROCH("MTR OCH 1 PEEK:-1:-2")
        Assert.Equal(-1, service.mtroch.Single().left)

        ' Parsing the configuration also sets AxiaBind from NIC_IPADDR.
        Dim config = service.ParseIpConfiguration("SET IPCLK_ADDR:""10.0.0.1"" NIC_IPADDR:""127.0.0.1"" NIC_NAME:""Local Area"" PTP_DOM:4")
        Assert.Equal("10.0.0.1", config.IPCLK_ADDR)
        Assert.Equal("Local Area", config.NIC_NAME)
        Assert.Equal(4, config.PTP_DOM)
        Assert.Equal("127.0.0.1", service.AxiaBind)
    End Sub
End Class
