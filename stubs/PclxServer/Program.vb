' Stand-in for the PCL-X API, the AI backend and the other hosts the client calls (see StandInServer.vb).
Module Program

    ''' <summary>dotnet run --project stubs/PclxServer -- PORT</summary>
    Sub Main(Args As String())
        Dim Port = If(Args.Length > 0, Integer.Parse(Args(0)), 5080)
        Dim Server As New StandInServer()
        Server.Start(Port)
        Console.WriteLine($"PCL-X stand-in server listening on {Server.BaseUrl} (Ctrl+C to stop)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
