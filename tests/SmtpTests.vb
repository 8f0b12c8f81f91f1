''' <summary>
''' Each job of TSMTP and TMailMessage, used as a caller uses them, against SmtpPeer on this
''' machine; then the error paths the jobs rest on.
''' </summary>
Public Class SmtpTests

    ''' <summary>
    ''' Collects each ErrorOccurred description from a TSMTP made by NewSmtp. Tests assert it is
    ''' empty, or search it for a reply code or command name.
    ''' </summary>
    Private ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' Progress ids in the order they arrive. The HTML test expects exactly 0 to 16.
    ''' </summary>
    Private ReadOnly Steps As New List(Of Integer)

    Private Function NewSmtp() As TSMTP
        Dim smtp As New TSMTP()
        AddHandler smtp.Progress, Sub(id, desc) Steps.Add(id)
        AddHandler smtp.ErrorOccurred, Sub(desc) Errors.Add(desc)
        Return smtp
    End Function

    ''' <summary>
    ''' The display name and subject hold non-ASCII letters to exercise encoded headers. The Bcc
    ''' address checks that a recipient reaches the envelope but not the headers.
    ''' </summary>
    Private Shared Function NewMessage(body As String) As TMailMessage
        Dim m As New TMailMessage()
        m.From = New MailAddress("ann@mail.example", "Ann Öberg")
        m.Sender = m.From
        m.To.Add(New MailAddress("bob@mail.example", "Bob"))
        m.CC.Add("carol@mail.example")
        m.Bcc.Add("dave@mail.example")
        m.Subject = "Grüße"
        m.Body = body
        Return m
    End Function

    ''' <summary>
    ''' Connect, SendMsg and Disconnect over a plain connection, as a caller does.
    ''' </summary>
    Private Function Send(peer As SmtpPeer, m As TMailMessage) As Boolean
        ' Asserting Connect makes a connection failure fail the test itself, rather than show up
        ' as a send that returned False.
        Dim smtp As TSMTP = NewSmtp()
        Assert.True(smtp.Connect("127.0.0.1", peer.Port))
        ' Assigning to the function name sets the result, so Disconnect still runs afterwards.
        Send = smtp.SendMsg(m)
        smtp.Disconnect()
    End Function

    Private Shared Function B64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' The decoded text of the first MIME part, the body.
    ''' </summary>
    Private Shared Function BodyOf(data As String) As String
        ' Skips the ten characters of "base64" and the blank line to reach the first encoded body
        ' line; the body runs to the next blank line. This assumes the body is the first base64
        ' part of the message.
        Dim start As Integer = data.IndexOf("base64" & vbCrLf & vbCrLf) + 10
        Dim text As String = data.Substring(start, data.IndexOf(vbCrLf & vbCrLf, start) - start)
        Return Encoding.UTF8.GetString(Convert.FromBase64String(text.Replace(vbCrLf, "")))
    End Function

    Private Shared Function NewFile(name As String, content As String) As String
        ' Each file gets its own new temporary directory, so a test can pick any file name, such
        ' as "notes ä.txt" or "explorer", without clashing with another test.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, name)
        IO.File.WriteAllText(file, content)
        Return file
    End Function

    <Fact>
    Public Sub CheckAddressTellsGoodFromBad()
        ' Surrounding spaces still pass. A missing local part, a one-label domain, an empty label,
        ' a second '@', a double dot, quotes or an inner space each fail.
        Assert.True(TMailMessage.CheckAddress("ann@mail.example.com"))
        Assert.True(TMailMessage.CheckAddress(" ann@mail.example "))
        Assert.False(TMailMessage.CheckAddress("ann.mail.example"))
        Assert.False(TMailMessage.CheckAddress("@mail.example"))
        Assert.False(TMailMessage.CheckAddress("ann@example"))
        Assert.False(TMailMessage.CheckAddress("ann@.example"))
        Assert.False(TMailMessage.CheckAddress("ann@mail@x.example"))
        Assert.False(TMailMessage.CheckAddress("ann..b@mail.example"))
        Assert.False(TMailMessage.CheckAddress("""ann""@mail.example"))
        Assert.False(TMailMessage.CheckAddress("ann b@mail.example"))
    End Sub

    <Fact>
    Public Sub PlainSendKeepsBccInTheEnvelopeAndCutsTheBody()
        Using peer As New SmtpPeer()
            ' 1024 letters and then "zzz". The test expects the body to keep only the 1024 letters
            ' before the appended notice, so the last three are cut.
            Dim m As TMailMessage = NewMessage(StrDup(1024, "a") & "zzz")
            Dim attachment As String = NewFile("notes ä.txt", "attached text")
            m.Attachments.Add(New FileInfo(attachment))

            Assert.True(Send(peer, m))

            ' The envelope holds MAIL FROM, then To, Cc and Bcc recipients in that order. The Bcc
            ' address appears only here, as the next assertion checks.
            Assert.Equal({"MAIL FROM: <ann@mail.example>", "RCPT TO: <bob@mail.example>", "RCPT TO: <carol@mail.example>", "RCPT TO: <dave@mail.example>"}, peer.Envelope)
            Assert.DoesNotContain("dave@", peer.Data)
            Assert.DoesNotContain("Reply-To:", peer.Data)
            ' Display names go out as quoted UTF-8 B encoded words. Carol, given with no display
            ' name, gets her local part as one.
            Assert.Contains("From: ""=?UTF-8?B?" & B64("Ann Öberg") & "?="" <ann@mail.example>", peer.Data)
            Assert.Contains("Cc: ""=?UTF-8?B?" & B64("carol") & "?="" <carol@mail.example>", peer.Data)
            Assert.Contains("Subject: =?UTF-8?B?" & B64("Grüße") & "?=", peer.Data)
            Dim body As String = BodyOf(peer.Data)
            Assert.StartsWith(StrDup(1024, "a") & vbCrLf & vbCrLf & "This message was sent by ", body)
            Assert.EndsWith(vbCrLf & "https://www.product.example/smtp-component/", body)
            ' The file name is encoded the same way, and the file's content in base64 follows
            ' straight after the part's blank line.
            Assert.Contains("Content-Disposition: attachment; filename=""=?UTF-8?B?" & B64("notes ä.txt") & "?=""" & vbCrLf & vbCrLf & B64("attached text"), peer.Data)
        End Using
    End Sub

    <Fact>
    Public Sub HtmlSendMakesLocalResourcesCidPartsAndReportsEveryStep()
        Using peer As New SmtpPeer()
            Dim picture As String = NewFile("pic.png", "picture bytes")
            Dim back As String = NewFile("back.png", "background bytes")
            Dim sound As String = NewFile("tune.wav", "sound bytes")
            Dim html As String = "<html><body background=""" & back & """><img src=""http://www.mail.example/logo.png"">" &
                "<img src=""" & picture & """><bgsound src=""" & sound & """></body></html>"
            Dim m As TMailMessage = NewMessage(html)
            m.IsBodyHtml = True
            m.Receipt = True

            Assert.True(Send(peer, m))

            Dim body As String = BodyOf(peer.Data)
            ' The local background and sound become unquoted cid references with fixed ids. The
            ' local image becomes a quoted, numbered cid from 00, and the web image is left alone.
            ' Two line breaks follow the markup before the notice.
            Assert.StartsWith("<html><body background=cid:TNMSBACKGROUNDPICTURE><img src=""http://www.mail.example/logo.png"">" &
                "<img src=""cid:TNMSINNERRESOURCES00""><bgsound src=cid:TNMSBACKGROUNDSOUND></body></html><br /><br />", body)
            Assert.Contains("Content-ID: <TNMSINNERRESOURCES00>" & vbCrLf & vbCrLf & B64("picture bytes"), peer.Data)
            Assert.Contains("Content-ID: <TNMSBACKGROUNDPICTURE>" & vbCrLf & vbCrLf & B64("background bytes"), peer.Data)
            Assert.Contains("Content-ID: <TNMSBACKGROUNDSOUND>" & vbCrLf & vbCrLf & B64("sound bytes"), peer.Data)
            Assert.Contains("Disposition-Notification-To: ""=?UTF-8?B?" & B64("Ann Öberg") & "?="" <ann@mail.example>", peer.Data)
            ' The caller's Body keeps its file paths, so the rewrite applies only to what was
            ' sent.
            Assert.StartsWith(html, m.Body)
            Assert.DoesNotContain("cid:", m.Body)
            ' Seventeen Progress events, in order, for a connect and an HTML send with a receipt.
            Assert.Equal(Enumerable.Range(0, 17), Steps)
            Assert.Empty(Errors)

            ' A background picture or sound on the web stays a web address in the markup.
            Dim web As String = "<body background=""http://www.mail.example/back.png""><bgsound src=""https://www.mail.example/tune.wav""></body>"
            m = NewMessage(web)
            m.IsBodyHtml = True
            Assert.True(Send(peer, m))
            Assert.StartsWith(web, BodyOf(peer.Data))
        End Using
    End Sub

    <Fact>
    Public Sub TestLogonRunsStartTlsAndChecksThePassword()
        Using peer As New SmtpPeer()
            Dim smtp As TSMTP = NewSmtp()
            ' TLS here means STARTTLS. The peer answers AUTH with 530 before STARTTLS, so a logon
            ' that succeeds shows the upgrade ran. The peer's certificate names only localhost, so
            ' that name is used.
            smtp.Protocol = SecureProtocol.TLS
            smtp.SMTPUser = "ann"
            smtp.SMTPPasswd = "secret"
            Assert.True(smtp.Connect("localhost", peer.Port))
            Assert.True(smtp.TestLogon())
            smtp.Disconnect()
            Assert.Empty(Errors)

            ' The same TSMTP is reused after Disconnect. The peer answers a wrong password with
            ' 535, which reaches ErrorOccurred.
            smtp.SMTPPasswd = "wrong"
            Assert.True(smtp.Connect("localhost", peer.Port))
            Assert.False(smtp.TestLogon())
            smtp.Disconnect()
            Assert.Contains(Errors, Function(e) e.Contains("535"))

            ' With no user, STARTTLS still runs before the message goes out.
            smtp.SMTPUser = ""
            Assert.True(smtp.Connect("localhost", peer.Port))
            Assert.True(smtp.SendMsg(NewMessage("Hello")))
            smtp.Disconnect()
            Assert.True(peer.DataOverTls)
        End Using
    End Sub

    <Fact>
    Public Sub ImplicitSslSendsAndRefusesACertificateForAnotherName()
        Using peer As New SmtpPeer() With {.ImplicitTls = True}
            Dim smtp As TSMTP = NewSmtp()
            smtp.Protocol = SecureProtocol.SSL
            Assert.True(smtp.Connect("localhost", peer.Port))
            Assert.True(smtp.SendMsg(NewMessage("Hello")))
            smtp.Disconnect()
            Assert.StartsWith("Hello", BodyOf(peer.Data))
            Assert.Empty(Errors)

            Assert.False(smtp.Connect("127.0.0.1", peer.Port))
            Assert.NotEmpty(Errors)
        End Using
    End Sub

    <Fact>
    Public Sub SendsThroughASocks5ProxyWithALogin()
        ' Binding to port 0 yields a free port, which is released at once so the proxy process can
        ' listen on it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim proxyPort As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' The proxy is started with a user name and password, so the SOCKS5 login step is
        ' exercised.
        Using peer As New SmtpPeer(), microsocks As Process = Process.Start("microsocks", "-i 127.0.0.1 -p " & proxyPort & " -u joe -P pass")
            Try
                Dim smtp As TSMTP = NewSmtp()
                smtp.ProxyHost = "127.0.0.1"
                smtp.ProxyPort = proxyPort
                smtp.ProxyProtocol = Starksoft.Net.Proxy.ProxyType.Socks5
                smtp.ProxyUser = "joe"
                smtp.ProxyPasswd = "pass"
                ' Tries Connect up to 50 times, 100 ms apart (about 5 s), since the proxy process
                ' may not be listening yet.
                For i As Integer = 1 To 50
                    If smtp.Connect("127.0.0.1", peer.Port) Then Exit For
                    Thread.Sleep(100)
                Next
                Assert.True(smtp.SendMsg(NewMessage("Hello")))
                smtp.Disconnect()
                Assert.StartsWith("Hello", BodyOf(peer.Data))
            Finally
                ' In Finally so the proxy process is stopped even when an assertion fails.
                microsocks.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AboutOpensTheProductPageOnOk()
        ' The box is answered with the Return key under the display that xvfb-run gives.
        Dim record As String = NewFile("explorer", "#!/bin/sh" & vbLf & "echo ""$*"" > ""$0.out""" & vbLf)
        ' The script records its arguments in a file beside it and is put first on PATH. The test
        ' thus expects About, on OK, to start a program named explorer with the product page
        ' address.
        Process.Start("chmod", "+x " & record).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(record) & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' Started before About, it waits for a window whose name begins with About and then
        ' presses Return.
        Using xdotool As Process = Process.Start("xdotool", "search --sync --name ^About key Return")
            TSMTP.About()
            xdotool.WaitForExit()
        End Using
        ' The launched script runs on its own, so its output file is polled for up to about 5 s.
        For i As Integer = 1 To 50
            If IO.File.Exists(record & ".out") Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Equal("https://www.product.example/smtp-component/", IO.File.ReadAllText(record & ".out").Trim())
    End Sub

    <Fact>
    Public Sub ARefusedRecipientFailsTheSend()
        Using peer As New SmtpPeer() With {.RefuseRcpt = "carol@mail.example"}
            ' A refused Cc fails the whole send. The error names the command and recipient kind,
            ' and DATA is never sent, so Data stays Nothing.
            Assert.False(Send(peer, NewMessage("Hello")))
            Assert.Contains(Errors, Function(e) e.Contains("RCPT TO (CC)"))
            Assert.Null(peer.Data)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedMailFromIsRetriedOnceAfterAReconnect()
        Using peer As New SmtpPeer() With {.RefuseFirstMailFrom = True}
            ' The peer answers the first connection's MAIL FROM with 451. Success with two
            ' connections shows one reconnect and retry.
            Assert.True(Send(peer, NewMessage("Hello")))
            Assert.Equal(2, peer.Connections)
            Dim body As String = BodyOf(peer.Data)
            ' Equal first and last positions mean the notice was appended only once despite the
            ' retry.
            Assert.Equal(body.IndexOf("This message was sent by "), body.LastIndexOf("This message was sent by "))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnusablePortFallsBackTo25()
        Dim smtp As TSMTP = NewSmtp()
        ' 70000 lies beyond the TCP port range of 0 to 65535. The test ignores Connect's result
        ' and checks only that SMTPPort falls back to 25.
        smtp.Connect("127.0.0.1", 70000)
        Assert.Equal(25, smtp.SMTPPort)
    End Sub

End Class
