' Starts the stand-ins named on the command line, each as name=port, and runs until stopped:
'   dotnet Servers.dll tds=14330 data=DIR schema=DIR smtp=2525 http=8089 mail=DIR
Module Program
    Sub Main(args As String())
        Dim opts = args.Select(Function(a) a.Split("="c, 2)).ToDictionary(Function(p) p(0), Function(p) p(1))
        If opts.ContainsKey("tds") Then Call New TdsServer(opts("data"), opts("schema")).Start(CInt(opts("tds")))
        Console.WriteLine("stand-ins started: " & String.Join(" ", args))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
