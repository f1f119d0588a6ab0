' Stand-in map service, started from the command line:
'   mono MapService.exe [data file] [port]
' (data file mapservice.xml beside the program and a free port by default). It prints the addresses
' a PDF template's MainService, BackgroundService and TokenService take, and runs until Enter (or
' until stopped, when its input is closed).
Module Program
    Sub Main(ByVal args As String())
        Dim file As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mapservice.xml"))
        Dim server As New MapServer(file)
        server.Start(If(args.Length > 1, Integer.Parse(args(1)), 0))
        Console.WriteLine("TokenService " & server.BaseUrl & "/tokens/generateToken")
        For Each service In XElement.Load(file).Elements("Service")
            Console.WriteLine("Service " & server.BaseUrl & "/rest/services/" & service.@name & "/MapServer")
        Next
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        server.Stop()
    End Sub
End Module
