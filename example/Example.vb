''' <summary>
''' The component's one short example: shows About, checks addresses, or connects to a mail
''' server and tests the logon or sends one message, printing each event as it comes.
''' </summary>
Module Example

    ''' <summary>
    ''' Printed by ShowUsage for any argument list Main cannot act on, and for an unknown NAME in a
    ''' NAME=VALUE argument.
    ''' </summary>
    Const USAGE As String = "Usage: Example about" & vbLf &
        "       Example check ADDRESS..." & vbLf &
        "       Example logon|send NAME=VALUE..." & vbLf &
        "  server, port, protocol (None, SSL or TLS), user, password," & vbLf &
        "  proxyhost, proxyport, proxytype (Socks5 or Http), proxyuser, proxypassword;" & vbLf &
        "  for send: from, to, cc, bcc (comma-separated), replyto, subject, body or html (a file)," & vbLf &
        "  attach (a file, more than once), priority (High, Normal or Low), receipt, sendtime"

    ''' <summary>
    ''' The only names accepted in NAME=VALUE arguments. A name is matched after the part before the
    ''' first '=' is lower-cased, so "Server=x" counts as "server".
    ''' </summary>
    ReadOnly Names As String() = {"server", "port", "protocol", "user", "password", "proxyhost", "proxyport", "proxytype", "proxyuser", "proxypassword",
        "from", "to", "cc", "bcc", "replyto", "subject", "body", "html", "attach", "priority", "receipt", "sendtime"}

    ''' <summary>
    ''' Returns the exit code: 0 for about, check, or a logon or send that succeeded, and 1 for
    ''' usage or any failure.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' "about" must stand alone. "check" with no address falls through, and the verb check
        ' further down then prints usage.
        If args.Length = 1 AndAlso args(0) = "about" Then
            TSMTP.About()
            Return 0
        ElseIf args.Length > 1 AndAlso args(0) = "check" Then
            For Each address As String In args.Skip(1)
                Console.WriteLine(address & " " & TMailMessage.CheckAddress(address))
            Next
            Return 0
        End If

        Dim values As New Dictionary(Of String, String)
        Dim attachments As New List(Of String)
        ' Arguments are read from the second one, since the first is the verb. The value is
        ' everything after the name and its '=', so "to=a=b" gives "a=b".
        For Each arg As String In args.Skip(1)
            Dim name As String = arg.Split("="c)(0).ToLowerInvariant()
            If Not arg.Contains("=") OrElse Not Names.Contains(name) Then Return ShowUsage()
            ' attach may be given more than once and keeps each file in order. Any other repeated
            ' name keeps its last value.
            If name = "attach" Then
                attachments.Add(arg.Substring(name.Length + 1))
            Else
                values(name) = arg.Substring(name.Length + 1)
            End If
        Next
        ' The fallback is used only when the name is absent. A name given with an empty value
        ' stays empty.
        Dim value = Function(name As String, fallback As String) If(values.ContainsKey(name), values(name), fallback)
        ' An empty argument list reaches this point because the parsing loop does nothing. The
        ' length test is checked first, so args(0) is never read on an empty array.
        If args.Length = 0 OrElse Not {"logon", "send"}.Contains(args(0)) OrElse Not values.ContainsKey("server") OrElse
            (args(0) = "send" AndAlso Not (values.ContainsKey("from") AndAlso values.ContainsKey("to"))) Then Return ShowUsage()

        Dim smtp As New TSMTP()
        ' Both handlers are attached before Connect, so connection events are printed too.
        AddHandler smtp.Progress, Sub(id, desc) Console.WriteLine(id & " " & desc)
        AddHandler smtp.ErrorOccurred, Sub(desc) Console.WriteLine("Error: " & desc)
        smtp.Protocol = [Enum].Parse(GetType(SecureProtocol), value("protocol", "None"), True)
        smtp.SMTPUser = value("user", "")
        smtp.SMTPPasswd = value("password", "")
        smtp.ProxyHost = value("proxyhost", "")
        smtp.ProxyPort = CInt(value("proxyport", "0"))
        smtp.ProxyProtocol = [Enum].Parse(GetType(ProxyType), value("proxytype", "Socks5"), True)
        smtp.ProxyUser = value("proxyuser", "")
        smtp.ProxyPasswd = value("proxypassword", "")

        ' The port defaults to 25. If Connect fails, result stays False and neither logon nor send
        ' is tried.
        Dim result As Boolean = smtp.Connect(values("server"), CInt(value("port", "25")))
        If result AndAlso args(0) = "logon" Then
            result = smtp.TestLogon()
        ElseIf result Then
            Dim m As New TMailMessage()
            m.From = New MailAddress(values("from"))
            m.Sender = m.From
            m.To.Add(values("to"))
            If values.ContainsKey("cc") Then m.CC.Add(values("cc"))
            If values.ContainsKey("bcc") Then m.Bcc.Add(values("bcc"))
            If values.ContainsKey("replyto") Then m.ReplyTo = New MailAddress(values("replyto"))
            m.Subject = value("subject", "")
            ' The presence of html selects an HTML body, read from that file. Any body value is
            ' then ignored.
            m.IsBodyHtml = values.ContainsKey("html")
            m.Body = If(m.IsBodyHtml, File.ReadAllText(value("html", "")), value("body", ""))
            For Each file As String In attachments
                m.Attachments.Add(New FileInfo(file))
            Next
            m.Priority = [Enum].Parse(GetType(MailPriority), value("priority", "Normal"), True)
            ' Any receipt argument asks for a receipt. Only a non-empty value also names the
            ' receiver, so "receipt=" requests one with no receiver set.
            m.Receipt = values.ContainsKey("receipt")
            If value("receipt", "").Length > 0 Then m.ReceiptReceiver = New MailAddress(values("receipt"))
            m.SendTime = value("sendtime", "")
            result = smtp.SendMsg(m)
        End If
        ' Runs after every outcome, a failed Connect included.
        smtp.Disconnect()

        Console.WriteLine("Result: " & result)
        Return If(result, 0, 1)
    End Function

    Function ShowUsage() As Integer
        Console.WriteLine(USAGE)
        Return 1
    End Function

End Module
