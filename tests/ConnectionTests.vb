''' <summary>
''' Connecting to the server, moving to another one, events for each tab; and the rules they rest on.
''' </summary>
<Collection("stand-in")>
Public Class ConnectionTests

    <Fact>
    Public Sub NewConnectsAndGetsEvents()
        ' A new client on tab 1 with market 1001 open must see pricesUpdated fire within waitFor's
        ' default five seconds, even though setIPAddress is never called.
        Dim ba As ComClass = client(1, 1001)
        Dim updates As Integer = 0
        ' The lambda captures the local counter, and waitFor polls it every 20 ms until it changes
        ' or time runs out.
        AddHandler ba.pricesUpdated, Sub() updates += 1
        Assert.True(waitFor(Function() updates > 0))
    End Sub

    <Fact>
    Public Sub SetIPAddressMovesCallsAndEvents()
        ' start copies the server exe with port 8100 in its configuration and returns only once
        ' that port accepts a TCP connection, so setIPAddress below finds a listener.
        Dim other As Process = start(8100)
        Try
            Dim ba As ComClass = client(2)
            Dim token As String = Nothing
            ' The last betPlaced argument carries the token given to placeBet, so the test can
            ' tell that this very bet came back.
            AddHandler ba.betPlaced, Sub(ref, selecId, avgPriceMatched, sizeMatched, resultCode, t) token = t
            ba.setIPAddress("127.0.0.1", "8100")
            ba.openMarket(1001, 1)
            ba.placeBet(501, "B", 3, 2, False, "moved")
            Assert.True(waitFor(Function() token = "moved"))
            ' A fresh tab-2 client that was never moved expects no bet at index 0, which shows the
            ' bet went to the 8100 server and not the fixture's one.
            Assert.Null(client(2).getBets()(0))
        Finally
            ' Killing in Finally stops the extra server even when an assertion throws, so it does
            ' not keep running into later tests.
            other.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub SetIPAddressTakesTheCallbacksOffTheOldServer()
        Dim ba As ComClass = client(5, 1001)
        Dim bets As Integer = 0
        AddHandler ba.betPlaced, Sub(ref, selecId, avgPriceMatched, sizeMatched, resultCode, token) bets += 1
        ' "08000" names the same server in another form, so setIPAddress moves to it without a name lookup.
        ba.setIPAddress("127.0.0.1", "08000")
        ' Exactly one bet is placed after the move, so every betPlaced beyond the first has to
        ' come from callbacks still left on the earlier connection.
        ba.placeBet(501, "B", 3, 2)
        Assert.True(waitFor(Function() bets = 1))
        ' The pause leaves time for such a duplicate to arrive before the count is checked again.
        Thread.Sleep(300)
        Assert.Equal(1, bets)
    End Sub

    <Fact>
    Public Sub AServerNotRunningYetIsTriedAgain()
        Dim ba As ComClass = client(3)
        ' Nothing listens on 8300 yet, so the move has to succeed without a reachable server.
        ba.setIPAddress("127.0.0.1", "8300")
        ' While the server is unreachable, getUserName is expected to give an empty string rather
        ' than throw.
        Assert.Equal("", ba.getUserName())
        Dim late As Process = start(8300)
        Try
            Dim resultCode As String = Nothing
            AddHandler ba.betPlaced, Sub(ref, selecId, avgPriceMatched, sizeMatched, code, token) resultCode = code
            ba.openMarket(1001, 1)
            ba.placeBet(501, "B", 3, 2)
            ' Only the later start makes 8300 reachable, so an "OK" result means the client tried
            ' to connect again after the first failure.
            Assert.True(waitFor(Function() resultCode = "OK"))
        Finally
            late.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub EachTabGetsOnlyItsOwnEvents()
        Dim first As ComClass = client(220, 1001)
        ' Both tabs open the same market on the same server, so only the tab index separates their
        ' events.
        Dim second As ComClass = client(221, 1001)
        Dim firstBets, secondBets As Integer
        AddHandler first.betPlaced, Sub(ref, selecId, avgPriceMatched, sizeMatched, resultCode, token) firstBets += 1
        AddHandler second.betPlaced, Sub(ref, selecId, avgPriceMatched, sizeMatched, resultCode, token) secondBets += 1
        first.placeBet(501, "B", 3, 2)
        Assert.True(waitFor(Function() firstBets = 1))
        second.placeBet(501, "B", 3, 2)
        Assert.True(waitFor(Function() secondBets = 1))
        ' If the second tab's betPlaced had also reached the first tab's handler, this count would
        ' be 2.
        Assert.Equal(1, firstBets)
    End Sub

    <Fact>
    Public Sub CommaDecimalsAreReadInACommaLocale()
        ' LC_ALL makes the server process use German formatting, where the decimal separator is a
        ' comma.
        Dim german As Process = start(8200, "de_DE.UTF-8")
        ' The thread's culture is saved and restored in Finally, so later tests that run on this
        ' thread do not inherit de-DE.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim ba As ComClass = client(4)
            ba.setIPAddress("127.0.0.1", "8200")
            ba.openMarket(1001, 1)
            ba.placeBet(501, "B", 50, 2.5)
            ' Client and server both use comma decimals here, so the 2.5 argument has to be read
            ' correctly on both sides for the balance to come out at 997.5.
            Assert.Equal(997.5, ba.getBalance(1).availBalance)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            german.Kill()
        End Try
    End Sub

End Class
