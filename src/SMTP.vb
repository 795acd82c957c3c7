' Sends e-mail by speaking SMTP directly over a socket, optionally through a proxy and over SSL or
' STARTTLS. Connect opens the TCP link, either direct or through a proxy client, and starts the
' TLS handshake at once in SSL mode. SendMsg reads the greeting, sends EHLO, upgrades with
' STARTTLS in TLS mode and logs in with AUTH LOGIN, then hands over to SendMsgOnly. SendMsgOnly
' writes the envelope and a multipart MIME message, and SendMsg then sends QUIT. Disconnect closes
' both streams. SendData and ReceiveData share _tcp and _sslStream, using the SSL stream whenever
' it exists and is authenticated. Failures surface as ErrorOccurred events and False results
' rather than exceptions.
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports Starksoft.Net.Proxy
Imports GARNEREX.Utility

''' <summary>
''' One instance drives one connection at a time, because the transport lives in the _tcp and
''' _sslStream fields. Connect must run before TestLogon, SendMsg or SendMsgOnly.
''' </summary>
Public Class SMTP

    ''' <summary>
    ''' Created by Connect. It stays the underlying transport after TLS wrapping, and SendData and
    ''' ReceiveData fall back to its socket whenever no authenticated SSL stream exists.
    ''' </summary>
    Private _tcp As TcpClient = Nothing
    ''' <summary>
    ''' Assigned by Connect in SSL mode or after a STARTTLS upgrade. Once it is authenticated, it
    ''' alone carries traffic. Disconnect sets it to Nothing.
    ''' </summary>
    Private _sslStream As SslStream
    Private _proxyHost As String = String.Empty
    ''' <summary>
    ''' Zero means unset; the ProxyPort getter then reports 1080.
    ''' </summary>
    Private _proxyPort As Integer
    Private _proxyUser As String = String.Empty
    Private _proxyPasswd As String = String.Empty
    Private _smtpUser As String = String.Empty
    Private _smtpPasswd As String = String.Empty
    Private _proxyProtocol As ProxyType
    Private _smtpServer As String = String.Empty
    ''' <summary>
    ''' Connect overwrites this with the validated port it actually used, and reconnects read it
    ''' back through SMTPPort.
    ''' </summary>
    Private _smtpPort As Integer
    ''' <summary>
    ''' SSL wraps the connection in TLS immediately in Connect. TLS upgrades a plain session with
    ''' STARTTLS after EHLO. Any other value keeps plain TCP.
    ''' </summary>
    Private _protocol As SecureProtocol

    ''' <summary>
    ''' Occurs on the progress changed.
    ''' </summary>
    ''' <param name="id">The id of changed function.</param>
    ''' <param name="desc">The description text.</param>
    Public Event Progress(ByVal id As Integer, ByVal desc As String)

    ''' <summary>
    ''' Occurs on an error is occured.
    ''' </summary>
    ''' <param name="desc">The description of error.</param>
    Public Event ErrorOccurred(ByVal desc As String)

    ''' <summary>
    ''' Gets or sets the proxy protocol.
    ''' </summary>
    ''' <value>The proxy protocol.</value>
    Property ProxyProtocol() As ProxyType
        Set(ByVal value As ProxyType)
            _proxyProtocol = value
        End Set
        Get
            Return _proxyProtocol
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the protocol.
    ''' </summary>
    ''' <value>The protocol.</value>
    Property Protocol() As SecureProtocol
        Set(ByVal value As SecureProtocol)
            _protocol = value
        End Set
        Get
            Return _protocol
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the proxy host.
    ''' </summary>
    ''' <value>The proxy host.</value>
    Property ProxyHost() As String
        Set(ByVal value As String)
            _proxyHost = value
        End Set
        Get
            Return _proxyHost
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the proxy port.
    ''' </summary>
    ''' <value>The proxy port.</value>
    Property ProxyPort() As Integer
        Set(ByVal value As Integer)
            _proxyPort = value
        End Set
        Get
            ' An unset port reads as 1080, the usual SOCKS port. Negative values are returned as
            ' they are.
            If _proxyPort = 0 Then
                Return 1080
            End If
            Return _proxyPort
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the SMTP port.
    ''' </summary>
    ''' <value>The SMTP port</value>
    ''' <remarks>The default SMTP port is 25.</remarks>
    Property SMTPPort() As Integer
        Set(ByVal value As Integer)
            _smtpPort = value
        End Set
        Get
            ' An unset port reads as 25, so the reconnect in SendMsgOnly still has a usable port.
            If _smtpPort = 0 Then
                Return 25
            End If
            Return _smtpPort
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the proxy user name.
    ''' </summary>
    ''' <value>The proxy user name.</value>
    Property ProxyUser() As String
        Set(ByVal value As String)
            _proxyUser = value
        End Set
        Get
            Return _proxyUser
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the password of proxy server.
    ''' </summary>
    ''' <value>The proxy server password.</value>
    Property ProxyPasswd() As String
        Set(ByVal value As String)
            _proxyPasswd = value
        End Set
        Get
            Return _proxyPasswd
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the SMTP server.
    ''' </summary>
    ''' <value>The SMTP server.</value>
    ''' <remarks>If SMTP port is not set, the default port will be 25.</remarks>
    Property SMTPServer() As String
        Set(ByVal value As String)
            ' Connect overwrites this with its argument. The value is used as the EHLO argument
            ' and as the host name the server certificate is checked against.
            _smtpServer = value
        End Set
        Get
            Return _smtpServer
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets SMTP Authentication user name (If needed).
    ''' </summary>
    ''' <value>The SMTP Authentication user name.</value>
    Property SMTPUser() As String
        Set(ByVal value As String)
            _smtpUser = value
        End Set
        Get
            Return _smtpUser
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets SMTP Authentication password (If needed).
    ''' </summary>
    ''' <value>The SMTP Authentication password.</value>
    Property SMTPPasswd() As String
        Set(ByVal value As String)
            _smtpPasswd = value
        End Set
        Get
            Return _smtpPasswd
        End Get
    End Property

    ''' <summary>
    ''' Disconnects the SMTP server.
    ''' </summary>
    Public Sub Disconnect()
        ' Each close step still runs if an earlier one throws. For example, in plain mode
        ' _sslStream is Nothing, so its Close fails, but _tcp is still closed.
        On Error Resume Next
        ' Progress id 15 is the last step of the 0 to 15 sequence raised by this class.
        RaiseEvent Progress(15, "Disconnecting from the SMTP server...")
        ' The SslStream was created with leaveInnerStreamOpen set to False, so closing it also
        ' closes the network stream beneath it.
        _sslStream.Close()
        _sslStream = Nothing
        _tcp.Close()
        ' Clearing both fields lets a later Connect start from a fresh state.
        _tcp = Nothing
    End Sub

    ''' <summary>
    ''' Tests the SMTP logon status (If need to authentication). 
    ''' </summary>
    ''' <returns><c>true</c> if the logon status is well, <c>false</c> otherwise.</returns>
    Public Function TestLogon() As Boolean
        ' Runs the same greeting, EHLO, STARTTLS and AUTH LOGIN exchange as SendMsg, but reports
        ' only through the return value. SendMsgOnly calls it after reconnecting, leaving the
        ' session ready for MAIL FROM.
        Dim strSMTPS1 As String = String.Empty
        Try
            ' The liveness check matches the transport the mode uses: the TLS session in SSL mode,
            ' the raw socket otherwise.
            If Me.Protocol = SecureProtocol.SSL Then
                If Not _sslStream.IsAuthenticated Then Return False
            Else
                If Not _tcp.Connected Then Return False
            End If
            ' The first read is the server greeting. Only the first digit of the reply code is
            ' checked, and 2 means success.
            If Not Strings.Left(ReceiveData, 1) = "2" Then
                Return False
            End If
            ' Here Not applies only to the length test. With no user name and no TLS, only EHLO is
            ' sent, and its reply is read by the final check.
            If Not SMTPUser.Length > 0 And Protocol <> SecureProtocol.TLS Then
                SendData("EHLO " & SMTPServer & vbCrLf)
            Else
                SendData("EHLO " & SMTPServer & vbCrLf)
                If Not Strings.Left(ReceiveData, 1) = "2" Then
                    Return False
                End If
                If Protocol = SecureProtocol.TLS Then
                    SendData("STARTTLS" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    ' A 2xx or 3xx reply is accepted before the stream is upgraded.
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then Return False
                    ' Wrapping the existing network stream and finishing the handshake switches
                    ' SendData and ReceiveData onto the encrypted channel. EHLO is then repeated
                    ' because the server forgets the pre-TLS session state.
                    _sslStream = New SslStream(_tcp.GetStream(), False, AddressOf ValidateServerCertificate)
                    _sslStream.AuthenticateAsClient(SMTPServer)
                    SendData("EHLO " & SMTPServer & vbCrLf)
                    ' With a user name, the second EHLO reply is read here so that the next read
                    ' is the AUTH reply. Without one, the final check reads it.
                    If SMTPUser.Length > 0 Then ReceiveData()
                End If
                If SMTPUser.Length > 0 Then
                    ' AUTH LOGIN sends the user name and the password as base64 of their UTF-8
                    ' bytes. For example, the user "user" goes out as "dXNlcg==".
                    SendData("AUTH LOGIN" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then Return False
                    SendData(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(SMTPUser)) & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then Return False
                    SendData(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(SMTPPasswd)) & vbCrLf)
                End If
            End If
            ' The last reply is either the EHLO answer or the login result. 2xx or 3xx counts as
            ' success.
            strSMTPS1 = ReceiveData()
            If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then Return False
        Catch ex As Exception
            ' Any exception, including a failed TLS handshake, becomes an ErrorOccurred event and
            ' a False result.
            RaiseEvent ErrorOccurred(ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Connects to the SMTP server.
    ''' </summary>
    ''' <param name="smtpServer">The SMTP server.</param>
    ''' <param name="smtpPort">The smtp port.</param>
    ''' <returns><c>true</c> if connect successful, <c>false</c> otherwise.</returns>
    Public Function Connect(ByVal smtpServer As String, Optional ByVal smtpPort As Integer = 25) As Boolean
        RaiseEvent Progress(0, "Searching and connecting to the SMTP server...")
        ' Ports outside 1 to 65535 fall back to 25. For example, 0 or 70000 both connect to port
        ' 25.
        If smtpPort < 1 Or smtpPort > 65535 Then
            _smtpPort = 25
        Else
            _smtpPort = smtpPort
        End If
        Try
            ' An empty ProxyHost means a direct TCP connection.
            If Not ProxyHost.Length > 0 Then
                _tcp = New TcpClient(smtpServer, _smtpPort)
            Else
                Dim proxyClient As IProxyClient = Nothing
                Dim factory As New ProxyClientFactory
                ' Credentials are passed to the proxy only when a proxy user name is set. A
                ' password without a user name is not used.
                If ProxyUser.Length > 0 Then
                    proxyClient = factory.CreateProxyClient(ProxyProtocol, ProxyHost, ProxyPort, ProxyUser, ProxyPasswd)
                Else
                    proxyClient = factory.CreateProxyClient(ProxyProtocol, ProxyHost, ProxyPort)
                End If
                ' The proxy client returns a TcpClient already tunnelled to the SMTP server, so
                ' the rest of the class treats it like a direct connection.
                _tcp = proxyClient.CreateConnection(smtpServer, _smtpPort)
            End If
            ' These timeouts bound the blocking socket calls in SendData and ReceiveData. When a
            ' receive runs out of time, ReceiveData reports the error and returns an empty reply.
            _tcp.SendTimeout = 142222
            _tcp.ReceiveTimeout = 16000
            ' The server name is stored so that later EHLO commands, the STARTTLS handshake and
            ' the reconnect in SendMsgOnly use the same host.
            _smtpServer = smtpServer
            ' In SSL mode the handshake runs before any SMTP traffic, with the server name checked
            ' against the certificate by ValidateServerCertificate.
            If Protocol = SecureProtocol.SSL Then
                _sslStream = New SslStream(_tcp.GetStream(), False, AddressOf ValidateServerCertificate)
                _sslStream.AuthenticateAsClient(smtpServer)
                Return _sslStream.IsAuthenticated
            Else
                ' In TLS mode only the plain connection is reported here, because the upgrade
                ' happens later in SendMsg or TestLogon.
                Return _tcp.Connected
            End If
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Quits and releases the SMTP connection.
    ''' </summary>
    Public Sub QuitSession()
        ' Sends QUIT without reading the reply and leaves the socket open; Disconnect closes it. A
        ' send failure raises ErrorOccurred instead of throwing.
        Try
            SendData("QUIT" & vbCrLf)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the mail message only.
    ''' </summary>
    ''' <param name="tmm">The TALMELIX mail message.</param>
    ''' <returns><c>true</c> if send successful, <c>false</c> otherwise.</returns>
    Public Function SendMsgOnly(ByVal tmm As TMailMessage) As Boolean
        ' Expects a session that is already greeted and logged in. It sends MAIL FROM, then RCPT
        ' TO for every To, CC and Bcc address, then DATA and the headers. The body follows as
        ' multipart/mixed: a base64 text part, then the inline images, background picture,
        ' background sound and attachments, then the closing boundary and the terminating dot.
        ' HTML bodies are rewritten in place while sending.
        Dim strSMTPS1 As String = String.Empty
        Dim strTemp As String = String.Empty
        Dim strPara As String = String.Empty
        Dim iPos As Integer
        Dim iPos2 As Integer
        Dim iPicCount As Integer
        Dim strBgPic As String = String.Empty
        Dim strBgSd As String = String.Empty
        ' Copy of the caller's body. The HTML processing below overwrites tmm.Body, and the
        ' Finally block restores this copy.
        Dim TMMBody As String = tmm.Body
        ' 1-based Collection of FileInfo objects for local inline images. Item n belongs to the
        ' cid numbered n minus 1.
        Dim oCol As New Collection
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
            With tmm
                Dim objMailAddress As MailAddress
                ' iPos2 counts MAIL FROM failures. The first failure quits, disconnects,
                ' reconnects and logs in again before retrying. The second failure aborts the
                ' send. iPos2 is reused later for background parsing.
                Do
                    RaiseEvent Progress(2, "Sending the envelope...")
                    SendData("MAIL FROM: <" & .Sender.Address & ">" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" Then
                        iPos2 += 1
                        If iPos2 >= 2 Then
                            RaiseEvent ErrorOccurred("Error occurred after sent MAIL FROM command: " & strSMTPS1)
                            Return False
                        End If
                        QuitSession()
                        Disconnect()
                        ' The return value of Connect is not checked here; TestLogon's own
                        ' connection test decides whether to continue.
                        Connect(SMTPServer, SMTPPort)
                        If Not TestLogon() Then
                            RaiseEvent ErrorOccurred("Error occurred after sent MAIL FROM command: " & strSMTPS1)
                            Return False
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                ' Every recipient needs an accepted RCPT TO. A reply not starting with 2 aborts
                ' the whole message.
                For Each objMailAddress In .To
                    SendData("RCPT TO: <" & objMailAddress.Address & ">" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Not Strings.Left(strSMTPS1, 1) = "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (To) command: " & strSMTPS1)
                        Return False
                    End If
                Next
                For Each objMailAddress In .CC
                    SendData("RCPT TO: <" & objMailAddress.Address & ">" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Not Strings.Left(strSMTPS1, 1) = "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (CC) command: " & strSMTPS1)
                        Return False
                    End If
                Next
                ' Bcc addresses get RCPT TO only. No Bcc header is written below, so these
                ' recipients never appear in the message.
                For Each objMailAddress In .Bcc
                    SendData("RCPT TO: <" & objMailAddress.Address & ">" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Not Strings.Left(strSMTPS1, 1) = "2" Then
                        RaiseEvent ErrorOccurred("Error occurred when sending RCPT TO (BCC) command: " & strSMTPS1)
                        Return False
                    End If
                Next
                SendData("DATA" & vbCrLf)
                strSMTPS1 = ReceiveData()
                ' The expected reply is 354, starting with 3. Replies starting with 2 are also
                ' accepted.
                If Not Strings.Left(strSMTPS1, 1) = "2" And Not Strings.Left(strSMTPS1, 1) = "3" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent DATA command: " & strSMTPS1)
                    Return False
                End If
                RaiseEvent Progress(3, "Sending mail header...")
                strTemp = ""
                If .ReplyTo.Address.Length > 0 Then
                    ' A blank display name falls back to the local part of the address, and the
                    ' name is sent as a UTF-8 B encoded-word. For example, "Bob" becomes
                    ' "=?UTF-8?B?Qm9i?=".
                    strTemp = "Reply-To: ""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(.ReplyTo.DisplayName.Trim.Length < 1, .ReplyTo.User, .ReplyTo.DisplayName).ToString)) & "?="" <" & .ReplyTo.Address & ">" & vbCrLf
                    SendData(strTemp)
                    strTemp = ""
                End If
                If .From.Address.Length > 0 Then
                    strTemp = "From: ""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(.From.DisplayName.Trim.Length < 1, .From.User, .From.DisplayName).ToString)) & "?="" <" & .From.Address & ">" & vbCrLf
                    SendData(strTemp)
                    strTemp = ""
                End If
                ' Addresses are joined with ", ", and Left trims the final two characters. With no
                ' To recipients, a placeholder To header is written instead.
                If .To.Count > 0 Then
                    strTemp = strTemp & "To: "
                    For Each objMailAddress In .To
                        strTemp = strTemp & """=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(objMailAddress.DisplayName.Trim.Length < 1, objMailAddress.User, objMailAddress.DisplayName).ToString)) & "?="" <" & objMailAddress.Address & ">, "
                    Next
                    strTemp = Strings.Left(strTemp, strTemp.Length - 2) & vbCrLf
                    SendData(strTemp)
                Else
                    ' strTemp is empty here, so only the placeholder header is sent.
                    strTemp = strTemp & "To: <Undisclosed-Recipient>" & vbCrLf
                    SendData(strTemp)
                End If
                strTemp = ""
                If .CC.Count > 0 Then
                    strTemp = strTemp & "Cc: "
                    For Each objMailAddress In .CC
                        strTemp = strTemp & """=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(objMailAddress.DisplayName.Trim.Length < 1, objMailAddress.User, objMailAddress.DisplayName).ToString)) & "?="" <" & objMailAddress.Address & ">, "
                    Next
                    strTemp = Strings.Left(strTemp, strTemp.Length - 2) & vbCrLf
                    SendData(strTemp)
                    strTemp = ""
                End If
                If .SendTime.Trim.Length = 0 Then
                    ' Weekday and month names come from TDateTime rather than the current
                    ' culture, and the time uses the 24-hour clock followed by the local offset.
                    strTemp = strTemp & "Date: " & TDateTime.GetEnglishWeekdayName(Weekday(Now, FirstDayOfWeek.Sunday)) & ", " & Now.Day & " " & TDateTime.GetEnglishMonthName(Month(Now)) & " " & Year(Now) & " " & Format(Now, "HH:mm:ss") & " " & Format(Now, "zzz").Replace(":", "") & vbCrLf
                Else
                    ' A caller-supplied SendTime is sent verbatim, so it must already be a valid
                    ' date header value.
                    strTemp = strTemp & "Date: " & .SendTime & vbCrLf
                End If
                ' The Date header is sent in both branches.
                SendData(strTemp)
                If .Subject.Trim.Length > 0 Then
                    ' The whole subject becomes one encoded-word. A subject that is blank after
                    ' trimming leaves the Subject header out.
                    strTemp = "Subject: =?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(.Subject)) & "?=" & vbCrLf
                    SendData(strTemp)
                End If
                ' Guid format "N" gives 32 hex digits without hyphens, so each send gets a fresh
                ' identifier.
                strTemp = "Message-ID: <" & Guid.NewGuid().ToString("N") & "@TALMELIX.Net.Mail.SMTP@TALMELIX>" & vbCrLf
                SendData(strTemp)
                strTemp = "MIME-Version: 1.0" & vbCrLf
                SendData(strTemp)
                ' This boundary must match every "--" delimiter line written below character for
                ' character. The final delimiter adds a trailing "--".
                strTemp = "Content-Type: multipart/mixed;" & vbCrLf & vbTab & "boundary=""====000TALMELIX.Net.Mail.SMTPSeparator====""" & vbCrLf
                SendData(strTemp)
                strTemp = "X-Priority: " & .Priority & vbCrLf
                SendData(strTemp)
                strTemp = "X-Mailer: TALMELIX.Net.Mail.SMTP" & vbCrLf
                SendData(strTemp)
                strTemp = "X-CompanyURL: http://www.vendor.example" & vbCrLf
                SendData(strTemp)
                ' The read-receipt address is ReceiptReceiver when its address is not blank, and
                ' the From address otherwise.
                If .Receipt Then
                    If .ReceiptReceiver.Address.Trim.Length = 0 Then
                        strTemp = "Disposition-Notification-To: ""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(.From.DisplayName.Trim.Length < 1, .From.User, .From.DisplayName).ToString)) & "?="" <" & .From.Address & ">" & vbCrLf
                    Else
                        strTemp = "Disposition-Notification-To: ""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(IIf(.ReceiptReceiver.DisplayName.Trim.Length < 1, .ReceiptReceiver.User, .ReceiptReceiver.DisplayName).ToString)) & "?="" <" & .ReceiptReceiver.Address & ">" & vbCrLf
                    End If
                    SendData(strTemp)
                End If
                ' The blank line ends the header section; everything after it is the MIME body.
                SendData(vbCrLf)
                RaiseEvent Progress(4, "Sending mail body...")
                ' Preamble text before the first boundary, which MIME readers skip.
                strTemp = "This is a multi-part message in MIME format." & vbCrLf & vbCrLf
                SendData(strTemp)
                strTemp = "--====000TALMELIX.Net.Mail.SMTPSeparator====" & vbCrLf
                SendData(strTemp)
                If .IsBodyHtml Then
                    strTemp = "Content-Type: text/html; "
                    RaiseEvent Progress(5, "Processing inner resources...")
                    iPicCount = 0
                    strPara = ""
                    ' Each pass copies text up to an img tag's src into strPara and leaves http or
                    ' https sources alone. Local paths become cid names. For example, <img
                    ' src="c:\a.png"> becomes <img src=cid:TNMSINNERRESOURCES00>, with the quotes
                    ' removed and c:\a.png queued in oCol.
                    Do
                        ' Searching a lowercased copy makes the match case-insensitive, and the
                        ' positions found are applied to the original text.
                        iPos = InStr(1, LCase(.Body), "<img", vbBinaryCompare)
                        If iPos < 1 Then Exit Do
                        strPara = strPara & Mid(.Body, 1, iPos + 3)
                        .Body = Mid(.Body, iPos + 4)
                        iPos = InStr(1, LCase(.Body), "src", vbBinaryCompare)
                        If iPos < 1 Then Exit Do
                        strPara = strPara & Mid(.Body, 1, iPos + 2)
                        .Body = Mid(.Body, iPos + 3)
                        iPos = InStr(1, LCase(.Body), "http://", vbBinaryCompare)
                        ' A remote URL before the next ">" skips the rewrite. The text stays in
                        ' .Body and is copied into strPara when the next img tag is found.
                        If iPos > 0 And iPos < InStr(1, .Body, ">", vbBinaryCompare) Then Continue Do
                        iPos = InStr(1, LCase(.Body), "https://", vbBinaryCompare)
                        If iPos > 0 And iPos < InStr(1, .Body, ">", vbBinaryCompare) Then Continue Do
                        iPos = InStr(1, .Body, """", vbBinaryCompare)
                        ' Exit Do leaves the unprocessed rest in .Body; the join after the loop
                        ' puts it back together.
                        If iPos < 1 Then Exit Do
                        strPara = strPara & Mid(.Body, 1, iPos - 1)
                        .Body = Mid(.Body, iPos + 1)
                        strPara = strPara & "cid:TNMSINNERRESOURCES" & Format(iPicCount, "00")
                        iPos = InStr(1, .Body, """", vbBinaryCompare)
                        If iPos < 1 Then Exit Do
                        oCol.Add(New IO.FileInfo(Mid(.Body, 1, iPos - 1)))
                        .Body = Mid(.Body, iPos + 1)
                        ' The counter sets the next cid number, so numbering follows the order of
                        ' local images in the body.
                        iPicCount += 1
                    Loop
                    ' The processed prefix and the untouched remainder form the rewritten body.
                    .Body = strPara & .Body
                    RaiseEvent Progress(6, "Processing the background picture...")
                    strPara = ""
                    ' Only the first background attribute is handled. For example,
                    ' background="bg.jpg"> becomes background=cid:TNMSBACKGROUNDPICTURE>, and
                    ' bg.jpg is remembered. An unquoted value ends at the next space or ">",
                    ' whichever comes first.
                    iPos = InStr(1, LCase(.Body), "background=""", vbBinaryCompare)
                    If iPos < 1 Then
                        iPos = InStr(1, LCase(.Body), "background=", vbBinaryCompare)
                        If iPos >= 1 Then
                            strPara = strPara & Mid(.Body, 1, iPos + 10)
                            .Body = Mid(.Body, iPos + 11)
                            iPos = InStr(1, .Body, " ", vbBinaryCompare)
                            iPos2 = InStr(1, .Body, ">", vbBinaryCompare)
                            ' If no space comes before the ">", the value runs up to the ">". For
                            ' example, bg.jpg> yields bg.jpg and keeps the ">".
                            If iPos < 1 Or iPos > iPos2 Then
                                strBgPic = Mid(.Body, 1, iPos2 - 1)
                                .Body = strPara & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, iPos2)
                            Else
                                strBgPic = Mid(.Body, 1, iPos - 1)
                                .Body = strPara & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, iPos)
                            End If
                        End If
                    Else
                        strPara = strPara & Mid(.Body, 1, iPos + 10)
                        .Body = Mid(.Body, iPos + 12)
                        iPos = InStr(1, .Body, """", vbBinaryCompare)
                        strBgPic = Mid(.Body, 1, iPos - 1)
                        .Body = strPara & "cid:TNMSBACKGROUNDPICTURE" & Mid(.Body, iPos + 1)
                    End If
                    RaiseEvent Progress(7, "Processing the background sound...")
                    strPara = ""
                    ' Only the first bgsound tag is handled, in the same way as images. Its quoted
                    ' src path becomes cid:TNMSBACKGROUNDSOUND, and the path goes to strBgSd.
                    iPos = InStr(1, UCase(.Body), "<BGSOUND", vbBinaryCompare)
                    If iPos >= 1 Then
                        strPara = strPara & Mid(.Body, 1, iPos + 7)
                        .Body = Mid(.Body, iPos + 8)
                        iPos = InStr(1, LCase(.Body), "src", vbBinaryCompare)
                        If iPos >= 1 Then
                            strPara = strPara & Mid(.Body, 1, iPos + 2)
                            .Body = Mid(.Body, iPos + 3)
                            iPos = InStr(1, .Body, """", vbBinaryCompare)
                            If iPos >= 1 Then
                                strPara = strPara & Mid(.Body, 1, iPos - 1)
                                .Body = Mid(.Body, iPos + 1)
                                strPara = strPara & "cid:TNMSBACKGROUNDSOUND"
                                iPos = InStr(1, .Body, """", vbBinaryCompare)
                                If iPos >= 1 Then
                                    strBgSd = Mid(.Body, 1, iPos - 1)
                                    .Body = strPara & Mid(.Body, iPos + 1)
                                End If
                            End If
                        End If
                    End If
                Else
                    strTemp = "Content-Type: text/plain; "
                End If
                RaiseEvent Progress(8, "Sending the content...")
                ' The charset is appended to whichever Content-Type the branch chose.
                strTemp = strTemp & "charset=""utf-8""" & vbCrLf
                SendData(strTemp)
                strTemp = "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf
                SendData(strTemp)
                ' The whole body is encoded as one base64 block of its UTF-8 bytes, in lines of
                ' 76 characters, matching the charset and transfer encoding declared above.
                SendData(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(.Body), Base64FormattingOptions.InsertLineBreaks))
                RaiseEvent Progress(9, "Sending the inner resources...")
                ' The loop counter is 1-based, so Format(iPicCount - 1, "00") reproduces the
                ' numbers written into the body. For example, the third image gets Content-ID
                ' TNMSINNERRESOURCES02. Past 99, both sides produce three digits and still match.
                For iPicCount = 1 To oCol.Count
                    SendData(vbCrLf)
                    SendData("--====000TALMELIX.Net.Mail.SMTPSeparator====" & vbCrLf)
                    SendData("Content-Type: application/octet-stream; name=""f""" & vbCrLf)
                    SendData("Content-Transfer-Encoding: base64" & vbCrLf)
                    SendData("Content-ID: <TNMSINNERRESOURCES" & Format(iPicCount - 1, "00") & ">" & vbCrLf)
                    SendData(vbCrLf)
                    ' Each file is read whole into memory. A missing file throws, which the outer
                    ' Catch turns into a False result.
                    SendData(Convert.ToBase64String(IO.File.ReadAllBytes(CType(oCol(iPicCount), IO.FileInfo).FullName), Base64FormattingOptions.InsertLineBreaks))
                    SendData(vbCrLf)
                Next
                RaiseEvent Progress(10, "Sending the background picture...")
                ' A background part is written only when a background path was found in the HTML.
                If strBgPic.Length > 0 Then
                    SendData(vbCrLf)
                    SendData("--====000TALMELIX.Net.Mail.SMTPSeparator====" & vbCrLf)
                    SendData("Content-Type: application/octet-stream; name=""f""" & vbCrLf)
                    SendData("Content-Transfer-Encoding: base64" & vbCrLf)
                    SendData("Content-ID: <TNMSBACKGROUNDPICTURE>" & vbCrLf)
                    SendData(vbCrLf)
                    SendData(Convert.ToBase64String(IO.File.ReadAllBytes(strBgPic), Base64FormattingOptions.InsertLineBreaks))
                    SendData(vbCrLf)
                End If
                RaiseEvent Progress(11, "Sending the backgroud sound...")
                If Len(strBgSd) > 0 Then
                    SendData(vbCrLf)
                    SendData("--====000TALMELIX.Net.Mail.SMTPSeparator====" & vbCrLf)
                    SendData("Content-Type: application/octet-stream; name=""f""" & vbCrLf)
                    SendData("Content-Transfer-Encoding: base64" & vbCrLf)
                    SendData("Content-ID: <TNMSBACKGROUNDSOUND>" & vbCrLf)
                    SendData(vbCrLf)
                    SendData(Convert.ToBase64String(IO.File.ReadAllBytes(strBgSd), Base64FormattingOptions.InsertLineBreaks))
                    SendData(vbCrLf)
                End If
                RaiseEvent Progress(12, "Sending the attachments...")
                strTemp = ""
                ' The attachment file name is sent as a UTF-8 encoded-word in both the name and
                ' filename parameters, so non-ASCII names survive.
                If Not .Attachments Is Nothing Then
                    For Each attachment As IO.FileInfo In .Attachments
                        SendData(vbCrLf)
                        SendData("--====000TALMELIX.Net.Mail.SMTPSeparator====" & vbCrLf)
                        SendData("Content-Type: application/octet-stream; name=""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(attachment.Name)) & "?=""" & vbCrLf)
                        SendData("Content-Transfer-Encoding: base64" & vbCrLf)
                        ' The extra CRLF ends the part headers before the base64 content.
                        SendData("Content-Disposition: attachment; filename=""=?UTF-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(attachment.Name)) & "?=""" & vbCrLf & vbCrLf)
                        SendData(Convert.ToBase64String(IO.File.ReadAllBytes(attachment.FullName), Base64FormattingOptions.InsertLineBreaks))
                        SendData(vbCrLf)
                    Next
                End If
                SendData(vbCrLf)
                SendData(vbCrLf & "--====000TALMELIX.Net.Mail.SMTPSeparator====--")
                RaiseEvent Progress(13, "Sending the end tag...")
                ' CRLF, dot, CRLF ends DATA. Every part is base64, whose alphabet has no ".", so
                ' no content line can end the message early.
                SendData(vbCrLf & "." & vbCrLf)
                ' This read is the server's verdict on the whole message, and only a 2xx counts as
                ' delivered.
                strSMTPS1 = ReceiveData()
                If Strings.Left(strSMTPS1, 1) <> "2" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent END tag: " & strSMTPS1)
                    Return False
                End If
            End With
            RaiseEvent Progress(14, "Finished!")
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
            Return False
        Finally
            ' This runs on success, failure and every early Return, so the caller's message never
            ' keeps the cid rewrites.
            tmm.Body = TMMBody
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the message.
    ''' </summary>
    ''' <param name="tmm">The TALMELIX mail message.</param>
    ''' <returns><c>true</c> if send succussful, <c>false</c> otherwise.</returns>
    ''' <remarks>This wrapper function includes nearly all major transferred steps.</remarks>
    Public Function SendMsg(ByVal tmm As TMailMessage) As Boolean
        ' Runs a full session on a connection opened by Connect: greeting, EHLO, optional STARTTLS
        ' and AUTH LOGIN, then SendMsgOnly, then QUIT. The socket stays open until Disconnect is
        ' called.
        Dim strSMTPS1 As String = String.Empty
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
            ' The first reply is the server greeting, normally 220.
            strSMTPS1 = ReceiveData()
            If Strings.Left(strSMTPS1, 1) <> "2" Then
                RaiseEvent ErrorOccurred("Error occurred after connected: " & strSMTPS1)
                Return False
            End If
            RaiseEvent Progress(1, "Authenticating the logon information...")
            ' Without SMTPUser AUTH LOGIN is skipped, and outside TLS mode only EHLO is sent.
            If SMTPUser.Length > 0 Or Protocol = SecureProtocol.TLS Then
                SendData("EHLO " & SMTPServer & vbCrLf)
                strSMTPS1 = ReceiveData()
                If Strings.Left(strSMTPS1, 1) <> "2" Then
                    RaiseEvent ErrorOccurred("Error occurred after sent EHLO command: " & strSMTPS1)
                    Return False
                End If
                If Protocol = SecureProtocol.TLS Then
                    SendData("STARTTLS" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent STARTTLS command: " & strSMTPS1)
                        Return False
                    End If
                    ' Once the server accepts STARTTLS, the existing TCP stream is wrapped and
                    ' the handshake is run. From then on SendData and ReceiveData go through
                    ' _sslStream because it is authenticated. The server discards its earlier
                    ' capabilities, so EHLO is sent again; with a user its reply is read but not
                    ' checked, without one it is the reply checked after the branch.
                    _sslStream = New SslStream(_tcp.GetStream(), False, AddressOf ValidateServerCertificate)
                    _sslStream.AuthenticateAsClient(SMTPServer)
                    SendData("EHLO " & SMTPServer & vbCrLf)
                    If SMTPUser.Length > 0 Then ReceiveData()
                End If
                If SMTPUser.Length > 0 Then
                    SendData("AUTH LOGIN" & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after sent AUTH LOGIN command: " & strSMTPS1)
                        Return False
                    End If
                    SendData(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(SMTPUser)) & vbCrLf)
                    strSMTPS1 = ReceiveData()
                    If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then
                        RaiseEvent ErrorOccurred("Error occurred after encrypted user name: " & strSMTPS1)
                        Return False
                    End If
                    ' The reply to the password, normally 235, is read by the shared check after
                    ' the branch.
                    SendData(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(SMTPPasswd)) & vbCrLf)
                End If
            Else
                ' A plain session sends EHLO only, and its reply is read by the shared check
                ' below.
                SendData("EHLO " & SMTPServer & vbCrLf)
            End If
            ' This reply is either the EHLO answer or the login result. 2xx or 3xx counts as
            ' success.
            strSMTPS1 = ReceiveData()
            If Strings.Left(strSMTPS1, 1) <> "2" And Strings.Left(strSMTPS1, 1) <> "3" Then
                RaiseEvent ErrorOccurred("Error occurred after logged in: " & strSMTPS1)
                Return False
            End If
            Dim bSent As Boolean = SendMsgOnly(tmm)
            ' QUIT is sent whether or not the message was accepted. Only a successful send returns
            ' True.
            QuitSession()
            If bSent Then
                Return True
            End If
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Accepts the server certificate only when there are no policy errors. A name mismatch, an
    ''' untrusted chain or a missing certificate makes AuthenticateAsClient throw, which the caller
    ''' catches.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = SslPolicyErrors.None Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends the data.
    ''' </summary>
    ''' <param name="data">The data that was sent.</param>
    Private Sub SendData(ByVal data As String)
        ' Sends the string as UTF-8 over the encrypted stream when it is authenticated, and over
        ' the raw socket otherwise. Errors are reported and swallowed, so callers notice a failed
        ' send only through the next reply.
        Try
            If Not _sslStream Is Nothing Then
                If _sslStream.IsAuthenticated Then
                    _sslStream.Write(Text.Encoding.UTF8.GetBytes(data))
                    ' Flushing pushes each command to the server before the following ReceiveData
                    ' waits for its reply.
                    _sslStream.Flush()
                    Return
                End If
            End If
            _tcp.Client.Send(Text.Encoding.UTF8.GetBytes(data))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the data.
    ''' </summary>
    ''' <returns>The data that was received.</returns>
    Private Function ReceiveData() As String
        ' Each call performs a single read of up to 1024 bytes and decodes it as UTF-8. Callers
        ' look only at the first character, the first digit of the reply code.
        Dim bData(1024) As Byte
        Dim iLen As Integer
        Try
            If Not _sslStream Is Nothing Then
                If _sslStream.IsAuthenticated Then
                    iLen = _sslStream.Read(bData, 0, 1024)
                    Return Text.Encoding.UTF8.GetString(bData, 0, iLen)
                End If
            End If
            ' The raw socket path serves plain sessions and the exchange before a STARTTLS
            ' upgrade.
            iLen = _tcp.Client.Receive(bData)
            Return Text.Encoding.UTF8.GetString(bData, 0, iLen)
        Catch ex As Exception
            ' On failure the empty result fails every first-digit check in the callers, so the
            ' current step ends with False.
            RaiseEvent ErrorOccurred(ex.ToString)
            Return ""
        End Try
    End Function
End Class
