' Starts the Exchange 2007 stand-in (see MailServer.vb): ExchangeServer.exe <port> <mailboxes file>
Module Program

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ExchangeServer.exe <port> <mailboxes file>")
            Environment.Exit(2)
        End If
        Dim server As New MailServer(args(1))
        server.Start(CInt(args(0)))
        Console.WriteLine("Exchange stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
