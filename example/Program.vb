' Sends one short text mail: Example server port sender recipient
Module Program

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind both handlers to this single SMTP instance,
    ''' so they print progress and errors during Connect and SendMsg.
    ''' </summary>
    Private WithEvents _smtp As New SMTP

    Private Sub OnProgress(ByVal id As Integer, ByVal desc As String) Handles _smtp.Progress
        Console.WriteLine("Progress " & id & ": " & desc)
    End Sub

    Private Sub OnErrorOccurred(ByVal desc As String) Handles _smtp.ErrorOccurred
        Console.WriteLine("Error: " & desc)
    End Sub

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: Example server port sender recipient")
            Return 2
        End If
        Dim tmm As New TMailMessage
        tmm.Sender.Address = args(2)
        tmm.From.Address = args(2)
        tmm.To.Add(args(3))
        tmm.Subject = "Hello"
        tmm.Body = "A short text body."
        ' Exit code 1 covers both a failed Connect and a False from SendMsg; 2 is kept for bad
        ' usage, and Disconnect runs after SendMsg whatever it returned.
        If Not _smtp.Connect(args(0), CInt(args(1))) Then Return 1
        Dim sent As Boolean = _smtp.SendMsg(tmm)
        _smtp.Disconnect()
        Return If(sent, 0, 1)
    End Function
End Module
