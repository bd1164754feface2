' Collects shared helpers: session lookups against a LiteDB store, where the "cookies" collection
' maps a session ID to a username and the "users" collection maps that username to an lwuser; a
' test SMTP send; an HTML notification builder; tag readers that pull values out of text messages;
' settings, log and file utilities; certificate creation; and delayed or threaded execution.
' BuildNotificationBody takes its link address from GetIPv4Address, and get_lwrpquotes falls back
' to get_lwrpval when it throws. The tag readers share one convention: IndexOf gives a 0-based
' start, while GetChar and Mid are 1-based, so startpos + taglen + 1 is the character right after
' the tag. Option Compare Text makes the = and <> string tests here case-insensitive, but it does
' not change IndexOf or Equals.
Option Compare Text

Public Class Helpers

    ''' <summary>
    ''' Deletes only the first cookie record whose Username matches id and returns True, so further
    ''' sessions for the same user remain stored; no match returns False. The return type is
    ''' undeclared, so the Boolean comes back as Object.
    ''' </summary>
    Public Shared Function expireSessionfromUsername(db As LiteDB.LiteDatabase, id As String)
        Dim c = db.GetCollection(Of RPCookie)("cookies")
        c.EnsureIndex(Function(x) x.Username)
        Dim cookie = c.Find(Function(x) x.Username.Equals(id), 0, Int32.MaxValue)
        If Not cookie Is Nothing And cookie.Count > 0 Then
            c.Delete(cookie(0).Id)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same lookup and single delete as expireSessionfromUsername, keyed by the user argument.
    ''' </summary>
    Public Shared Function expireSessionfromUser(db As LiteDB.LiteDatabase, user As String)
        Dim c = db.GetCollection(Of RPCookie)("cookies")
        c.EnsureIndex(Function(x) x.Username)
        Dim cookie = c.Find(Function(x) x.Username.Equals(user), 0, Int32.MaxValue)
        If Not cookie Is Nothing And cookie.Count > 0 Then
            c.Delete(cookie(0).Id)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the first stored cookie whose SessionID matches, or Nothing when none does; unlike
    ''' the other lookups it does not ensure an index first.
    ''' </summary>
    Public Shared Function getTokenBySessionID(db As LiteDB.LiteDatabase, sessionsid As String) As RPCookie
        Dim c = db.GetCollection(Of RPCookie)("cookies")
        Dim cookie = c.Find(Function(x) x.SessionID.Equals(sessionsid), 0, Int32.MaxValue)
        If Not cookie Is Nothing And cookie.Count > 0 Then
            Return cookie(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Resolves the request's JSESSIONID cookie in two steps: the cookies collection gives the
    ''' username for that session ID, then the users collection gives the first lwuser with that
    ''' username. A missing cookie, an unknown session or an unknown username each yield Nothing.
    ''' </summary>
    Public Shared Function getUserFromSessionID(db As LiteDB.LiteDatabase, user As ExtendedCookie) As lwuser
        If Not user.cookie("JSESSIONID") Is Nothing Then
            Dim c = db.GetCollection(Of RPCookie)("cookies")
            c.EnsureIndex(Function(x) x.SessionID)
            Dim cookie = c.Find(Function(x) x.SessionID.Equals(user.cookie("JSESSIONID").Value), 0, Int32.MaxValue)
            If Not cookie Is Nothing And cookie.Count > 0 Then
                Dim username As String = cookie.ElementAtOrDefault(0).Username
                Dim luser = db.GetCollection(Of lwuser)("users").Find(Function(x) x.Username.Equals(username), 0, Int32.MaxValue)
                If Not luser Is Nothing And luser.Count > 0 Then
                    Return luser(0)
                End If
                Return Nothing
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same two-step lookup from a raw session ID string; this overload also ensures a Username
    ''' index on the users collection before the second query.
    ''' </summary>
    Public Shared Function getUserFromSessionID(db As LiteDB.LiteDatabase, sessionid As String) As lwuser
        If Not sessionid Is Nothing Then

            Dim c = db.GetCollection(Of RPCookie)("cookies")
            c.EnsureIndex(Function(x) x.SessionID)
            Dim cookies = c.Find(Function(x) x.SessionID.Equals(sessionid), 0, Int32.MaxValue)
            If Not cookies Is Nothing And cookies.Count > 0 Then
                Dim u = db.GetCollection(Of lwuser)("users")
                u.EnsureIndex(Function(x) x.Username)
                Dim username As String = cookies.ElementAtOrDefault(0).Username
                Dim luser = u.Find(Function(x) x.Username.Equals(username), 0, Int32.MaxValue)
                If Not luser Is Nothing And luser.Count > 0 Then
                    Return luser(0)
                End If
                Return Nothing
            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Sends one test message to the group's address through the configured server, port and
    ''' sender, and reports the outcome as text instead of throwing: the full exception text on
    ''' failure, a fixed success message otherwise.
    ''' </summary>
    Public Shared Function TestEmail(EmailSettings As EmailSettings, groups As EmailGroup) As String
        Dim email As New EmailMessage(EmailSettings.Server.server, EmailSettings.Server.port, groups.address, EmailSettings.Server.mailfrom, "Test Email from Broadcast Delay Service", "Test Email from Broadcast Delay Service")

        Dim smtp As New MailKit.Net.Smtp.SmtpClient
        Try
            ' The server certificate is accepted only when the TLS handshake reports no policy
            ' errors.
            smtp.ServerCertificateValidationCallback = Function(se, cert, chain, sslerror) sslerror = Net.Security.SslPolicyErrors.None
            ' Auto lets MailKit choose between implicit TLS and STARTTLS from the port and what
            ' the server offers.
            smtp.Connect(email.server, CInt(email.port), MailKit.Security.SecureSocketOptions.Auto)
            smtp.Send(email.msg)
            smtp.Disconnect(True)
        Catch ex As Exception
            Return ex.ToString
        End Try
        smtp.Dispose()
        Return "Email Sent Succesfully"
    End Function

    ''' <summary>
    ''' Fills the embedded notification template: the playername element gets the player name
    ''' followed by the mode, the notification element gets the mode, and playerlink points at this
    ''' host's IPv4 address on the websocket port. Example: mode "Stopped", playername "Studio",
    ''' websocket 8080 gives "Studio Stopped" and a link ending in ":8080". Any exception, such as a
    ''' missing element id, returns an empty string.
    ''' </summary>
    Public Shared Function BuildNotificationBody(ByVal mode As String,
                                           ByVal playername As String, ByVal websocket As Integer) As String
        Try

            Dim page As New HtmlAgilityPack.HtmlDocument
            page.Load(Http.GetEmbeddedResource(".views.notification.html"))
            page.GetElementbyId("playername").InnerHtml = playername & " " & mode
            page.GetElementbyId("notification").InnerHtml = mode
            page.GetElementbyId("tablebody")
            page.GetElementbyId("playerlink").SetAttributeValue("href", "http://" & Helpers.GetIPv4Address & ":" & websocket.ToString)
            Return page.DocumentNode.OuterHtml
        Catch ex As Exception

        End Try
        Return ""
    End Function

    Public Shared Function get_livewirenumber(ip As String) As String
        ' In VB, comparing a String with Nothing is also true for "", so both return here.
        If ip = Nothing Then
            Return ""
        End If
        ip = ip.Replace("""", "")
        If ip = "" Then
            Return ""
        End If
        Dim parts As String()
        parts = Split(ip, ".")
        If parts(0) = "255" Then
            Return "0"
        End If
        ' Needs at least four parts whose third and fourth convert to integers; fewer parts or
        ' non-numeric text throw.
        Return ((CInt(parts(2)) * 256) + CInt(parts(3))).ToString.Trim
    End Function

    ''' <summary>
    ''' Reads the value written as tag#value, after removing the opening &lt;lwrpCommand&gt; marker
    ''' and turning each closing one into a line break. The tag must start after index 0 and be
    ''' followed directly by '#'; the value runs to the next space, line break or period. Example:
    ''' tag "SRC" in "x SRC#12 y" puts '#' at 1-based position 6, counts 3 characters ('#', '1',
    ''' '2') and returns Mid(msg, 7, 2) = "12".
    ''' </summary>
    Public Shared Function get_lwrphash(ByVal msg As String, ByVal tag As String) As String

        msg = msg.Replace("<lwrpCommand>", "")
        msg = msg.Replace("</lwrpCommand>", vbCrLf)

        Dim taglen As Integer = tag.Length
        Dim startpos As Integer = msg.IndexOf(tag)
        If startpos > 0 Then
            If GetChar(msg, startpos + taglen + 1) = "#" Then
                Dim datastart As Integer = startpos + taglen + 1
                Dim datalen As Integer = 0
                Try
                    ' Bounding the loop by msg.Length keeps GetChar in range, so a value at the
                    ' end of the message runs to the last character.
                    Do While datalen + datastart <= msg.Length
                        If GetChar(msg, datastart + datalen) = " " Or GetChar(msg, datastart + datalen) = vbLf Or GetChar(msg, datastart + datalen) = vbCr Or GetChar(msg, datastart + datalen) = "." Then
                            Exit Do
                        End If
                        datalen += 1
                    Loop
                Catch ae As ArgumentException
                    Return Mid(msg, startpos + taglen + 2, datalen - 1)
                End Try
                Return Mid(msg, startpos + taglen + 2, datalen - 1)
            Else
                Return ""
            End If
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Reads a quoted value written as tag:"value" or tag="value". datastart skips both the
    ''' separator and the opening quote, and counting stops at the closing quote or a line break.
    ''' Example: tag "PSNM" in "SRC PSNM:"Mic 1"" starts at 1-based position 11, counts 5 and
    ''' returns "Mic 1".
    ''' </summary>
    Public Shared Function get_lwrpquotes(ByVal msg As String, ByVal tag As String) As String
        Try
            Dim taglen As Integer = tag.Length
            Dim startpos As Integer = msg.IndexOf(tag)
            If startpos > 0 Then


                If GetChar(msg, startpos + taglen + 1) = ":" Or GetChar(msg, startpos + taglen + 1) = "=" Then
                    Dim datastart As Integer = startpos + taglen + 3
                    Dim datalen As Integer = 0
                    ' When the value runs to the end of the message, GetChar is called one past
                    ' the last character and throws, and the Catch hands the message to
                    ' get_lwrpval.
                    Do While datalen + datastart <= msg.Length And GetChar(msg, datastart + datalen) <> """" And GetChar(msg, datastart + datalen) <> vbLf And GetChar(msg, datastart + datalen) <> vbCr

                        datalen += 1
                    Loop



                    Return Mid(msg, startpos + taglen + 3, datalen)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch
            Return get_lwrpval(msg, tag)
        End Try

    End Function

    Public Shared Function get_num(ByVal msg As String, ByVal tag As String) As String

        Dim taglen As Integer = tag.Length
        Dim startpos As Integer = msg.IndexOf(tag)

        ' Only a space may follow the tag. Unlike the other readers, a tag at index 0 is accepted;
        ' a missing tag gives "". Example: tag "SRC" in "SRC 12 PSNM" gives "12".
        If startpos >= 0 AndAlso GetChar(msg, startpos + taglen + 1) = " " Then
            Dim datastart As Integer = startpos + taglen + 2
            Dim datalen As Integer = 0
            Try
                ' Counting ends at a quote, space or line break, or at the end of the message.
                Do While datalen + datastart <= msg.Length
                    If GetChar(msg, datastart + datalen) = """" Or GetChar(msg, datastart + datalen) = " " Or GetChar(msg, datastart + datalen) = vbLf Or GetChar(msg, datastart + datalen) = vbCr Then
                        Exit Do
                    End If
                    datalen += 1
                Loop
            Catch ae As ArgumentException
                Return Mid(msg, startpos + taglen + 2, datalen - 1)
            End Try
            Return Mid(msg, startpos + taglen + 2, datalen)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Reads an unquoted value after tag: or tag=. The count starts at the separator, so Mid begins
    ''' one character later and takes one fewer; the value ends at a space or line break. Example:
    ''' tag "LVL" in " LVL:-20 X" counts 4 from the ':' and returns "-20". A tag at index 0, a
    ''' missing tag, another separator or any exception gives "".
    ''' </summary>
    Public Shared Function get_lwrpval(ByVal msg As String, ByVal tag As String) As String
        Try
            Dim taglen As Integer = tag.Length
            Dim startpos As Integer = msg.IndexOf(tag)
            If startpos > 0 Then
                If GetChar(msg, startpos + taglen + 1) = ":" Or GetChar(msg, startpos + taglen + 1) = "=" Then
                    Dim datastart As Integer = startpos + taglen + 1
                    Dim datalen As Integer = 0
                    Try
                        Do While datalen + datastart <= msg.Length
                            If Not (GetChar(msg, datastart + datalen) <> " " And GetChar(msg, datastart + datalen) <> vbLf And GetChar(msg, datastart + datalen) <> vbCr) Then
                                Exit Do
                            End If
                            datalen += 1
                        Loop
                    Catch ae As ArgumentException
                        Return Mid(msg, startpos + taglen + 2, datalen - 1)
                    End Try
                    Return Mid(msg, startpos + taglen + 2, datalen - 1)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads a public instance property by name through reflection and returns its value as Object;
    ''' a name with no matching property makes GetProperty return Nothing, so the call then throws.
    ''' </summary>
    Public Shared Function GetPropertyValue(ByVal obj As Object, ByVal PropName As String)
        Return obj.GetType().GetProperty(PropName).GetValue(obj, System.Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Checks only that the required elements exist, parent first: configuration, globalSettings,
    ''' and its password, webPort and websocketPort children. Their contents are not checked, and
    ''' any exception, for example from a Nothing document, also gives False.
    ''' </summary>
    Public Shared Function CheckSettingsXml(doc As Xml.XmlDocument) As Boolean
        Try

            If doc.SelectSingleNode("/configuration") Is Nothing Then
                Return False
            End If

            If doc.SelectSingleNode("/configuration/globalSettings") Is Nothing Then
                Return False
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/password") Is Nothing Then
                Return False
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/webPort") Is Nothing Then
                Return False
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/websocketPort") Is Nothing Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function



    ''' <summary>
    ''' The return type is undeclared, so the List(Of String) comes back as Object.
    ''' </summary>
    Public Shared Function GetLogs()
        Dim output As New List(Of String)

        ' Throws if the logs folder does not exist. Names are returned relative to it, in reverse
        ' of GetFiles order.
        Dim logs() As String = IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs"))
        For i As Integer = 0 To logs.Count - 1
            output.Add(IO.Path.GetFileName(logs(i)))
        Next
        output.Reverse()
        Return output
    End Function

    ''' <summary>
    ''' Builds a five-character mask with pinval at position pin and 'x' elsewhere. Example: pin 3,
    ''' pinval "1" gives "xx1xx". A pin outside 1 to 5 gives "xxxxx", and a longer pinval lengthens
    ''' the result.
    ''' </summary>
    Public Shared Function GetPinMessage(pin As Integer, pinval As String) As String
        Dim output As String = ""
        For i As Integer = 1 To 5
            If pin = i Then
                output += pinval
            Else
                output += "x"
            End If
        Next
        Return output
    End Function


    ''' <summary>
    ''' Returns the last IPv4 address in the host's own DNS entry, since each match overwrites the
    ''' one before, or an empty string when there is none.
    ''' </summary>
    Public Shared Function GetIPv4Address() As String
        GetIPv4Address = String.Empty
        For Each address As System.Net.IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            If address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                GetIPv4Address = address.ToString
            End If
        Next
    End Function
    ''' <summary>
    ''' Walks the tree from RootFolder depth-first with an explicit stack instead of recursion,
    ''' collecting full paths of files that match each URL-decoded pattern.
    ''' </summary>
    Public Shared Function SearchForFiles(RootFolder As String, FileFilter As String()) As List(Of String)
        Dim Results As New List(Of String)
        Dim StackOfFolders As New Stack(Of String) 'stack of folders that we need to search

        'push rootFolder onto the stack to start the search...
        StackOfFolders.Push(RootFolder)
        'next, while we have folders to look in...
        While StackOfFolders.Count > 0

            'name the current folder by popping the stack...
            Dim Here As String = StackOfFolders.Pop

            ' A folder that cannot be listed is skipped together with its subfolders; if GetFiles
            ' fails for one pattern, the later patterns for that folder are skipped as well.
            Try

                'then add all the subfolders of this folder  
                'to the stack so we can look in those folders later...
                For Each Folder In IO.Directory.GetDirectories(Here)
                    StackOfFolders.Push(Folder)
                Next

                'search for matching files in current folder
                For Each Filter As String In FileFilter
                    Filter = Net.WebUtility.UrlDecode(Filter)
                    ' Results are not deduplicated: a file matching two patterns, such as "*.wav"
                    ' and "*.*", appears twice.
                    Results.AddRange(IO.Directory.GetFiles(Here, Filter))
                Next

            Catch ex As Exception
            End Try

        End While

        Return Results
    End Function

    ''' <summary>
    ''' Reads a value written as tag=value, ending at a comma, space or line break; unlike
    ''' get_lwrpval, a tag at index 0 is accepted, and a missing tag or another separator gives "".
    ''' </summary>
    Public Shared Function GetSetState(ByVal msg As String, ByVal tag As String) As String

        Dim taglen As Integer = tag.Length
        Dim startpos As Integer = msg.IndexOf(tag)
        If startpos >= 0 AndAlso GetChar(msg, startpos + taglen + 1) = "=" Then
            Dim datastart As Integer = startpos + taglen + 1
            Dim datalen As Integer = 0
            Try
                ' The loop counts the characters from the '=' up to the first delimiter. Example:
                ' tag "CMD" in "CMD=on,X=1" counts 3, so Mid(msg, 5, 2) = "on".
                For i As Integer = startpos + taglen + 1 To msg.Length
                    If CObj(GetChar(msg, i)) IsNot Nothing Then
                        If i <= msg.Length And GetChar(msg, i) <> "," And GetChar(msg, i) <> " " And GetChar(msg, i) <> vbLf And GetChar(msg, i) <> vbCr Then
                            datalen += 1
                        Else
                            Exit For
                        End If

                    End If
                Next

            Catch ae As ArgumentException
                Return Mid(msg, startpos + taglen + 2, datalen - 1)

            End Try
            Return Mid(msg, startpos + taglen + 2, datalen - 1)
        Else
            Return ""

        End If

    End Function

    ''' <summary>
    ''' Creates a self-signed certificate for cn=host with a new 2048-bit RSA key, signed with
    ''' SHA-256 and PKCS#1 padding, valid from now for one year.
    ''' </summary>
    Public Shared Function GenerateCertificate(Optional ByVal host As String = "locahost") As Security.Cryptography.X509Certificates.X509Certificate2

        Using rsa As System.Security.Cryptography.RSA = System.Security.Cryptography.RSA.Create(2048)
            Dim req As New Security.Cryptography.X509Certificates.CertificateRequest("cn=" + host, rsa, Security.Cryptography.HashAlgorithmName.SHA256, Security.Cryptography.RSASignaturePadding.Pkcs1)
            Dim now = DateTimeOffset.Now
            Dim after = now.AddYears(1)
            Dim cert = req.CreateSelfSigned(now, after)
            cert.FriendlyName = "BroadcastDelayService Self-Signed Certificate"
            Return cert
        End Using
    End Function

    ''' <summary>
    ''' Runs method on a dedicated thread and passes its result to callback on that same thread.
    ''' Start may be called only once, because a Thread cannot be restarted.
    ''' </summary>
    Public Class ThreadedExecuter(Of T As Class)
        Public Delegate Sub CallBackDelegate(returnValue As T)
        Public Delegate Function MethodDelegate() As T

        Private callback As CallBackDelegate
        Private method As MethodDelegate
        Private th As System.Threading.Thread

        Public Sub New(method As MethodDelegate, callback As CallBackDelegate)
            Me.method = method
            Me.callback = callback
            Me.th = New System.Threading.Thread(AddressOf Process)
        End Sub

        Public Sub Start()
            Me.th.Start()
        End Sub
        ''' <summary>
        ''' After aborting, the callback is invoked with Nothing on the calling thread, so callbacks
        ''' must treat Nothing as an aborted run.
        ''' </summary>
        Public Sub Abort()
            Me.th.Abort()
            callback(Nothing)

        End Sub

        Private Sub Process()
            Dim retVal As T = method.Invoke()
            callback.Invoke(retVal)
        End Sub
    End Class

    ''' <summary>
    ''' Waits the given number of milliseconds without blocking, then runs action on whichever
    ''' thread resumes the task. A value of 0 runs it at once, -1 waits forever, and there is no way
    ''' to cancel.
    ''' </summary>
    Public Shared Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function

End Class
