' Tests of SMTP as a caller uses it, against stubs/MailServer on 127.0.0.1, reading what the
' server received. tests/run.sh makes the certificate that MAILSERVER_CERT and MAILSERVER_KEY
' name and trusts it through SSL_CERT_FILE.
Public Class SMTPTests
    Implements IDisposable

    ''' <summary>
    ''' Every server that StartServer creates saves into this one store, and each test asserts on
    ''' its Received queue; the queue is FIFO, so messages keep their send order.
    ''' </summary>
    Private ReadOnly _store As New PrintingMessageStore
    Private ReadOnly _errors As New List(Of String)
    ''' <summary>
    ''' StartServer hands this token to each server's StartAsync, and Dispose cancels it to stop
    ''' them.
    ''' </summary>
    Private ReadOnly _stop As New CancellationTokenSource
    Private ReadOnly _processes As New List(Of Process)
    ''' <summary>
    ''' Temporary folder for the tinyproxy config and the test files; Dispose deletes it with
    ''' everything inside.
    ''' </summary>
    Private ReadOnly _files As String = IO.Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' Order matters: servers and proxy processes are stopped before the folder they may read from
    ''' is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _stop.Cancel()
        For Each proxy As Process In _processes
            proxy.Kill()
        Next
        IO.Directory.Delete(_files, True)
    End Sub

    ''' <summary>
    ''' All listeners are started before any port is read, so the ports returned are distinct;
    ''' stopping them frees the ports for the server or proxy to bind.
    ''' </summary>
    Private Shared Function FreePorts(ByVal count As Integer) As Integer()
        Dim listeners As TcpListener() = Enumerable.Range(0, count).Select(Function(i) New TcpListener(IPAddress.Loopback, 0)).ToArray()
        For Each listener As TcpListener In listeners
            listener.Start()
        Next
        FreePorts = listeners.Select(Function(l) CType(l.LocalEndpoint, IPEndPoint).Port).ToArray()
        For Each listener As TcpListener In listeners
            listener.Stop()
        Next
    End Function

    ''' <summary>
    ''' Polls up to 100 times, 100 ms apart, about 10 s in all, and returns quietly after the last
    ''' failure, so a listener that never comes up shows as a later failed assertion.
    ''' </summary>
    Private Shared Sub WaitForPort(ByVal port As Integer)
        For i As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' Starts the mail server; gives its plain, SSL and STARTTLS ports.
    Private Function StartServer(Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing, Optional ByVal filter As IMailboxFilter = Nothing) As Integer()
        ' Index 0 is the plain endpoint, 1 the implicit TLS endpoint and 2 the STARTTLS endpoint,
        ' matching portIndex in the SecureProtocol theory.
        Dim ports As Integer() = FreePorts(3)
        Dim certificate As X509Certificate2 = X509Certificate2.CreateFromPemFile(Environment.GetEnvironmentVariable("MAILSERVER_CERT"), Environment.GetEnvironmentVariable("MAILSERVER_KEY"))
        ' StartAsync is not awaited: the server runs until _stop is cancelled, and the WaitForPort
        ' loop is what holds the test until every endpoint accepts connections.
        CreateServer(_store, ports(0), user, password, certificate, ports(1), ports(2), filter).StartAsync(_stop.Token)
        For Each port As Integer In ports
            WaitForPort(port)
        Next
        Return ports
    End Function

    ' Starts microsocks or tinyproxy on loopback; gives its port.
    Private Function StartProxy(ByVal type As ProxyType, ByVal user As String, ByVal password As String) As Integer
        Dim port As Integer = FreePorts(1)(0)
        Dim info As ProcessStartInfo
        If type = ProxyType.Socks5 Then
            Dim arguments As New List(Of String) From {"-i", "127.0.0.1", "-p", port.ToString()}
            ' microsocks is asked for credentials only when a user is given, which matches the
            ' SOCKS5 theory row with an empty user.
            If user.Length > 0 Then arguments.AddRange({"-u", user, "-P", password})
            info = New ProcessStartInfo("microsocks", arguments)
        Else
            Dim config As String = IO.Path.Combine(_files, "tinyproxy.conf")
            ' The BasicAuth line is always written, so the HTTP proxy always demands credentials;
            ' the only HTTP theory row supplies them.
            IO.File.WriteAllText(config, "Port " & port & vbLf & "Listen 127.0.0.1" & vbLf & "Allow 127.0.0.1" & vbLf & "BasicAuth " & user & " " & password & vbLf)
            info = New ProcessStartInfo("tinyproxy", {"-d", "-c", config})
        End If
        ' Kept so Dispose can kill the proxy process.
        _processes.Add(Process.Start(info))
        WaitForPort(port)
        Return port
    End Function

    ''' <summary>
    ''' Each error text is collected in _errors, so assertions can inspect it and failure messages
    ''' can show it.
    ''' </summary>
    Private Function NewSMTP(Optional ByVal protocol As SecureProtocol = SecureProtocol.None, Optional ByVal user As String = "", Optional ByVal password As String = "") As SMTP
        Dim smtp As New SMTP With {.Protocol = protocol, .SMTPUser = user, .SMTPPasswd = password}
        AddHandler smtp.ErrorOccurred, Sub(desc) _errors.Add(desc)
        Return smtp
    End Function

    Private Shared Function NewMessage() As TMailMessage
        Dim tmm As New TMailMessage With {.Subject = "Hello", .Body = "Body text"}
        ' Sender feeds MAIL FROM and From feeds the header; both are set here.
        tmm.Sender.Address = "alice@example.com"
        tmm.From.Address = "alice@example.com"
        tmm.To.Add("bob@example.com")
        Return tmm
    End Function

    ' Connect, SendMsg and Disconnect; gives what SendMsg gave.
    Private Function Send(ByVal smtp As SMTP, ByVal host As String, ByVal port As Integer, ByVal tmm As TMailMessage) As Boolean
        ' A failed Connect fails the test at once and shows the collected errors; SendMsg's result
        ' is returned so a caller can still expect False.
        Assert.True(smtp.Connect(host, port), String.Join(vbLf, _errors))
        Send = smtp.SendMsg(tmm)
        smtp.Disconnect()
    End Function

    Private Shared Function Parse(ByVal mail As ReceivedMail) As MimeMessage
        ' The stored data is turned back into UTF-8 bytes so MimeKit can parse the message as the
        ' server received it.
        Return MimeMessage.Load(New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(mail.Data)))
    End Function

    Private Shared Function PartBytes(ByVal part As MimePart) As Byte()
        Using stream As New IO.MemoryStream
            ' DecodeTo undoes the transfer encoding, so the result can be compared with the raw
            ' file bytes.
            part.Content.DecodeTo(stream)
            Return stream.ToArray()
        End Using
    End Function

    Private Function WriteFile(ByVal name As String, ByVal seed As Byte) As String
        Dim path As String = IO.Path.Combine(_files, name)
        ' The six bytes include 0, 255, LF and CR, which any text handling or line-ending change
        ' would alter; the seed makes each file's content differ.
        IO.File.WriteAllBytes(path, {seed, 0, 255, CByte(seed + 1), 10, 13})
        Return path
    End Function

    <Fact>
    Public Sub SendMsg_Plain_DeliversToEveryRecipientAndWritesHeaders()
        Dim port As Integer = StartServer()(0)
        Dim tmm As TMailMessage = NewMessage()
        ' The non-ASCII display name and subject check that headers are encoded in a form MimeKit
        ' decodes back unchanged.
        tmm.From.DisplayName = "Zoë Ålund"
        tmm.Subject = "Grüße"
        tmm.CC.Add("carol@example.com")
        tmm.Bcc.Add("dave@example.com")
        tmm.Priority = 1
        Assert.True(Send(NewSMTP(), "127.0.0.1", port, tmm), String.Join(vbLf, _errors))
        Dim mail As ReceivedMail = Assert.Single(_store.Received)
        ' All three addresses, Bcc included, must arrive as RCPT TO in this order.
        Assert.Equal({"bob@example.com", "carol@example.com", "dave@example.com"}, mail.Recipients)
        ' The Bcc address must appear nowhere in the data, so no header names it.
        Assert.DoesNotContain("dave@", mail.Data)
        ' Expects the invariant English form: weekday, day without a leading zero, month,
        ' four-digit year, time, then the offset with its colon removed, so +01:00 becomes +0100.
        Assert.Matches("Date: " & Now.ToString("ddd, d MMM yyyy ", Globalization.CultureInfo.InvariantCulture) & "\d\d:\d\d:\d\d " & Regex.Escape(Now.ToString("zzz").Replace(":", "")) & vbCrLf, mail.Data)
        Dim message As MimeMessage = Parse(mail)
        Assert.Equal("Zoë Ålund", message.From.Mailboxes.Single().Name)
        Assert.Equal("Grüße", message.Subject)
        Assert.Equal("1", message.Headers("X-Priority"))
        Assert.Equal("Body text", message.TextBody)
    End Sub

    <Fact>
    Public Sub SendMsg_AuthLogin_RightPasswordSendsWrongPasswordFails()
        Dim port As Integer = StartServer("alice", "secret")(0)
        Assert.True(Send(NewSMTP(user:="alice", password:="secret"), "127.0.0.1", port, NewMessage()), String.Join(vbLf, _errors))
        Assert.Empty(_errors)
        Assert.False(Send(NewSMTP(user:="alice", password:="wrong"), "127.0.0.1", port, NewMessage()))
        ' With the wrong password, SendMsg returns False and reports an error whose code starts
        ' with 5; only the first message is stored.
        Assert.Contains(_errors, Function(e) e.StartsWith("Error occurred after logged in: 5"))
        Assert.Single(_store.Received)
    End Sub

    <Theory>
    <InlineData(SecureProtocol.SSL, 1, "alice")>
    <InlineData(SecureProtocol.TLS, 2, "alice")>
    <InlineData(SecureProtocol.TLS, 2, "")>
    Public Sub SendMsg_SecureProtocol_LogsOnAndSendsEncrypted(ByVal protocol As SecureProtocol, ByVal portIndex As Integer, ByVal user As String)
        Dim ports As Integer() = StartServer("alice", "secret")
        ' Ports 1 and 2 select SSL or STARTTLS; the row with an empty user sends over STARTTLS
        ' without logging on.
        Assert.True(Send(NewSMTP(protocol, user, "secret"), "localhost", ports(portIndex), NewMessage()), String.Join(vbLf, _errors))
        ' Secure comes from context.Pipe.IsSecure, so True means the data arrived over TLS.
        Assert.True(Assert.Single(_store.Received).Secure)
    End Sub

    <Fact>
    Public Sub SendMsgOnly_OneSession_SendsTwiceAndRetriesRefusedMailFromOnce()
        Dim refusals As Integer = 0
        ' The sender filter accepts only when the decremented value is negative; with refusals set
        ' to 1, the first MAIL FROM gives 0 and is refused, and the retry gives -1 and is
        ' accepted; with 2, the values are 1 and then 0, so both attempts are refused.
        Dim port As Integer = StartServer("alice", "secret", New DelegatingMailboxFilter(Function(sender As IMailbox) Interlocked.Decrement(refusals) < 0))(0)
        Dim smtp As SMTP = NewSMTP(user:="alice", password:="secret")
        Assert.True(smtp.Connect("127.0.0.1", port))
        ' One session carries the logon and every following send; none of them reconnects.
        Assert.True(smtp.TestLogon(), String.Join(vbLf, _errors))
        Assert.True(smtp.SendMsgOnly(NewMessage()))
        Assert.True(smtp.SendMsgOnly(NewMessage()))
        refusals = 1
        Assert.True(smtp.SendMsgOnly(NewMessage()), String.Join(vbLf, _errors))
        refusals = 2
        Assert.False(smtp.SendMsgOnly(NewMessage()))
        smtp.QuitSession()
        smtp.Disconnect()
        ' Three of the four sends succeed, and each stored message must carry its own Message-ID.
        Assert.Equal(3, _store.Received.Select(Function(m) Parse(m).Headers("Message-ID")).Distinct().Count())
        Assert.Contains(_errors, Function(e) e.StartsWith("Error occurred after sent MAIL FROM command: 5"))
    End Sub

    <Fact>
    Public Sub SendMsg_HtmlBody_SendsLocalFilesAsCidParts()
        Dim port As Integer = StartServer()(0)
        Dim picture As String = WriteFile("picture.png", 1)
        Dim background As String = WriteFile("background.jpg", 2)
        Dim sound As String = WriteFile("sound.wav", 3)
        Dim tmm As TMailMessage = NewMessage()
        tmm.IsBodyHtml = True
        ' The http and https image links must stay as written, while the local paths in
        ' background, img and bgsound are the ones to embed.
        tmm.Body = "<html><body background=""" & background & """><img src=""http://example.com/a.png""><img src=""https://example.com/b.png""><img src=""" & picture & """><bgsound src=""" & sound & """></body></html>"
        Dim body As String = tmm.Body
        Assert.True(Send(NewSMTP(), "127.0.0.1", port, tmm), String.Join(vbLf, _errors))
        ' The caller's Body is left as it was; only the sent copy is rewritten.
        Assert.Equal(body, tmm.Body)
        Dim message As MimeMessage = Parse(Assert.Single(_store.Received))
        ' Each local path becomes an unquoted cid reference: inner images are numbered from 00,
        ' and the background picture and sound get fixed ids.
        Assert.Equal("<html><body background=cid:TNMSBACKGROUNDPICTURE><img src=""http://example.com/a.png""><img src=""https://example.com/b.png""><img src=cid:TNMSINNERRESOURCES00><bgsound src=cid:TNMSBACKGROUNDSOUND></body></html>", message.HtmlBody)
        For Each file As (Path As String, ContentId As String) In {(picture, "TNMSINNERRESOURCES00"), (background, "TNMSBACKGROUNDPICTURE"), (sound, "TNMSBACKGROUNDSOUND")}
            Dim part As MimePart = message.BodyParts.OfType(Of MimePart).Single(Function(p) p.ContentId = file.ContentId)
            Assert.Equal(IO.File.ReadAllBytes(file.Path), PartBytes(part))
        Next
    End Sub

    <Fact>
    Public Sub SendMsg_Attachments_ArriveUnderTheirNames()
        Dim port As Integer = StartServer()(0)
        Dim tmm As TMailMessage = NewMessage()
        tmm.Attachments = New List(Of IO.FileInfo) From {New IO.FileInfo(WriteFile("report.txt", 4)), New IO.FileInfo(WriteFile("Übersicht.bin", 5))}
        ' New Byte(2000) holds 2001 zero bytes, so the encoded part spans many lines.
        IO.File.WriteAllBytes(tmm.Attachments(0).FullName, New Byte(2000) {})
        Assert.True(Send(NewSMTP(), "127.0.0.1", port, tmm), String.Join(vbLf, _errors))
        Dim mail As ReceivedMail = Assert.Single(_store.Received)
        ' No line of the sent data may exceed 998 characters, the SMTP line limit.
        Assert.All(mail.Data.Split(vbCrLf), Sub(line) Assert.InRange(line.Length, 0, 998))
        Dim attachments As MimePart() = Parse(mail).Attachments.OfType(Of MimePart).ToArray()
        ' The second name is non-ASCII, which checks that file names are encoded and decoded.
        Assert.Equal({"report.txt", "Übersicht.bin"}, attachments.Select(Function(a) a.FileName))
        For Each attachment As MimePart In attachments
            Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(_files, attachment.FileName)), PartBytes(attachment))
        Next
    End Sub

    <Fact>
    Public Sub SendMsg_Receipt_GoesToReceiptReceiverElseFrom()
        Dim port As Integer = StartServer()(0)
        Dim tmm As TMailMessage = NewMessage()
        tmm.Receipt = True
        ' The first send has ReceiptReceiver unset, so the receipt header must name From; the same
        ' message is then sent again with ReceiptReceiver set.
        Assert.True(Send(NewSMTP(), "127.0.0.1", port, tmm), String.Join(vbLf, _errors))
        tmm.ReceiptReceiver.Address = "receipts@example.com"
        Assert.True(Send(NewSMTP(), "127.0.0.1", port, tmm), String.Join(vbLf, _errors))
        Dim notified As String() = _store.Received.Select(Function(m) Parse(m).Headers("Disposition-Notification-To")).ToArray()
        Assert.EndsWith("<alice@example.com>", notified(0))
        Assert.EndsWith("<receipts@example.com>", notified(1))
    End Sub

    <Theory>
    <InlineData(ProxyType.Socks5, "", "")>
    <InlineData(ProxyType.Socks5, "proxyuser", "proxypass")>
    <InlineData(ProxyType.Http, "proxyuser", "proxypass")>
    Public Sub Connect_ThroughProxy_SendsAndWrongPasswordFails(ByVal type As ProxyType, ByVal user As String, ByVal password As String)
        Dim port As Integer = StartServer()(0)
        Dim smtp As SMTP = NewSMTP()
        smtp.ProxyProtocol = type
        smtp.ProxyHost = "127.0.0.1"
        ' The proxy gets the same credentials as SMTP, so the first send must pass; the empty-user
        ' row runs microsocks without authentication.
        smtp.ProxyPort = StartProxy(type, user, password)
        smtp.ProxyUser = user
        smtp.ProxyPasswd = password
        Assert.True(Send(smtp, "127.0.0.1", port, NewMessage()), String.Join(vbLf, _errors))
        Assert.Single(_store.Received)
        ' The wrong-password check runs only where the proxy demands credentials, reusing the
        ' disconnected SMTP object.
        If user.Length > 0 Then
            smtp.ProxyPasswd = "wrong"
            Assert.False(smtp.Connect("127.0.0.1", port))
            Assert.NotEmpty(_errors)
        End If
    End Sub

    <Fact>
    Public Sub Connect_NothingListening_FailsAndSendMsgOnlyKeepsBody()
        Dim smtp As SMTP = NewSMTP()
        ' The port was just freed, so nothing listens on it; Connect must return False and report
        ' the error instead of throwing.
        Assert.False(smtp.Connect("127.0.0.1", FreePorts(1)(0)))
        Assert.NotEmpty(_errors)
        Dim tmm As TMailMessage = NewMessage()
        ' Without a connection, SendMsgOnly returns False and leaves Body as it was set.
        Assert.False(smtp.SendMsgOnly(tmm))
        Assert.Equal("Body text", tmm.Body)
    End Sub

    <Fact>
    Public Sub SendMsg_RecipientRefused_Fails()
        ' The recipient filter refuses any mailbox whose user part is "nobody"; it is added as CC,
        ' so the error must name the CC stage.
        Dim port As Integer = StartServer(filter:=New DelegatingMailboxFilter(Function(recipient As IMailbox, sender As IMailbox) recipient.User <> "nobody"))(0)
        Dim tmm As TMailMessage = NewMessage()
        tmm.CC.Add("nobody@example.com")
        Assert.False(Send(NewSMTP(), "127.0.0.1", port, tmm))
        Assert.Contains(_errors, Function(e) e.StartsWith("Error occurred when sending RCPT TO (CC) command: 5"))
        ' The refused recipient stops the send before any data, so nothing is stored.
        Assert.Empty(_store.Received)
    End Sub
End Class
