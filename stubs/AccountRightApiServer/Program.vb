' Stand-in for an AccountRight API server (see ApiServer.vb).
' Usage: AccountRightApiServer <data file> <url prefix>, e.g. SampleCompanyFile.json http://127.0.0.1:8080/AccountRight/
Module Program

    Sub Main(args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: AccountRightApiServer <data file> <url prefix>")
            Environment.Exit(2)
        End If
        Using server As New ApiServer(args(0), args(1))
            server.Start()
            Console.WriteLine($"Serving {args(0)} at {args(1)}; Ctrl+C stops.")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
