' Sends one e-mail message over SMTP, directly or through a proxy, with optional implicit TLS,
' STARTTLS and AUTH LOGIN. Connect must run first: it opens the socket and, for SSL, completes the
' TLS handshake before the greeting is read. SendMsg then reads the greeting, repeats the
' handshake steps that StartSession also performs, and passes the message to SendMsgOnly, which
' writes the envelope and the MIME body. All traffic goes through SendData and ReceiveData, which
' use the shared _sslStream once it is authenticated and the raw socket otherwise. Failures are
' reported through ErrorOccurred and a False result rather than by throwing.
Imports Starksoft.Net.Proxy

Public Class TSMTP

    ''' <summary>
    ''' Raised at each stage with a fixed id, from 0 when connecting up to 16 when disconnecting, so
    ''' a listener can follow the steps in order.
    ''' </summary>
    Public Event Progress(id As Integer, desc As String)
    ''' <summary>
    ''' Carries either the server reply that failed a check or the text of a caught exception; the
    ''' method that raised it also returns False or stops its work.
    ''' </summary>
    Public Event ErrorOccurred(desc As String)

    ''' <summary>
    ''' Stays Nothing until Connect runs. When a proxy is set, the proxy library returns this client
    ''' already connected through the proxy.
    ''' </summary>
    Dim _tcp As Net.Sockets.TcpClient = Nothing
    ''' <summary>
    ''' Set by Connect for SSL or after STARTTLS for TLS. SendData and ReceiveData switch to it only
    ''' when it exists and IsAuthenticated is True.
    ''' </summary>
    Dim _sslStream As Net.Security.SslStream

    ''' <summary>
    ''' An empty host makes Connect open a direct socket and skip the proxy.
    ''' </summary>
    Dim _proxyHost As String = String.Empty
    Dim _proxyPort As Integer
    Dim _proxyUser As String = String.Empty
    Dim _proxyPasswd As String = String.Empty

    ''' <summary>
    ''' An empty user name skips AUTH LOGIN completely; the password is only sent after the user
    ''' name is accepted.
    ''' </summary>
    Dim _smtpUser As String = String.Empty
    Dim _smtpPasswd As String = String.Empty
    Dim _proxyProtocol As ProxyType
    ''' <summary>
    ''' Besides naming the host for Connect, this value is the EHLO argument and the name checked
    ''' during the TLS handshake, and the reconnect in SendMsgOnly uses it again.
    ''' </summary>
    Dim _smtpServer As String = String.Empty
    Dim _smtpPort As Integer
    Dim _protocol As SecureProtocol

    ''' <summary>
    ''' Handed unchanged to ProxyClientFactory.CreateProxyClient to pick the kind of proxy client.
    ''' </summary>
    Public Property ProxyProtocol As ProxyType
        Get
            Return _proxyProtocol
        End Get

        Set(value As ProxyType)
            _proxyProtocol = value
        End Set
    End Property


    ''' <summary>
    ''' SSL performs the TLS handshake inside Connect; TLS upgrades a plain session with STARTTLS
    ''' after the first EHLO; any other value keeps the session in plain text.
    ''' </summary>
    Public Property Protocol As SecureProtocol
        Get
            Return _protocol
        End Get

        Set(value As SecureProtocol)
            _protocol = value
        End Set
    End Property

    Public Property ProxyHost As String
        Get
            Return _proxyHost
        End Get
        Set(value As String)
            _proxyHost = value
        End Set
    End Property

    ''' <summary>
    ''' A stored 0, which is also the default before any assignment, is reported as 1080.
    ''' </summary>
    Public Property ProxyPort As Integer
        Get
            If _proxyPort = 0 Then
                Return 1080
            Else
                Return _proxyPort
            End If

        End Get
        Set(value As Integer)
            _proxyPort = value
        End Set
    End Property

    ''' <summary>
    ''' A stored 0 is reported as 25. SendMsgOnly reads this value when it reconnects after a MAIL
    ''' FROM failure.
    ''' </summary>
    Public Property SMTPPort As Integer
        Get
            If _smtpPort = 0 Then
                Return 25
            Else
                Return _smtpPort
            End If

        End Get
        Set(value As Integer)
            _smtpPort = value
        End Set
    End Property

    Public Property ProxyUser As String
        Get
            Return _proxyUser
        End Get
        Set(value As String)
            _proxyUser = value
        End Set
    End Property

    Public Property ProxyPasswd As String
        Get
            Return _proxyPasswd
        End Get
        Set(value As String)
            _proxyPasswd = value
        End Set
    End Property

    Public Property SMTPServer As String
        Get
            Return _smtpServer
        End Get
        Set(value As String)
            _smtpServer = value
        End Set
    End Property

    Public Property SMTPUser As String
        Get
            Return _smtpUser
        End Get
        Set(value As String)
            _smtpUser = value
        End Set
    End Property

    Public Property SMTPPasswd As String
        Get
            Return _smtpPasswd
        End Get
        Set(value As String)
            _smtpPasswd = value
        End Set
    End Property

    ''' <summary>
    ''' Frees the connection without sending QUIT; QuitSession has to run first for a polite close.
    ''' </summary>
    Public Sub Disconnect()
        ' A plain connection leaves _sslStream as Nothing; Resume Next lets the error on the Close
        ' call be skipped so the socket below is still closed.
        On Error Resume Next
        RaiseEvent Progress(16, "Disconnecting from the SMTP server...")

        ' The stream was built with leaveInnerStreamOpen False, so closing it also closes the
        ' network stream underneath.
        _sslStream.Close()
        _sslStream = Nothing

        _tcp.Close()
        _tcp = Nothing

    End Sub


    ''' <summary>
    ''' Connect is required first. Runs the greeting, EHLO and login steps, then sends QUIT, but
    ''' leaves the socket open for Disconnect.
    ''' </summary>
    Function TestLogon() As Boolean
        Dim loggedOn As Boolean
        loggedOn = StartSession()
        QuitSession()
        Return loggedOn
    End Function

    ''' <summary>
    ''' Opens the TCP connection and, for SSL, completes the handshake. The result is True only when
    ''' the socket is connected, or for SSL only when the stream is authenticated; exceptions become
    ''' ErrorOccurred and False.
    ''' </summary>
    Function Connect(smtpServer As String, Optional smtpPort As Integer = 25) As Boolean
        RaiseEvent Progress(0, "Searching and connecting to the SMTP server...")

        ' Out-of-range ports are replaced with 25, e.g. 0 or 70000 both give 25.
        If smtpPort < 1 OrElse smtpPort > 65535 Then
            _smtpPort = 25
        Else
            _smtpPort = smtpPort
        End If
        Try

            If ProxyHost.Length > 0 Then
                Dim proxy As IProxyClient = Nothing

                Dim factory As ProxyClientFactory = New ProxyClientFactory()
                ' Proxy credentials are passed only when a proxy user name is set; the password
                ' alone is ignored.
                If ProxyUser.Length > 0 Then
                    proxy = factory.CreateProxyClient(ProxyProtocol, ProxyHost, ProxyPort, ProxyUser, ProxyPasswd)
                Else
                    proxy = factory.CreateProxyClient(ProxyProtocol, ProxyHost, ProxyPort)
                End If

                _tcp = proxy.CreateConnection(smtpServer, _smtpPort)
            Else
                _tcp = New Net.Sockets.TcpClient(smtpServer, _smtpPort)
            End If
            ' The timeouts are in milliseconds and limit how long a blocking send or receive may
            ' wait on this socket.
            _tcp.SendTimeout = 142222
            _tcp.ReceiveTimeout = 16000

            _smtpServer = smtpServer

            If Protocol = SecureProtocol.SSL Then
                ' ValidateServerCertificate decides whether the server certificate is accepted; a
                ' rejected certificate makes AuthenticateAsClient throw, and the Catch below turns
                ' that into False.
                _sslStream = New Net.Security.SslStream(_tcp.GetStream, False, AddressOf ValidateServerCertificate)


                _sslStream.AuthenticateAsClient(smtpServer)

                Return _sslStream.IsAuthenticated
            Else
                Return _tcp.Connected
            End If


        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)

            Return False
        End Try


    End Function

    ''' <summary>
    ''' Needs an open connection from Connect. Reads the greeting, does EHLO, STARTTLS and login as
    ''' StartSession does, hands the message to SendMsgOnly and finally sends QUIT. Returns True
    ''' only when SendMsgOnly reports success; Exit Try on any failed step falls through to Return
    ''' False.
    ''' </summary>
    Function SendMsg(tmm As TMailMessage) As Boolean
        Dim data As String = String.Empty

        Try
            If Protocol = SecureProtocol.SSL Then
                If Not _sslStream.IsAuthenticated Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    Exit Try

                End If
            Else
                If Not _tcp.Connected Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    Exit Try

                End If
            End If


            ' This first read is the server greeting; it must start with "2" or the session stops
            ' here.
            data = ReceiveData()
            If Left(data, 1) <> "2" Then
                RaiseEvent ErrorOccurred("Error occurred after connected: " & data)
                Exit Try

            End If

            RaiseEvent Progress(1, "Authenticating the logon information...")

            ' EHLO is sent at this point only when a login is needed or a STARTTLS upgrade
            ' follows; the Else branch sends it without reading, leaving its reply for the check
            ' at the end.
            If SMTPUser.Length > 0 OrElse Protocol = SecureProtocol.TLS Then
                SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
                data = ReceiveData()
                If Left(data, 1) <> "2" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent EHLO command: " & data)
                    Exit Try
                End If

                ' After STARTTLS the SslStream wraps the same network stream, and once it is
                ' authenticated SendData and ReceiveData go through it. EHLO is repeated because
                ' the session starts over after the handshake; that reply is discarded before a
                ' login, and without one it is the reply checked below.
                If Protocol = SecureProtocol.TLS Then
                    SendData("STARTTLS" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    ' SMTP reply codes starting with "2" mean success and "3" mean the server
                    ' wants more input, so either is accepted at each step below.
                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent STARTTLS command: " & data)
                        Exit Try
                    End If

                    _sslStream = New Net.Security.SslStream(_tcp.GetStream, False, AddressOf ValidateServerCertificate)

                    _sslStream.AuthenticateAsClient(SMTPServer)

                    SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
                    If SMTPUser.Length > 0 Then ReceiveData()
                End If

                If SMTPUser.Length > 0 Then
                    SendData("AUTH LOGIN" & Chr(13) & Chr(10))
                    data = ReceiveData()

                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent AUTH LOGIN command: " & data)
                        Exit Try

                    End If

                    ' AUTH LOGIN expects the user name and password each as Base64 of their bytes,
                    ' here the UTF-8 bytes.
                    SendData(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(SMTPUser)) & Chr(13) & Chr(10))
                    data = ReceiveData()

                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after encrypted user name: " & data)
                        Exit Try

                    End If

                    ' The reply to the password is not read here; the shared read after this block
                    ' checks it.
                    SendData(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(SMTPPasswd)) & Chr(13) & Chr(10))
                End If
            Else
                SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
            End If


            ' Depending on the branch, this reply belongs to the password, to the EHLO after
            ' STARTTLS, or to the only EHLO sent.
            data = ReceiveData()
            If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                RaiseEvent ErrorOccurred("Error occurred after logged in: " & data)
                Exit Try

            End If

            ' QUIT is sent whether or not the message was accepted, but the socket stays open for
            ' the caller to close.
            Dim sent As Boolean = SendMsgOnly(tmm)
            QuitSession()
            If sent Then
                Return True
            End If


        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Shows an information box with OK and Cancel; choosing OK starts explorer with a web address.
    ''' Resume Next makes any failure in these calls pass silently.
    ''' </summary>
    Shared Sub About()
        On Error Resume Next
        Dim strAbout As String = String.Empty
        strAbout = strAbout & "* TALMELIX .NET SMTP Component"
        strAbout = strAbout & " / Trial Edition"
        strAbout = strAbout & vbCrLf & vbCrLf & "* Member of TALMELIX Mail Solution"
        strAbout = strAbout & vbCrLf & vbCrLf & "* Version 2.0 (Build 060)"
        strAbout = strAbout & vbCrLf & vbCrLf & "* Copyright © 2004-2019 ZaldaNor Software Inc. All rights reserved."
        strAbout = strAbout & vbCrLf & "---------------------------------------------------------------------------"
        strAbout = strAbout & vbCrLf & "* Limitation of Trial Edition:" & vbCrLf & "   1. Only Supports 1 KB- eMail Body for Evaluation Purpose" & vbCrLf & "   2. Has a Short Self-recommendation Ad at the End of Your Message"
        strAbout = strAbout & vbCrLf & "---------------------------------------------------------------------------"
        strAbout = strAbout & vbCrLf & "* Please Click <OK> to Know More Detail"


        If MsgBox(strAbout, MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "About TALMELIX .NET SMTP Component") = MsgBoxResult.Ok Then
            Shell("explorer " & Chr(34) & "https://www.product.example/smtp-component/" & Chr(34), AppWinStyle.MaximizedFocus)
        End If


    End Sub

    ''' <summary>
    ''' Accepts the server certificate only when the TLS layer reports no policy errors at all, such
    ''' as a name mismatch or a broken chain.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        If (sslPolicyErrors = Net.Security.SslPolicyErrors.None) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 and writes it to whichever channel is active. Errors are raised as
    ''' events and not thrown, so the caller keeps going and finds the problem on its next read.
    ''' </summary>
    Private Sub SendData(data As String)
        Try

            If Not _sslStream Is Nothing AndAlso _sslStream.IsAuthenticated Then
                _sslStream.Write(System.Text.Encoding.UTF8.GetBytes(data))
                _sslStream.Flush()
            Else
                _tcp.Client.Send(System.Text.Encoding.UTF8.GetBytes(data))
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Performs one read and returns whatever bytes arrived as UTF-8 text; it does not wait for a
    ''' complete multi-line reply. Callers check only its first character.
    ''' </summary>
    Private Function ReceiveData() As String
        Dim buff(1024) As Byte
        Dim myLen As Integer


        Try


            If Not _sslStream Is Nothing AndAlso _sslStream.IsAuthenticated Then
                ' The SSL read asks for at most 1024 bytes; the socket read below may fill all
                ' 1025 slots of buff, since buff(1024) declares indexes 0 to 1024.
                myLen = _sslStream.Read(buff, 0, 1024)

                Return System.Text.Encoding.UTF8.GetString(buff, 0, myLen)
            Else
                myLen = _tcp.Client.Receive(buff)
                Return System.Text.Encoding.UTF8.GetString(buff, 0, myLen)
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
            ' The empty result makes every caller's first-character check fail, so a read error
            ' ends the current step as a failure.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Runs the same greeting, EHLO, STARTTLS and AUTH LOGIN sequence as SendMsg, but returns at
    ''' the first failure. TestLogon uses it directly, and SendMsgOnly uses it to log in again after
    ''' reconnecting; it expects Connect to have run already.
    ''' </summary>
    Private Function StartSession() As Boolean
        Dim data As String = String.Empty

        Try
            If Protocol = SecureProtocol.SSL Then
                If Not _sslStream.IsAuthenticated Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    Return False
                End If
            Else
                If Not _tcp.Connected Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    Return False
                End If
            End If

            data = ReceiveData()
            If Left(data, 1) <> "2" Then
                RaiseEvent ErrorOccurred("Error occurred after connected: " & data)
                Return False

            End If

            RaiseEvent Progress(1, "Authenticating the logon information...")

            If SMTPUser.Length > 0 OrElse Protocol = SecureProtocol.TLS Then
                SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
                data = ReceiveData()
                If Left(data, 1) <> "2" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent EHLO command: " & data)
                    Return False
                End If

                If Protocol = SecureProtocol.TLS Then
                    SendData("STARTTLS" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent STARTTLS command: " & data)
                        Return False
                    End If

                    ' The TLS stream wraps the same network stream after the server accepts
                    ' STARTTLS; from here on SendData and ReceiveData use it.
                    _sslStream = New Net.Security.SslStream(_tcp.GetStream, False, AddressOf ValidateServerCertificate)

                    _sslStream.AuthenticateAsClient(SMTPServer)

                    SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
                    If SMTPUser.Length > 0 Then ReceiveData()
                End If

                If SMTPUser.Length > 0 Then
                    SendData("AUTH LOGIN" & Chr(13) & Chr(10))
                    data = ReceiveData()

                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent AUTH LOGIN command: " & data)
                        Return False
                    End If

                    SendData(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(SMTPUser)) & Chr(13) & Chr(10))
                    data = ReceiveData()

                    If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after encrypted user name: " & data)
                        Return False
                    End If

                    SendData(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(SMTPPasswd)) & Chr(13) & Chr(10))
                End If
            Else
                SendData("EHLO " & SMTPServer & Chr(13) & Chr(10))
            End If

            ' True is returned only when this last reply starts with "2" or "3".
            data = ReceiveData()
            If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                RaiseEvent ErrorOccurred("Error occurred after logged in: " & data)
                Return False
            End If

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
            Return False

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Writes one message on a session that is already logged in: MAIL FROM, RCPT TO for each
    ''' recipient, DATA, headers, a multipart/mixed body and the ending dot. HTML bodies get their
    ''' local img, background and bgsound sources replaced by cid: references and the files sent as
    ''' extra parts. Returns True only when the server accepts the ending dot.
    ''' </summary>
    Private Function SendMsgOnly(tmm As TMailMessage) As Boolean
        Dim savedBody As String
        Dim innerResources As Collection
        Dim n As Integer
        Dim backPic As String
        Dim backSnd As String
        Dim data As String = String.Empty
        Dim I As Integer
        Dim s As String = String.Empty
        Dim J As Integer
        Dim strInnerResources As String = String.Empty

        ' Holds FileInfo objects for local img sources in the order found; Collection indexes
        ' start at 1.
        innerResources = New Collection
        backPic = String.Empty
        backSnd = String.Empty

        savedBody = String.Empty

        Try
            If Protocol = SecureProtocol.SSL Then
                If Not _sslStream.IsAuthenticated Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    GoTo lblError
                End If
            Else
                If Not _tcp.Connected Then
                    RaiseEvent ErrorOccurred("Lost SMTP connection.")
                    GoTo lblError
                End If
            End If

            With tmm
                ' The body is cut to its first 1024 characters before the notice is added, e.g. a
                ' 3000-character body keeps characters 1 to 1024.
                .Body = Left(.Body, 1024)

                If .IsBodyHtml Then
                    .Body = .Body & "<br /><br />This message was sent by TALMELIX .NET SMTP Component: For developing the (E)SMTP based eMailing applications in .NET framework.<br /><a href=" & Chr(34) & "https://www.product.example/smtp-component/" & Chr(34) & ">Know More Detail</a>"
                Else
                    .Body = .Body & vbCrLf & vbCrLf & "This message was sent by TALMELIX .NET SMTP Component: For developing the (E)SMTP based eMailing applications in .NET framework." & vbCrLf & "https://www.product.example/smtp-component/"
                End If
                ' savedBody keeps the body after truncation and the notice, but before any cid:
                ' rewriting. Both exits write it back, so the caller's message never keeps the
                ' rewritten markup.
                savedBody = .Body

                ' At most one retry: the first rejected MAIL FROM raises n to 1 and the session is
                ' rebuilt; a second rejection makes n 2 and ends with an error. n is reused later
                ' as the part counter.
                While True
                    RaiseEvent Progress(2, "Sending the envelope...")
                    SendData("MAIL FROM: <" & .Sender.Address & ">" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    If Left(data, 1) <> "2" Then
                        n += 1
                        If n >= 2 Then
                            RaiseEvent ErrorOccurred("Error occurred after sent MAIL FROM command: " & data)
                            GoTo lblError

                        End If
                        ' The old session is ended and closed, then Connect and StartSession
                        ' rebuild it with the stored server and port before MAIL FROM is sent
                        ' again.
                        QuitSession()
                        Disconnect()

                        Connect(SMTPServer, SMTPPort)
                        If StartSession() = False Then
                            RaiseEvent ErrorOccurred("Error occurred after sent MAIL FROM command: " & data)
                            GoTo lblError
                        End If
                    Else
                        Exit While
                    End If

                End While
            End With

            With tmm
                ' To, CC and Bcc addresses all get RCPT TO commands, but only To and CC show up in
                ' the headers below, so Bcc recipients stay hidden from each other.
                For Each address As Net.Mail.MailAddress In .To
                    SendData("RCPT TO: <" & address.Address & ">" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    If Left(data, 1) <> "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (To) command: " & data)
                        GoTo lblError

                    End If
                Next

                For Each address As Net.Mail.MailAddress In .CC
                    SendData("RCPT TO: <" & address.Address & ">" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    If Left(data, 1) <> "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (CC) command: " & data)
                        GoTo lblError
                    End If
                Next

                For Each address As Net.Mail.MailAddress In .Bcc
                    SendData("RCPT TO: <" & address.Address & ">" & Chr(13) & Chr(10))
                    data = ReceiveData()
                    If Left(data, 1) <> "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (BCC) command: " & data)
                        GoTo lblError
                    End If
                Next

                ' DATA normally answers with a 354 reply, which is why a leading "3" is accepted
                ' here.
                SendData("DATA" & Chr(13) & Chr(10))
                data = ReceiveData()
                If Left(data, 1) <> "2" AndAlso Left(data, 1) <> "3" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent DATA command: " & data)
                    GoTo lblError

                End If


                RaiseEvent Progress(3, "Sending mail header...")

                s = ""
                If Not .ReplyTo Is Nothing AndAlso .ReplyTo.Address.Length > 0 Then
                    ' Display names are sent as UTF-8 Base64 encoded words; an empty or blank name
                    ' is replaced by the user part of the address, e.g. "user@host" with no name
                    ' encodes "user".
                    s = "Reply-To: " & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(.ReplyTo.DisplayName.Trim.Length < 1, .ReplyTo.User, .ReplyTo.DisplayName).ToString)) & "?=" & Chr(34) & " <" & .ReplyTo.Address & ">" & Chr(13) & Chr(10)
                    SendData(s)
                    s = ""
                End If

                If .From.Address.Length > 0 Then
                    s = "From: " & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(.From.DisplayName.Trim.Length < 1, .From.User, .From.DisplayName).ToString)) & "?=" & Chr(34) & " <" & .From.Address & ">" & Chr(13) & Chr(10)
                    SendData(s)
                    s = ""
                End If

                If .To.Count > 0 Then
                    s = s & "To: "
                    For Each address As Net.Mail.MailAddress In .To
                        s = s & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(address.DisplayName.Trim.Length < 1, address.User, address.DisplayName).ToString)) & "?=" & Chr(34) & " <" & address.Address & ">, "
                    Next

                    ' Removes the final ", " left by the loop before ending the header line.
                    s = Left(s, s.Length - 2) & Chr(13) & Chr(10)
                    SendData(s)
                Else
                    ' With no To addresses, a placeholder header is written instead.
                    s = s & "To: <Undisclosed-Recipient>" & Chr(13) & Chr(10)
                    SendData(s)
                End If

                s = ""
                If .CC.Count > 0 Then
                    s = s & "Cc: "
                    For Each address As Net.Mail.MailAddress In .CC
                        s = s & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(address.DisplayName.Trim.Length < 1, address.User, address.DisplayName).ToString)) & "?=" & Chr(34) & " <" & address.Address & ">, "
                    Next

                    s = Left(s, s.Length - 2) & Chr(13) & Chr(10)
                    SendData(s)
                    s = ""
                End If

                ' SendTime is sent verbatim when given; otherwise the date is built from the local
                ' clock and its offset from UTC, e.g. "+0100".
                If .SendTime.Trim.Length = 0 Then
                    ' Weekday counted from Sunday gives 1 for Sunday through 7 for Saturday; the
                    ' SelfService helpers receive that number and the month number. The day of the
                    ' month is written without padding.
                    s = s & "Date: " & SelfService.GetEnglishWeekdayName(Weekday(Now, FirstDayOfWeek.Sunday)) & ", " & Now.Day & " " & SelfService.GetEnglishMonthName(Month(Now)) & " " & Year(Now) & " " & Format(Now(), "HH:mm:ss") & " " & Replace(Format(Now(), "zzz"), ":", "") & Chr(13) & Chr(10)
                Else
                    s = s & "Date: " & .SendTime & Chr(13) & Chr(10)
                End If
                SendData(s)

                If .Subject.Trim.Length > 0 Then
                    ' A blank subject omits the Subject header completely; otherwise the full
                    ' subject goes out as one UTF-8 Base64 encoded word.
                    s = "Subject: =?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(.Subject)) & "?=" & Chr(13) & Chr(10)
                    SendData(s)
                End If

                ' The ID joins three GetRndString pieces of 12, 8 and 8 characters taken from
                ' digits and lowercase letters.
                s = "Message-ID: <" & SelfService.GetRndString("0123456789abcdefghijklmnopqrstuvwxyz", 12) & "$" & SelfService.GetRndString("0123456789abcdefghijklmnopqrstuvwxyz", 8) & "$" & SelfService.GetRndString("0123456789abcdefghijklmnopqrstuvwxyz", 8) & "$@com>" & Chr(13) & Chr(10)
                SendData(s)
                s = "MIME-Version: 1.0" & Chr(13) & Chr(10)
                SendData(s)

                ' Every part below, and the closing line, uses this same boundary string, so
                ' changing it means changing every copy.
                s = "Content-Type: multipart/mixed;" & Chr(13) & Chr(10) & Chr(9) & "boundary=" & Chr(34) & "====000TALMELIX.eMail.SMTP.Separator====" & Chr(34) & Chr(13) & Chr(10)
                SendData(s)
                ' High priority maps to 2, Low to 4, and any other value to 3.
                s = "X-Priority: " & IIf(.Priority = Net.Mail.MailPriority.High, "2", IIf(.Priority = Net.Mail.MailPriority.Low, "4", "3")).ToString & Chr(13) & Chr(10)
                SendData(s)
                s = "X-Mailer: TALMELIX .NET SMTP Component" & Chr(13) & Chr(10)
                SendData(s)
                s = "X-CompanyURL: https://www.vendor.example/" & Chr(13) & Chr(10)
                SendData(s)

                ' The receipt goes to ReceiptReceiver when it has an address, and to the From
                ' address otherwise.
                If .Receipt Then
                    If .ReceiptReceiver Is Nothing OrElse .ReceiptReceiver.Address.Trim.Length = 0 Then
                        s = "Disposition-Notification-To: " & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(.From.DisplayName.Trim.Length < 1, .From.User, .From.DisplayName).ToString)) & "?=" & Chr(34) & " <" & .From.Address & ">" & Chr(13) & Chr(10)
                    Else
                        s = "Disposition-Notification-To: " & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(IIf(.ReceiptReceiver.DisplayName.Trim.Length < 1, .ReceiptReceiver.User, .ReceiptReceiver.DisplayName).ToString)) & "?=" & Chr(34) & " <" & .ReceiptReceiver.Address & ">" & Chr(13) & Chr(10)
                    End If

                    SendData(s)
                End If

                ' The empty line ends the header block; everything after it is body.
                SendData(Chr(13) & Chr(10))
                RaiseEvent Progress(4, "Sending mail body...")

                s = "This is a multi-part message in MIME format." & Chr(13) & Chr(10) & Chr(13) & Chr(10)
                SendData(s)

                s = "--====000TALMELIX.eMail.SMTP.Separator====" & Chr(13) & Chr(10)
                SendData(s)

                ' s keeps this Content-Type prefix until the charset is appended after lblNext, so
                ' the resource handling in between must not change s.
                If .IsBodyHtml Then
                    s = "Content-Type: text/html; "
                Else
                    s = "Content-Type: text/plain; "
                    ' Plain-text bodies skip all resource rewriting; innerResources stays empty
                    ' and backPic and backSnd stay empty, so no extra parts are sent.
                    GoTo lblNext
                End If

                RaiseEvent Progress(5, "Processing inner resources...")


                I = 0
                strInnerResources = ""
                While True
                    J = InStr(1, LCase(.Body), "<img", vbBinaryCompare)
                    If J < 1 Then
                        Exit While
                    Else
                        strInnerResources = strInnerResources & Mid(.Body, 1, J + 3)
                        .Body = Mid(.Body, J + 4)
                        J = InStr(1, LCase(.Body), "src", vbBinaryCompare)
                        If J < 1 Then
                            Exit While
                        Else
                            strInnerResources = strInnerResources & Mid(.Body, 1, J + 2)
                            .Body = Mid(.Body, J + 3)

                            J = InStr(1, LCase(.Body), "http://", vbBinaryCompare)
                            ' A web address counts only if it appears before the next ">", meaning
                            ' inside the same tag; such a source is left as it is, and the loop
                            ' moves on to the next tag.
                            If J > 0 Then
                                If J < InStr(1, .Body, ">", vbBinaryCompare) Then
                                    Continue While
                                End If
                            End If

                            J = InStr(1, LCase(.Body), "https://", vbBinaryCompare)
                            If J > 0 Then
                                If J < InStr(1, .Body, ">", vbBinaryCompare) Then
                                    Continue While
                                End If
                            End If

                            J = InStr(1, .Body, Chr(34), vbBinaryCompare)
                            If J < 1 Then
                                Exit While
                            Else
                                strInnerResources = strInnerResources & Mid(.Body, 1, J - 1)
                                .Body = Mid(.Body, J + 1)
                                strInnerResources = strInnerResources & Chr(34) & "cid:TNMSINNERRESOURCES" & Format(I, "00") & Chr(34)

                                J = InStr(1, .Body, Chr(34), vbBinaryCompare)
                                If J < 1 Then
                                    Exit While
                                Else
                                    ' The quoted text must be a form System.Uri accepts as
                                    ' absolute, such as a file URI or a rooted path; LocalPath
                                    ' turns it into the file path that is read later.
                                    innerResources.Add(New IO.FileInfo(New System.Uri(Mid(.Body, 1, J - 1)).LocalPath))
                                    .Body = Mid(.Body, J + 1)

                                    I = I + 1
                                End If

                            End If
                        End If
                    End If
                End While

                .Body = strInnerResources & .Body

                RaiseEvent Progress(6, "Processing the background picture...")

                strInnerResources = ""
                ' Only the first background attribute is handled. In the quoted form, J + 10 keeps
                ' background= and J + 12 skips the opening quote; the quotes around the old value
                ' are left out of the rewritten markup.
                J = InStr(1, LCase(.Body), "background=" & Chr(34), vbBinaryCompare)
                If J < 1 Then
                    J = InStr(1, LCase(.Body), "background=", vbBinaryCompare)
                    If J >= 1 Then
                        strInnerResources = strInnerResources & Mid(.Body, 1, J + 10)
                        .Body = Mid(.Body, J + 11)
                        J = InStr(1, .Body, " ", vbBinaryCompare)

                        I = InStr(1, .Body, ">", vbBinaryCompare)

                        ' An unquoted value ends at the first space, or at ">" when no space comes
                        ' before it, e.g. background=bg.gif> gives backPic "bg.gif".
                        If J < 1 OrElse J > I Then
                            backPic = Mid(.Body, 1, I - 1)
                            .Body = strInnerResources & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, I)
                        Else
                            backPic = Mid(.Body, 1, J - 1)
                            .Body = strInnerResources & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, J)
                        End If
                    End If

                Else
                    strInnerResources = strInnerResources & Mid(.Body, 1, J + 10)
                    .Body = Mid(.Body, J + 12)
                    J = InStr(1, .Body, Chr(34), vbBinaryCompare)
                    backPic = Mid(.Body, 1, J - 1)
                    .Body = strInnerResources & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, J + 1)
                End If
                ' A web address stays in the markup, as web img sources do, and is sent as no part.
                If LCase(backPic) Like "http://*" OrElse LCase(backPic) Like "https://*" Then
                    ' Only the first placeholder is replaced, and quotes are added back around the
                    ' web address.
                    .Body = Replace(.Body, "cid:TNMSBACKGROUNDPICTURE", Chr(34) & backPic & Chr(34), 1, 1)
                    backPic = String.Empty
                End If

                RaiseEvent Progress(7, "Processing the background sound...")

                strInnerResources = ""
                ' Only the first bgsound tag is handled, searched without regard to case; its
                ' quoted src value is replaced by cid:TNMSBACKGROUNDSOUND with no quotes.
                J = InStr(1, UCase(.Body), "<BGSOUND", vbBinaryCompare)
                If J >= 1 Then
                    strInnerResources = strInnerResources & Mid(.Body, 1, J + 7)
                    .Body = Mid(.Body, J + 8)
                    J = InStr(1, LCase(.Body), "src", vbBinaryCompare)
                    If J >= 1 Then
                        strInnerResources = strInnerResources & Mid(.Body, 1, J + 2)
                        .Body = Mid(.Body, J + 3)
                        J = InStr(1, .Body, Chr(34), vbBinaryCompare)
                        If J >= 1 Then
                            strInnerResources = strInnerResources & Mid(.Body, 1, J - 1)
                            .Body = Mid(.Body, J + 1)
                            strInnerResources = strInnerResources & "cid:TNMSBACKGROUNDSOUND"
                            J = InStr(1, .Body, Chr(34), vbBinaryCompare)
                            If J >= 1 Then
                                backSnd = Mid(.Body, 1, J - 1)
                                .Body = strInnerResources & Mid(.Body, J + 1)
                            End If
                        End If
                    End If
                End If
                ' A web address for the sound is put back, and no part is sent for it, as with the
                ' background picture.
                If LCase(backSnd) Like "http://*" OrElse LCase(backSnd) Like "https://*" Then
                    .Body = Replace(.Body, "cid:TNMSBACKGROUNDSOUND", Chr(34) & backSnd & Chr(34), 1, 1)
                    backSnd = String.Empty
                End If

lblNext:
                RaiseEvent Progress(8, "Sending the content...")

                ' Finishes the Content-Type line that was started before the branch, for either
                ' text/html or text/plain.
                s = s & "charset=" & Chr(34) & "utf-8" & Chr(34) & Chr(13) & Chr(10)
                SendData(s)
                s = "Content-Transfer-Encoding: base64" & Chr(13) & Chr(10) & Chr(13) & Chr(10)
                SendData(s)

                ' The whole body is sent as one block of Base64, split into lines by the
                ' formatting option.
                SendData(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(.Body), Base64FormattingOptions.InsertLineBreaks))
                SendData(Chr(13) & Chr(10))

                RaiseEvent Progress(9, "Sending the inner resources...")

                ' Each local image becomes an inline part whose Content-ID matches the cid written
                ' into the markup; the file is read fully when its part is sent.
                For n = 1 To innerResources.Count

                    SendData(Chr(13) & Chr(10))
                    SendData("--====000TALMELIX.eMail.SMTP.Separator====" & Chr(13) & Chr(10))
                    SendData("Content-Type: application/octet-stream; name=" & Chr(34) & DirectCast(innerResources(n), IO.FileInfo).Name & Chr(34) & Chr(13) & Chr(10))

                    SendData("Content-Disposition: inline; filename=" & Chr(34) & DirectCast(innerResources(n), IO.FileInfo).Name & Chr(34) & Chr(13) & Chr(10))

                    SendData("Content-Transfer-Encoding: base64" & Chr(13) & Chr(10))
                    SendData("Content-ID: <TNMSINNERRESOURCES" & Format(n - 1, "00") & ">" & Chr(13) & Chr(10))
                    SendData(Chr(13) & Chr(10))

                    SendData(Convert.ToBase64String(System.IO.File.ReadAllBytes(DirectCast(innerResources(n), IO.FileInfo).FullName), Base64FormattingOptions.InsertLineBreaks))
                    SendData(Chr(13) & Chr(10))
                Next

                RaiseEvent Progress(10, "Sending the background picture...")
                If backPic.Length > 0 Then
                    SendData(Chr(13) & Chr(10))
                    SendData("--====000TALMELIX.eMail.SMTP.Separator====" & Chr(13) & Chr(10))
                    ' The background picture and the sound parts carry the fixed name "f" and a
                    ' fixed Content-ID that matches their placeholders.
                    SendData("Content-Type: application/octet-stream; name=" & Chr(34) & "f" & Chr(34) & Chr(13) & Chr(10))
                    SendData("Content-Transfer-Encoding: base64" & Chr(13) & Chr(10))
                    SendData("Content-ID: <TNMSBACKGROUNDPICTURE>" & Chr(13) & Chr(10))
                    SendData(Chr(13) & Chr(10))

                    SendData(Convert.ToBase64String(System.IO.File.ReadAllBytes(backPic), Base64FormattingOptions.InsertLineBreaks))
                    SendData(Chr(13) & Chr(10))
                End If

                RaiseEvent Progress(11, "Sending the background sound...")
                If Len(backSnd) > 0 Then
                    SendData(Chr(13) & Chr(10))
                    SendData("--====000TALMELIX.eMail.SMTP.Separator====" & Chr(13) & Chr(10))
                    SendData("Content-Type: application/octet-stream; name=" & Chr(34) & "f" & Chr(34) & Chr(13) & Chr(10))
                    SendData("Content-Transfer-Encoding: base64" & Chr(13) & Chr(10))
                    SendData("Content-ID: <TNMSBACKGROUNDSOUND>" & Chr(13) & Chr(10))
                    SendData(Chr(13) & Chr(10))

                    SendData(Convert.ToBase64String(System.IO.File.ReadAllBytes(backSnd), Base64FormattingOptions.InsertLineBreaks))
                    SendData(Chr(13) & Chr(10))
                End If

                RaiseEvent Progress(12, "Sending the attachments...")

                s = ""

                If Not (.Attachments Is Nothing) Then

                    ' Each attachment is handled as a FileInfo: its name goes into both headers as
                    ' a UTF-8 encoded word, and its whole content is read into memory and Base64
                    ' encoded.
                    For Each fi As IO.FileInfo In .Attachments
                        SendData(Chr(13) & Chr(10))
                        SendData("--====000TALMELIX.eMail.SMTP.Separator====" & Chr(13) & Chr(10))
                        SendData("Content-Type: application/octet-stream; name=" & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(fi.Name)) & "?=" & Chr(34) & Chr(13) & Chr(10))
                        SendData("Content-Transfer-Encoding: base64" & Chr(13) & Chr(10))
                        SendData("Content-Disposition: attachment; filename=" & Chr(34) & "=?UTF-8?B?" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(fi.Name)) & "?=" & Chr(34) & Chr(13) & Chr(10) & Chr(13) & Chr(10))
                        SendData(Convert.ToBase64String(System.IO.File.ReadAllBytes(fi.FullName), Base64FormattingOptions.InsertLineBreaks))
                        SendData(Chr(13) & Chr(10))
                    Next

                End If

                SendData(Chr(13) & Chr(10))
                ' The boundary with a trailing "--" closes the multipart body.
                SendData(Chr(13) & Chr(10) & "--====000TALMELIX.eMail.SMTP.Separator====--")

                RaiseEvent Progress(13, "Sending the end tag...")
                ' A line holding only a dot ends the DATA section; the message counts as accepted
                ' only when the reply starts with "2".
                SendData(Chr(13) & Chr(10) & "." & Chr(13) & Chr(10))
                data = ReceiveData()
                If Left(data, 1) <> "2" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent END tag: " & data)
                    GoTo lblError
                End If
            End With

            RaiseEvent Progress(14, "Finished!")

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
            GoTo lblError
        End Try

        tmm.Body = savedBody
        Return True

lblError:
        tmm.Body = savedBody

        Return False
    End Function

    ''' <summary>
    ''' Sends QUIT without reading the reply and reports only send-side exceptions; the socket stays
    ''' open until Disconnect.
    ''' </summary>
    Private Sub QuitSession()
        Try
            RaiseEvent Progress(15, "Quitting the SMTP session...")
            SendData("QUIT" & Chr(13) & Chr(10))

        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try

    End Sub

End Class
