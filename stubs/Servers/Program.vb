' Starts the stand-ins named on the command line, each as name=port, and runs until stopped:
'   dotnet Servers.dll tds=14330 data=DIR schema=DIR smtp=2525 http=8089 mail=DIR
Module Program
    Sub Main(args As String())
        Dim opts = args.Select(Function(a) a.Split("="c, 2)).ToDictionary(Function(p) p(0), Function(p) p(1))
        If opts.ContainsKey("tds") Then Listen(CInt(opts("tds")), AddressOf New TdsServer(opts("data"), opts("schema")).Serve)
        Dim smtp = If(opts.ContainsKey("mail"), New SmtpServer(opts("mail")), Nothing)
        If opts.ContainsKey("smtp") Then Listen(CInt(opts("smtp")), AddressOf smtp.Serve)
        If opts.ContainsKey("http") Then Call New OAuthServer(smtp).Start(CInt(opts("http")))
        Console.WriteLine("stand-ins started: " & String.Join(" ", args))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Serves each connection to 127.0.0.1:port on its own task
    Sub Listen(intPort As Integer, serve As Action(Of Net.Sockets.TcpClient))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, intPort)
        listener.Start()
        Task.Run(Sub()
                     Do
                         Dim client = listener.AcceptTcpClient()
                         Task.Run(Sub() serve(client))
                     Loop
                 End Sub)
    End Sub
End Module
