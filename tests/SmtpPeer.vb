''' <summary>
''' A small SMTP server on 127.0.0.1 for the tests. Each reply, multi-line EHLO replies included,
''' goes out in one write, as TSMTP reads one reply per socket read. It offers STARTTLS, or speaks
''' TLS from the start, with a certificate for the name localhost only; checks AUTH LOGIN; can
''' refuse one RCPT address and the first MAIL FROM; records the envelope, the DATA text and
''' whether it came over TLS.
''' </summary>
Public Class SmtpPeer
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ImplicitTls As Boolean
    Public User As String = "ann"
    Public Password As String = "secret"
    Public RefuseRcpt As String = String.Empty
    Public RefuseFirstMailFrom As Boolean
    Public ReadOnly Envelope As New List(Of String)
    Public Data As String
    Public DataOverTls As Boolean
    Public Connections As Integer

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private Shared ReadOnly Certificate As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certs", "localhost.p12"), "test")

    Public Sub New()
        _listener.Start()
        Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim client As TcpClient = _listener.AcceptTcpClient()
                Connections += 1
                Try
                    Session(client)
                Catch
                    ' A failed handshake or a dropped client ends that session only.
                Finally
                    client.Close()
                End Try
            Loop
        Catch
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Session(client As TcpClient)
        Dim s As Stream = client.GetStream()
        If ImplicitTls Then s = Secure(s)
        Reply(s, "220 localhost ESMTP")
        Do
            Dim line As String = ReadLine(s)
            If line Is Nothing Then Return
            Select Case line.Split(" "c)(0).ToUpperInvariant()
                Case "EHLO"
                    Reply(s, "250-localhost" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN")
                Case "STARTTLS"
                    Reply(s, "220 Ready to start TLS")
                    s = Secure(s)
                Case "AUTH"
                    If Not TypeOf s Is SslStream Then
                        Reply(s, "530 Must issue a STARTTLS command first")
                        Continue Do
                    End If
                    Reply(s, "334 VXNlcm5hbWU6")
                    Dim u As String = Decode(ReadLine(s))
                    Reply(s, "334 UGFzc3dvcmQ6")
                    Dim p As String = Decode(ReadLine(s))
                    Reply(s, If(u = User AndAlso p = Password, "235 Authenticated", "535 Authentication failed"))
                Case "MAIL"
                    If RefuseFirstMailFrom AndAlso Connections = 1 Then
                        Reply(s, "451 Try again later")
                    Else
                        Envelope.Add(line)
                        Reply(s, "250 OK")
                    End If
                Case "RCPT"
                    If RefuseRcpt.Length > 0 AndAlso line.Contains("<" & RefuseRcpt & ">") Then
                        Reply(s, "550 No such user")
                    Else
                        Envelope.Add(line)
                        Reply(s, "250 OK")
                    End If
                Case "DATA"
                    Reply(s, "354 End data with <CR><LF>.<CR><LF>")
                    Dim text As New StringBuilder()
                    Do
                        Dim l As String = ReadLine(s)
                        If l Is Nothing OrElse l = "." Then Exit Do
                        text.Append(l).Append(vbCrLf)
                    Loop
                    Data = text.ToString()
                    DataOverTls = TypeOf s Is SslStream
                    Reply(s, "250 Queued")
                Case "QUIT"
                    Reply(s, "221 Bye")
                    Return
                Case Else
                    Reply(s, "502 Command not implemented")
            End Select
        Loop
    End Sub

    Private Shared Function Secure(s As Stream) As Stream
        Dim ssl As New SslStream(s)
        ssl.AuthenticateAsServer(Certificate)
        Return ssl
    End Function

    Private Shared Sub Reply(s As Stream, text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text & vbCrLf)
        s.Write(bytes, 0, bytes.Length)
        s.Flush()
    End Sub

    Private Shared Function Decode(line As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(line))
    End Function

    ''' <summary>
    ''' Reads one line byte by byte, so nothing past it is taken before a STARTTLS handshake.
    ''' </summary>
    Private Shared Function ReadLine(s As Stream) As String
        Dim bytes As New MemoryStream()
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then Exit Do
            bytes.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray()).TrimEnd(ChrW(13))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub

End Class
