''' <summary>
''' Checks the static Helpers readers against sample device messages, the attachment mail's refusal
''' of an absent file, and the multipart form parser. Each test builds its input inline and asserts
''' only on returned values.
''' </summary>
Public Class HelpersTests
    <Fact>
    Public Sub LwrpValueReadersTakeTheValuesTheServiceParses()
        ' One source line feeds every reader: the number after the leading tag, a quoted name, and
        ' bare KEY:value pairs.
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
        ' A message without the tag has no number.
        Assert.Equal("", Helpers.get_num("GPI 12 hhlhh", "LVL ICH"))
        ' A bare reply word with nothing after it gives an empty string rather than an exception.
        Assert.Equal("", Helpers.get_num("OK", "SRC"))
        ' GetSetState reads comma-separated KEY=value pairs, a different shape from the
        ' space-separated KEY:value form above.
        Assert.Equal("on", Helpers.GetSetState("CMD=on,MODE=1", "CMD"))
        Assert.Equal("", Helpers.GetSetState("OK", "CMD"))
        ' The first two expected numbers agree with third octet times 256 plus fourth (0*256+1 =
        ' 1, 1*256+2 = 258). The all-255 case expects 0 and an empty quoted value expects an empty
        ' string.
        Assert.Equal("1", Helpers.get_livewirenumber("239.192.0.1"))
        Assert.Equal("258", Helpers.get_livewirenumber("""239.192.1.2"""))
        Assert.Equal("0", Helpers.get_livewirenumber("255.255.255.255"))
        Assert.Equal("", Helpers.get_livewirenumber(""""""))
    End Sub

    <Fact>
    Public Sub AttachmentMessageWithAMissingFileFails()
        ' The constructor itself must throw; the test never sends the message.
        Assert.Throws(Of FileNotFoundException)(Function() New EmailMessagewithAttachment("127.0.0.1", "25", New List(Of String) From {"a@example.com"}, "s@example.com", "body", "Dump", "missing.mp3", "missing2.mp3"))
    End Sub

    <Fact>
    Public Sub MultipartParserGivesEachFilePartItsOwnBytes()
        ' The boundary, not given in the body, is read from its first line; a value may hold "--".
        Dim body = String.Join(vbCrLf, "--Boundary7MA4", "Content-Disposition: form-data; name=""title""", "", "Rock -- Live",
                               "--Boundary7MA4", "Content-Disposition: form-data; name=""a""; filename=""a.wav""", "Content-Type: audio/wav", "", "AAAA",
                               "--Boundary7MA4", "Content-Disposition: form-data; name=""b""; filename=""b.wav""", "", "BBBB", "--Boundary7MA4--", "")
        Using parser As New MultipartFormDataParser
            parser.Parse(New MemoryStream(Text.Encoding.UTF8.GetBytes(body)), Text.Encoding.UTF8)
            Assert.Equal("Rock -- Live", parser.FormFields("title"))
            ' Each part must stop before the CRLF that comes before the next boundary line, so the
            ' first part decodes to exactly "AAAA", with no line break.
            Assert.Equal({"AAAA", "BBBB"}, parser.Parts.Select(Function(p) Text.Encoding.UTF8.GetString(p.FileData)))
            ' A part with no Content-Type header reports Nothing, not a default type.
            Assert.Equal({"audio/wav", Nothing}, parser.Parts.Select(Function(p) p.ContentType))
        End Using
    End Sub
End Class
