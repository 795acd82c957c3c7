' Stand-in for the Starksoft.Net.Proxy library, which NuGet does not serve: the proxy client
' types that SMTP.Connect calls, written from that caller. It does the real HTTP CONNECT and
' SOCKS5 (RFC 1928, RFC 1929) handshakes and throws on a refusal.

''' <summary>
''' The kind of proxy server.
''' </summary>
Public Enum ProxyType
    ''' <summary>An HTTP proxy, through CONNECT.</summary>
    Http
    ''' <summary>A SOCKS5 proxy.</summary>
    Socks5
End Enum

''' <summary>
''' Opens TCP connections through a proxy server.
''' </summary>
Public Interface IProxyClient
    ''' <summary>
    ''' Connects to host:port through the proxy.
    ''' </summary>
    ''' <returns>A TcpClient connected to host:port.</returns>
    Function CreateConnection(ByVal destinationHost As String, ByVal destinationPort As Integer) As TcpClient
End Interface

''' <summary>
''' Makes proxy clients.
''' </summary>
Public Class ProxyClientFactory

    ''' <summary>
    ''' Makes a proxy client that logs on to no proxy.
    ''' </summary>
    Public Function CreateProxyClient(ByVal type As ProxyType, ByVal proxyHost As String, ByVal proxyPort As Integer) As IProxyClient
        Return New ProxyClient(type, proxyHost, proxyPort, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Makes a proxy client that logs on to the proxy as proxyUserName.
    ''' </summary>
    Public Function CreateProxyClient(ByVal type As ProxyType, ByVal proxyHost As String, ByVal proxyPort As Integer, ByVal proxyUserName As String, ByVal proxyPassword As String) As IProxyClient
        Return New ProxyClient(type, proxyHost, proxyPort, proxyUserName, proxyPassword)
    End Function
End Class

Friend Class ProxyClient
    Implements IProxyClient

    Private ReadOnly _type As ProxyType
    Private ReadOnly _proxyHost As String
    Private ReadOnly _proxyPort As Integer
    Private ReadOnly _user As String
    Private ReadOnly _password As String

    Public Sub New(ByVal type As ProxyType, ByVal proxyHost As String, ByVal proxyPort As Integer, ByVal user As String, ByVal password As String)
        _type = type
        _proxyHost = proxyHost
        _proxyPort = proxyPort
        _user = user
        _password = password
    End Sub

    Public Function CreateConnection(ByVal destinationHost As String, ByVal destinationPort As Integer) As TcpClient Implements IProxyClient.CreateConnection
        Dim tcp As New TcpClient(_proxyHost, _proxyPort)
        Try
            If _type = ProxyType.Http Then
                HttpConnect(tcp.GetStream(), destinationHost, destinationPort)
            Else
                Socks5Connect(tcp.GetStream(), destinationHost, destinationPort)
            End If
        Catch
            tcp.Close()
            Throw
        End Try
        Return tcp
    End Function

    Private Sub HttpConnect(ByVal stream As NetworkStream, ByVal host As String, ByVal port As Integer)
        Dim request As String = "CONNECT " & host & ":" & port & " HTTP/1.1" & vbCrLf & "Host: " & host & ":" & port & vbCrLf
        If _user.Length > 0 Then
            request &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_user & ":" & _password)) & vbCrLf
        End If
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(request & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)
        ' The reply is read a byte at a time up to its blank line, so that nothing the
        ' destination sends after it is taken from the stream.
        Dim reply As New StringBuilder
        Do Until reply.ToString.EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Throw New ProxyException("The HTTP proxy closed the connection: " & reply.ToString)
            reply.Append(ChrW(b))
        Loop
        Dim statusLine As String() = reply.ToString.Split(" "c)
        If statusLine.Length < 2 OrElse statusLine(1) <> "200" Then
            Throw New ProxyException("The HTTP proxy refused CONNECT: " & reply.ToString.Trim)
        End If
    End Sub

    Private Sub Socks5Connect(ByVal stream As NetworkStream, ByVal host As String, ByVal port As Integer)
        ' Offers one method: 0 (no authentication), or 2 (username/password) when a user is given.
        Dim method As Byte = If(_user.Length > 0, CByte(2), CByte(0))
        stream.Write(New Byte() {5, 1, method}, 0, 3)
        Dim reply As Byte() = ReadExactly(stream, 2)
        If reply(1) <> method Then Throw New ProxyException("The SOCKS5 proxy accepted no offered method: " & BitConverter.ToString(reply))
        If method = 2 Then
            Dim user As Byte() = Encoding.UTF8.GetBytes(_user)
            Dim password As Byte() = Encoding.UTF8.GetBytes(_password)
            Dim logon As New List(Of Byte) From {1, CByte(user.Length)}
            logon.AddRange(user)
            logon.Add(CByte(password.Length))
            logon.AddRange(password)
            stream.Write(logon.ToArray(), 0, logon.Count)
            reply = ReadExactly(stream, 2)
            If reply(1) <> 0 Then Throw New ProxyException("The SOCKS5 proxy refused the user name and password: " & BitConverter.ToString(reply))
        End If
        Dim hostBytes As Byte() = Encoding.ASCII.GetBytes(host)
        Dim request As New List(Of Byte) From {5, 1, 0, 3, CByte(hostBytes.Length)}
        request.AddRange(hostBytes)
        request.Add(CByte(port >> 8))
        request.Add(CByte(port And &HFF))
        stream.Write(request.ToArray(), 0, request.Count)
        reply = ReadExactly(stream, 4)
        If reply(1) <> 0 Then Throw New ProxyException("The SOCKS5 proxy refused CONNECT: " & BitConverter.ToString(reply))
        ' The bound address follows, of a length given by its type, then two bytes of port.
        Select Case reply(3)
            Case 1
                ReadExactly(stream, 4 + 2)
            Case 4
                ReadExactly(stream, 16 + 2)
            Case Else
                ReadExactly(stream, ReadExactly(stream, 1)(0) + 2)
        End Select
    End Sub

    Private Shared Function ReadExactly(ByVal stream As NetworkStream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        stream.ReadExactly(buffer, 0, count)
        Return buffer
    End Function
End Class

''' <summary>
''' A proxy server refused the connection.
''' </summary>
Public Class ProxyException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
