''' <summary>
''' Round-trips a nested CMsg message through an RUDP packet and back, checking that each value
''' reads back with its type. Values added without a type prefix come back under prefixed keys: q
''' for the Long and w for the UShort. The int under a b key comes back as a Byte.
''' </summary>
Public Class PacketTests
    <Fact>
    Public Sub CMsgAndRudpPacketsReadWhatTheyWrite()
        Dim inner As New CMsgPacket("TERM", New Object(,) {{"wHWID", 77}, {"bvATRN", New Byte() {65, 66}}})
        Dim msg As New CMsgPacket("NEST", New Object(,) {{"bADVT", 1}, {"dINIP", -2}, {"sNAME", "Node"}, {"mTERM", inner}})
        ' A tag without a value, read past to the tags after it.
        msg.Values.Add("NONE", Nothing)
        msg.Values.Add("BUSY", 1234567890123L)
        msg.Values.Add("PORT", CUShort(40000))
        Dim packet As New RUDPPacket(3, 0, 2, 7, 42, 0, 0, 0, msg.ToBytes())

        Dim read As New RUDPPacket(packet.ToBytes())
        Assert.Equal(42UI, read.MessageID)
        Dim back = CMsgPacket.GetCMsg(read.Data)
        Assert.Equal("NEST", back.Id)
        Assert.Equal(CByte(1), back.Values("bADVT"))
        Assert.Equal(-2, back.Values("dINIP"))
        Assert.Equal("Node", back.Values("sNAME"))
        Assert.Equal(1234567890123L, back.Values("qBUSY"))
        Assert.Equal(CUShort(40000), back.Values("wPORT"))
        Dim term = CType(back.Values("mTERM"), CMsgPacket)
        Assert.Equal(77, Convert.ToInt32(term.Values("wHWID")))
        Assert.Equal(New Byte() {65, 66}, term.Values("bvATRN"))

        ' A message with no tags reads back empty.
        Assert.Empty(CMsgPacket.GetCMsg(New CMsgPacket("READ").ToBytes()).Values)
    End Sub
End Class
