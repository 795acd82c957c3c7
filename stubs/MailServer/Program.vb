' Stand-in for a real mail server: the SMTP server that the tests and the example talk to,
' on the NuGet package SmtpServer, which does the protocol. It listens on 127.0.0.1 only and
' prints each message it receives to standard output.
'
' Usage: MailServer port [--user name --password secret]
'                        [--cert cert.pem --key key.pem --ssl-port n --starttls-port m]

''' <summary>
''' A message as the server received it.
''' </summary>
Public Class ReceivedMail
    Property From() As String
    Property Recipients() As New List(Of String)
    Property Data() As String
    Property Secure() As Boolean
End Class

''' <summary>
''' Keeps and prints each message received.
''' </summary>
Public Class PrintingMessageStore
    Inherits MessageStore

    ReadOnly Property Received() As New ConcurrentQueue(Of ReceivedMail)

    Public Overrides Function SaveAsync(ByVal context As ISessionContext, ByVal transaction As IMessageTransaction, ByVal buffer As ReadOnlySequence(Of Byte), ByVal cancellationToken As CancellationToken) As Task(Of SmtpResponse)
        Dim mail As New ReceivedMail With {.From = transaction.From.AsAddress(), .Data = Text.Encoding.UTF8.GetString(buffer.ToArray()), .Secure = context.Pipe.IsSecure}
        Console.WriteLine("MAIL FROM: " & mail.From)
        For Each mailbox As IMailbox In transaction.To
            mail.Recipients.Add(mailbox.AsAddress())
            Console.WriteLine("RCPT TO: " & mailbox.AsAddress())
        Next
        Console.WriteLine(mail.Data)
        Received.Enqueue(mail)
        Return Task.FromResult(SmtpResponse.Ok)
    End Function
End Class

Public Module Program

    ''' <summary>
    ''' Builds a server on 127.0.0.1 that saves into store. With a user, other credentials are
    ''' refused; with a certificate, sslPort serves implicit TLS and startTlsPort STARTTLS.
    ''' </summary>
    Public Function CreateServer(ByVal store As PrintingMessageStore, ByVal port As Integer, Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing,
                                 Optional ByVal certificate As X509Certificate2 = Nothing, Optional ByVal sslPort As Integer = 0, Optional ByVal startTlsPort As Integer = 0,
                                 Optional ByVal filter As IMailboxFilter = Nothing) As SmtpServer.SmtpServer
        Dim builder As SmtpServerOptionsBuilder = New SmtpServerOptionsBuilder().ServerName("localhost")
        builder.Endpoint(Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, port)).AllowUnsecureAuthentication(True))
        If certificate IsNot Nothing Then
            builder.Endpoint(Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, sslPort)).IsSecure(True).Certificate(certificate))
            builder.Endpoint(Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, startTlsPort)).AllowUnsecureAuthentication(True).Certificate(certificate))
        End If
        Dim services As New ComponentModel.ServiceProvider()
        services.Add(store)
        If user IsNot Nothing Then
            services.Add(New DelegatingUserAuthenticator(Function(u, p) u = user AndAlso p = password))
        End If
        If filter IsNot Nothing Then
            services.Add(filter)
        End If
        Return New SmtpServer.SmtpServer(builder.Build(), services)
    End Function

    Public Function Main(ByVal args As String()) As Integer
        Dim options As New Dictionary(Of String, String)
        For i As Integer = 1 To args.Length - 2 Step 2
            options(args(i)) = args(i + 1)
        Next
        Dim port As Integer
        If args.Length = 0 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("Usage: MailServer port [--user name --password secret] [--cert cert.pem --key key.pem --ssl-port n --starttls-port m]")
            Return 2
        End If
        Dim certificate As X509Certificate2 = Nothing
        If options.ContainsKey("--cert") Then
            certificate = X509Certificate2.CreateFromPemFile(options("--cert"), options("--key"))
        End If
        Dim server As SmtpServer.SmtpServer = CreateServer(New PrintingMessageStore(), port, options.GetValueOrDefault("--user"), options.GetValueOrDefault("--password", String.Empty),
            certificate, CInt(options.GetValueOrDefault("--ssl-port", "0")), CInt(options.GetValueOrDefault("--starttls-port", "0")))
        Console.WriteLine("Listening on 127.0.0.1:" & port)
        server.StartAsync(CancellationToken.None).Wait()
        Return 0
    End Function
End Module
