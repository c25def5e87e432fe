' Stand-in for the CoreUtility mail web service: CoreUtilityService.exe <port> <user> <password> <outbox folder>
Module Program
    Sub Main(ByVal args As String())
        Dim server As New CoreUtilityServer(CInt(args(0)), args(1), args(2), args(3))
        server.Start()
        Console.WriteLine("CoreUtility stand-in listening on http://localhost:{0}/, mails go to {1}", args(0), args(3))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
