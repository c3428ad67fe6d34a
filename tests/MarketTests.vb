''' <summary>
''' The account, the event tree, the tab's market, its prices, form, traded volume, market depth
''' and quick pick list.
''' </summary>
<Collection("stand-in")>
Public Class MarketTests

    <Fact>
    Public Sub GetUserName()
        ' The user name comes from the fixture's server; no market has to be open to get it.
        Assert.Equal("standin.user", client(3).getUserName())
    End Sub

    <Fact>
    Public Sub GetSports()
        ' The results are late-bound Objects, so fields such as sport are resolved only at run
        ' time.
        Dim sports() As Object = client(4).getSports()
        Assert.Equal(2, sports.Length)
        Assert.Equal("Horse Racing", sports(0).sport)
        Assert.Equal(7, sports(0).sportId)
    End Sub

    <Fact>
    Public Sub GetEventsBrowsesTheTree()
        Dim ba As ComClass = client(5)
        ' The first child of sport 7 is a meeting, not a market, so its eventId is passed back to
        ' getEvents to go one level deeper.
        Dim meeting As Object = ba.getEvents(7)(0)
        Assert.Equal("Kempton 20th Dec", meeting.eventName)
        Assert.False(meeting.isMarket)
        Dim markets() As Object = ba.getEvents(meeting.eventId)
        Assert.Equal(2, markets.Length)
        Assert.True(markets(1).isMarket)
        ' The second child of the meeting is market 1002, with the same start time that opening it
        ' sets below.
        Assert.Equal(1002, markets(1).eventId)
        Assert.Equal(New Date(2026, 12, 20, 14, 30, 0), markets(1).startTime)
    End Sub

    <Fact>
    Public Sub OpenMarketSetsTheTabsMarket()
        Dim ba As ComClass = client(6, 1002)
        ' Opening a market through client sets the tab's marketId and startTime to that market's
        ' values.
        Assert.Equal(1002, ba.marketId)
        Assert.Equal(New Date(2026, 12, 20, 14, 30, 0), ba.startTime)
        Assert.StartsWith("stand-in", ba.baVersion)
    End Sub

    <Fact>
    Public Sub RunnersForm()
        Dim ba As ComClass = client(7, 1001)
        ' Runner details are looked up by selection name within the open market.
        Assert.Equal(3, ba.getSaddleCloth("Quiet Storm"))
        Assert.Equal("4113", ba.getHorseForm("Quiet Storm"))
        Assert.Equal(21, ba.getDaysSinceLastRun("Quiet Storm"))
    End Sub

    ' The market's second runner is a non-runner.
    <Fact>
    Public Sub GetPricesWithAndWithoutNonRunners()
        Dim ba As ComClass = client(8, 1001)
        Dim prices() As Object = ba.getPrices()
        ' By default the non-runner is left out, so only three prices come back and Quiet Storm
        ' sits at index 1.
        Assert.Equal(3, prices.Length)
        Assert.Equal("Quiet Storm", prices(1).selection)
        Assert.Equal(4.7, prices(1).backOdds1)
        Assert.Equal(4.9, prices(1).layOdds1)
        Assert.Equal("Northern Lad", prices(2).selection)
        ba.includeNonRunners = True
        prices = ba.getPrices()
        ' With non-runners included there are four entries, and the non-runner takes index 1,
        ' which moves the runners after it down by one.
        Assert.Equal(4, prices.Length)
        Assert.True(prices(1).nonRunner)
    End Sub

    <Fact>
    Public Sub RefreshRateSetsThePaceOfPricesUpdated()
        Dim ba As ComClass = client(16, 1001)
        ' The value is read back unchanged, which shows refreshRate is stored as given.
        ba.refreshRate = 0.2
        Assert.Equal(0.2, ba.refreshRate)
        Dim updates As Integer = 0
        AddHandler ba.pricesUpdated, Sub() updates += 1
        ' Four events within 1.5 seconds needs at least one event every 0.375 s, so a pace slower
        ' than that fails the test.
        Assert.True(waitFor(Function() updates >= 4, 1.5))
    End Sub

    <Fact>
    Public Sub KeepBetType()
        Dim ba As ComClass = client(17)
        ba.keepBetType = 2
        Assert.Equal(2, ba.keepBetType)
    End Sub

    <Fact>
    Public Sub GetTradedVolumeOfOneSelection()
        ' The result holds one selection's traded volume as three entries; index 1 is the entry at
        ' odds 3.2.
        Dim volumes() As Object = client(18, 1001).getTradedVolume("Silver Comet")
        Assert.Equal(3, volumes.Length)
        Assert.Equal(3.2, volumes(1).odds)
        Assert.Equal(2400, volumes(1).totalMatchedAmount)
        Assert.Equal(150, volumes(1).totalBspBackMatchedAmount)
    End Sub

    <Fact>
    Public Sub GetAllTradedVolumeWaitedOrThroughTheEvent()
        Dim ba As ComClass = client(19, 1001)
        ' With no argument the call waits and returns the array itself.
        Dim volumes() As Object = ba.getAllTradedVolume()
        Assert.Equal(4, volumes.Length)
        Assert.Equal("Silver Comet", volumes(0).selection)
        Assert.Equal(3.25, volumes(0).actualBsp)
        Assert.Equal(1800, volumes(0).tradedVolumes(0).totalMatchedAmount)
        Dim arrived() As Object = Nothing
        ' The handler is attached before the call so that a quickly finishing request cannot be
        ' missed.
        AddHandler ba.getAllTradedVolumeComplete, Sub(tradedVolume, resultCode) arrived = tradedVolume
        ' Passing False returns Nothing at once, and the data comes later through
        ' getAllTradedVolumeComplete.
        Assert.Null(ba.getAllTradedVolume(False))
        Assert.True(waitFor(Function() arrived IsNot Nothing))
        Assert.Equal("Quiet Storm", arrived(2).selection)
    End Sub

    <Fact>
    Public Sub GetMarketDepthWaitedOrThroughTheEvent()
        Dim ba As ComClass = client(20, 1001)
        Dim depth() As Object = ba.getMarketDepth()
        Assert.Equal(4, depth.Length)
        Assert.Equal("Silver Comet", depth(0).selection)
        Assert.Equal(3.3, depth(0).farSPPrice)
        ' Index 0 of prices is taken as the best level of Silver Comet's depth ladder.
        Dim best As Object = depth(0).prices(0)
        Assert.Equal(3.2, best.odds)
        Assert.Equal(250, best.backAmountAvailable)
        Assert.Equal(150, best.totalBSPBackAmountAvailable)
        Assert.Equal(75, best.totalBSPLayAmountAvailable)
        Dim arrived() As Object = Nothing
        AddHandler ba.getMarketDepthComplete, Sub(marketDepth, resultCode) arrived = marketDepth
        ' As with traded volume, False returns Nothing and delivers the depth through
        ' getMarketDepthComplete.
        Assert.Null(ba.getMarketDepth(False))
        Assert.True(waitFor(Function() arrived IsNot Nothing))
        Assert.Equal("Quiet Storm", arrived(2).selection)
    End Sub

    <Fact>
    Public Sub QuickPickList()
        Dim ba As ComClass = client(21)
        Assert.Equal("1", ba.loadQuickPickList(1))
        ' Each call is expected to return the number of the list it loaded, as a string, with or
        ' without the optional second argument.
        Assert.Equal("2", ba.loadQuickPickList(2, False))
        Assert.Equal("OK", ba.setQuickPickAutoSelect(True, 5))
    End Sub

End Class
