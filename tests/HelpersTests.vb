Public Class HelpersTests
    <Fact>
    Public Sub LwrpValueReadersTakeTheValuesTheServiceParses()
        Dim src = "SRC 12 PSNM:""Studio A"" RTPE:1 RTPA:""239.192.0.1"" NCHN:2"
        Assert.Equal("12", Helpers.get_num(src, "SRC"))
        Assert.Equal("Studio A", Helpers.get_lwrpquotes(src, "PSNM"))
        Assert.Equal("1", Helpers.get_lwrpval(src, "RTPE"))
        Assert.Equal("2", Helpers.get_lwrpval(src, "NCHN"))
        ' A tag at the start of the message is not a value.
        Assert.Equal("", Helpers.get_lwrpval(src, "SRC"))
        Assert.Equal("", Helpers.get_lwrpval(src, "MISSING"))
        ' An unquoted value falls back to the plain reader.
        Assert.Equal("2", Helpers.get_lwrpquotes("DST 1 NCHN:2", "NCHN"))
        Assert.Equal("1.L", Helpers.get_num("LVL ICH 1.L LOW", "LVL ICH"))
        Assert.Equal("1", Helpers.get_livewirenumber("239.192.0.1"))
        Assert.Equal("258", Helpers.get_livewirenumber("""239.192.1.2"""))
        Assert.Equal("0", Helpers.get_livewirenumber("255.255.255.255"))
        Assert.Equal("", Helpers.get_livewirenumber(""""""))
    End Sub
End Class
