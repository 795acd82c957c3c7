''' <summary>
''' A mail address that reads as empty strings while unset.
''' </summary>
Public Class TMailAddress

    ''' <summary>
    ''' Gets or sets the address.
    ''' </summary>
    ''' <value>The address, such as user@example.com.</value>
    Property Address() As String = String.Empty

    ''' <summary>
    ''' Gets or sets the display name.
    ''' </summary>
    ''' <value>The display name.</value>
    Property DisplayName() As String = String.Empty

    ''' <summary>
    ''' Gets the user part of the address.
    ''' </summary>
    ''' <value>The part of the address before the @.</value>
    ReadOnly Property User() As String
        Get
            Return Address.Split("@"c)(0)
        End Get
    End Property
End Class

''' <summary>
''' The mail message that SMTP sends.
''' </summary>
Public Class TMailMessage

    ''' <summary>
    ''' Gets or sets the sender given in MAIL FROM.
    ''' </summary>
    Property Sender() As New TMailAddress

    ''' <summary>
    ''' Gets or sets the From header address.
    ''' </summary>
    Property From() As New TMailAddress

    ''' <summary>
    ''' Gets or sets the Reply-To header address.
    ''' </summary>
    Property ReplyTo() As New TMailAddress

    ''' <summary>
    ''' Gets or sets who gets the read receipt; From when unset.
    ''' </summary>
    Property ReceiptReceiver() As New TMailAddress

    ''' <summary>
    ''' Gets or sets the To recipients.
    ''' </summary>
    Property [To]() As New System.Net.Mail.MailAddressCollection

    ''' <summary>
    ''' Gets or sets the CC recipients.
    ''' </summary>
    Property CC() As New System.Net.Mail.MailAddressCollection

    ''' <summary>
    ''' Gets or sets the Bcc recipients, named in no header.
    ''' </summary>
    Property Bcc() As New System.Net.Mail.MailAddressCollection

    ''' <summary>
    ''' Gets or sets the subject.
    ''' </summary>
    Property Subject() As String = String.Empty

    ''' <summary>
    ''' Gets or sets the body, plain text or HTML.
    ''' </summary>
    Property Body() As String = String.Empty

    ''' <summary>
    ''' Gets or sets the Date header; empty means now.
    ''' </summary>
    Property SendTime() As String = String.Empty

    ''' <summary>
    ''' Gets or sets whether the body is HTML.
    ''' </summary>
    Property IsBodyHtml() As Boolean

    ''' <summary>
    ''' Gets or sets whether a read receipt is asked for.
    ''' </summary>
    Property Receipt() As Boolean

    ''' <summary>
    ''' Gets or sets the X-Priority: 1 highest, 3 normal, 5 lowest.
    ''' </summary>
    Property Priority() As Integer = 3

    ''' <summary>
    ''' Gets or sets the files attached; may stay Nothing.
    ''' </summary>
    Property Attachments() As List(Of IO.FileInfo)
End Class
