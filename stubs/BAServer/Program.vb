' Stand-in for the BA server, the host program that publishes IRemoteLib at
' tcp://ip:port/BettingAssistant; it is not the real server and is not rebuilt here.
' Usage: mono BAServer.exe [data file]; the data file defaults to markets.txt beside the exe.
Module Program

    Sub Main(ByVal args() As String)
        Dim dataFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "markets.txt")
        If args.Length > 0 Then dataFile = args(0)
        Dim server As New StandInServer(File.ReadAllLines(dataFile))
        RemotingServices.Marshal(server, "BettingAssistant")
        RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, False)
        Console.WriteLine("BA server stand-in serving " & dataFile)
        Do
            Thread.Sleep(100)
            server.refreshDueTabs()
        Loop
    End Sub

End Module
