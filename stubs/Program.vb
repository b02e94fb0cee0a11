' Stand-ins for the five outside services that eRacunV2 talks to (moj-eRačun, Fina, Pondi,
' DB informatika, the tax authority). Not the real services: one HttpListener that serves each
' service under its own base path, keeps its state in memory for the life of the process, and
' knows the demo companies of participants.json.
' Start: dotnet run --project stubs [port]   (default port 5080)
Module Program

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 5080)
        Dim server As New StubServer(port)
        server.Start()
        Console.WriteLine("Stand-ins listening on " & server.BaseUrl & " (mojeracun/, fina/, pondi/, dbinformatika/, porezna/)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
