''' <summary>
''' The security of the connection to the SMTP server.
''' </summary>
Public Enum SecureProtocol
    ''' <summary>A plain connection.</summary>
    None = 0
    ''' <summary>TLS negotiated right after the TCP connect.</summary>
    SSL
    ''' <summary>STARTTLS after EHLO, with or without a user.</summary>
    TLS
End Enum
