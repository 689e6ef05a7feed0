' Stand-in AccountRight server, console entry: AccountRightServer.exe [port] [jsonFile]
' (defaults 8080 and companyfiles.json beside the program). Runs until Enter or until killed.

Friend Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8080)
        Dim jsonFile = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "companyfiles.json"))
        Dim server = AccountRightServer.Start(port, jsonFile)
        Console.WriteLine(server.BaseAddress)
        Console.WriteLine("Press Enter to stop.")
        ' With no console to read (started in the background), run until killed.
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        server.Stop()
    End Sub
End Module
