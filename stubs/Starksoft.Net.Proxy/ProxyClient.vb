' Stand-in for the Starksoft proxy library, which no registry here serves. It holds only what
' TSMTP.Connect calls, and does the real work: SOCKS5 (RFC 1928, with RFC 1929 user name and
' password when they are given) and HTTP CONNECT.

Public Enum ProxyType
    Socks5
    Http
End Enum

Public Interface IProxyClient
    ''' <summary>
    ''' Returns a TcpClient connected to the proxy, with the tunnel to the destination open.
    ''' </summary>
    Function CreateConnection(destinationHost As String, destinationPort As Integer) As TcpClient
End Interface

Public Class ProxyClientFactory

    Public Function CreateProxyClient(type As ProxyType, proxyHost As String, proxyPort As Integer) As IProxyClient
        Return CreateProxyClient(type, proxyHost, proxyPort, String.Empty, String.Empty)
    End Function

    Public Function CreateProxyClient(type As ProxyType, proxyHost As String, proxyPort As Integer, proxyUserName As String, proxyPassword As String) As IProxyClient
        Return New ProxyClient(type, proxyHost, proxyPort, proxyUserName, proxyPassword)
    End Function

End Class

Friend Class ProxyClient
    Implements IProxyClient

    Private ReadOnly _type As ProxyType
    Private ReadOnly _proxyHost As String
    Private ReadOnly _proxyPort As Integer
    Private ReadOnly _proxyUserName As String
    Private ReadOnly _proxyPassword As String

    Public Sub New(type As ProxyType, proxyHost As String, proxyPort As Integer, proxyUserName As String, proxyPassword As String)
        _type = type
        _proxyHost = proxyHost
        _proxyPort = proxyPort
        _proxyUserName = proxyUserName
        _proxyPassword = proxyPassword
    End Sub

    Public Function CreateConnection(destinationHost As String, destinationPort As Integer) As TcpClient Implements IProxyClient.CreateConnection
        Dim client As New TcpClient(_proxyHost, _proxyPort)
        Try
            If _type = ProxyType.Http Then
                OpenHttpTunnel(client.GetStream(), destinationHost, destinationPort)
            Else
                OpenSocks5Tunnel(client.GetStream(), destinationHost, destinationPort)
            End If
        Catch
            client.Close()
            Throw
        End Try
        Return client
    End Function

    ''' <summary>
    ''' Reads exactly count bytes, so nothing that follows the proxy's reply is consumed.
    ''' </summary>
    Private Shared Function ReadBytes(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim got As Integer = stream.Read(buffer, done, count - done)
            If got = 0 Then Throw New IOException("The proxy closed the connection.")
            done += got
        End While
        Return buffer
    End Function

    Private Sub OpenSocks5Tunnel(stream As NetworkStream, destinationHost As String, destinationPort As Integer)
        ' Offers "no authentication", and "user name and password" as well when a user is given.
        Dim withLogin As Boolean = Not String.IsNullOrEmpty(_proxyUserName)
        If withLogin Then
            stream.Write(New Byte() {5, 2, 0, 2}, 0, 4)
        Else
            stream.Write(New Byte() {5, 1, 0}, 0, 3)
        End If
        Dim method As Byte = ReadBytes(stream, 2)(1)
        If method = 2 AndAlso withLogin Then
            Dim user As Byte() = Encoding.UTF8.GetBytes(_proxyUserName)
            Dim pass As Byte() = Encoding.UTF8.GetBytes(If(_proxyPassword, String.Empty))
            Dim login As New MemoryStream()
            login.WriteByte(1)
            login.WriteByte(CByte(user.Length))
            login.Write(user, 0, user.Length)
            login.WriteByte(CByte(pass.Length))
            login.Write(pass, 0, pass.Length)
            stream.Write(login.ToArray(), 0, CInt(login.Length))
            If ReadBytes(stream, 2)(1) <> 0 Then Throw New IOException("The SOCKS5 proxy refused the user name and password.")
        ElseIf method <> 0 Then
            Throw New IOException("The SOCKS5 proxy accepts none of the offered authentication methods.")
        End If

        ' CONNECT by domain name.
        Dim host As Byte() = Encoding.ASCII.GetBytes(destinationHost)
        Dim request As New MemoryStream()
        request.Write(New Byte() {5, 1, 0, 3, CByte(host.Length)}, 0, 5)
        request.Write(host, 0, host.Length)
        request.WriteByte(CByte(destinationPort >> 8))
        request.WriteByte(CByte(destinationPort And &HFF))
        stream.Write(request.ToArray(), 0, CInt(request.Length))

        Dim reply As Byte() = ReadBytes(stream, 4)
        If reply(1) <> 0 Then Throw New IOException("The SOCKS5 proxy refused the connection, reply code " & reply(1) & ".")
        ' The bound address: IPv4, a domain name with its length byte first, or IPv6; then the port.
        Select Case reply(3)
            Case 1
                ReadBytes(stream, 4 + 2)
            Case 3
                ReadBytes(stream, ReadBytes(stream, 1)(0) + 2)
            Case Else
                ReadBytes(stream, 16 + 2)
        End Select
    End Sub

    Private Sub OpenHttpTunnel(stream As NetworkStream, destinationHost As String, destinationPort As Integer)
        Dim target As String = destinationHost & ":" & destinationPort
        Dim request As String = "CONNECT " & target & " HTTP/1.1" & vbCrLf & "Host: " & target & vbCrLf
        If Not String.IsNullOrEmpty(_proxyUserName) Then
            request &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_proxyUserName & ":" & _proxyPassword)) & vbCrLf
        End If
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(request & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)

        ' The reply is read byte by byte up to its blank line.
        Dim reply As New StringBuilder()
        While Not reply.ToString().EndsWith(vbCrLf & vbCrLf)
            reply.Append(ChrW(ReadBytes(stream, 1)(0)))
        End While
        Dim status As String() = reply.ToString().Split(" "c)
        If status.Length < 2 OrElse status(1) <> "200" Then
            Throw New IOException("The HTTP proxy refused the tunnel: " & reply.ToString().Split(ChrW(13))(0))
        End If
    End Sub

End Class
