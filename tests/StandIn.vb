''' <summary>
''' Starts the BA server's stand-in (stubs/BAServer) on 127.0.0.1:8000 as its own process for the
''' tests, and stops it after them. Also makes clients as a COM client makes them.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private Shared ReadOnly exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "bin"), Path.Combine("stubs", "BAServer", "bin")), "BAServer.exe")
    Private ReadOnly server As Process = start(8000)

    ''' <summary>
    ''' Starts a stand-in on another port (a copy of the exe with that port in its configuration),
    ''' in the given locale, and waits until it listens.
    ''' </summary>
    Public Shared Function start(ByVal port As Integer, Optional ByVal locale As String = Nothing) As Process
        Dim copy As String = exe
        If port <> 8000 Then
            copy = exe.Replace("BAServer.exe", "BAServer" & port & ".exe")
            File.Copy(exe, copy, True)
            File.WriteAllText(copy & ".config", File.ReadAllText(exe & ".config").Replace("""8000""", """" & port & """"))
        End If
        Dim info As New ProcessStartInfo("mono", """" & copy & """") With {.UseShellExecute = False}
        If locale IsNot Nothing Then info.EnvironmentVariables("LC_ALL") = locale
        Dim standIn As Process = Process.Start(info)
        Dim until As Date = Now.AddSeconds(20)
        Do
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Return standIn
            Catch ex As Net.Sockets.SocketException When Now < until
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' A ComClass made as a COM client makes it, driving the tab, with the market opened there.
    ''' </summary>
    Public Shared Function client(ByVal tabIndex As Integer, Optional ByVal marketId As Integer = 0) As ComClass
        Dim ba As ComClass = CreateObject("BettingAssistantCom.Application.ComClass")
        ba.tabIndex = tabIndex
        If marketId <> 0 Then ba.openMarket(marketId, 1)
        Return ba
    End Function

    Public Shared Function waitFor(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until done() Or Now > until
            Thread.Sleep(20)
        Loop
        Return done()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class
