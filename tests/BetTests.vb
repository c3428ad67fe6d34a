''' <summary>
''' Placing, listing, cancelling and changing the tab's bets, and the balance.
''' Silver Comet (501) is offered to back at 3.2 and to lay at 3.3.
''' </summary>
<Collection("stand-in")>
Public Class BetTests

    <Fact>
    Public Sub PlaceBetWaitingOrThroughTheEvent()
        Dim ba As ComClass = client(9, 1001)
        Dim ref As String = Nothing, token As String = Nothing, matched As Double
        AddHandler ba.betPlaced, Sub(r, selecId, avgPriceMatched, sizeMatched, resultCode, t)
                                     ' Events for other bets, such as the one raised for the
                                     ' waited-for back bet above, carry a different token and are
                                     ' skipped, so only the second bet's values are recorded.
                                     If t <> "mine" Then Exit Sub
                                     ref = r
                                     matched = sizeMatched
                                     token = t
                                 End Sub
        ' Odds of 3 are at or below the best back price of 3.2, so the bet is matched at once. A
        ' call without the wait and token arguments returns the result code itself.
        Assert.Equal("OK", ba.placeBet(501, "B", 3, 2))
        ' Not waiting returns "" at once, and the outcome arrives only through betPlaced. Odds of
        ' 3.5 are at or above the lay price of 3.3, so the whole stake of 4 is matched.
        Assert.Equal("", ba.placeBet(501, "L", 3.5, 4, False, "mine"))
        Assert.True(waitFor(Function() token = "mine"))
        Assert.Equal(4, matched)
        ' The lay bet was placed second, so it is the tab's bet at index 1, and its ref must equal
        ' the one the event reported.
        Assert.Equal(ba.getBets()(1).ref, ref)
    End Sub

    <Fact>
    Public Sub LayField()
        Dim ba As ComClass = client(10, 1001)
        ' One lay bet is placed for each runner that is not marked as a non-runner, and each gives
        ' its own result code; this market has three such runners.
        Assert.Equal({"OK", "OK", "OK"}, ba.layField(10, 2))
        Assert.Equal(3, ba.getBets().Length)
        Assert.Equal("L", ba.getBets()(2).betType)
    End Sub

    <Fact>
    Public Sub GetBets()
        Dim ba As ComClass = client(11, 1001)
        ba.placeBet(501, "B", 3, 2)
        ba.placeBet(501, "B", 5, 3)
        Dim bets() As Object = ba.getBets()
        Assert.Equal(2, bets.Length)
        ' The back at 3 is matched because 3 is at or below 3.2. The back at 5 is above 3.2, so it
        ' stays unmatched.
        Assert.True(bets(0).matched)
        Assert.False(bets(1).matched)
        Assert.Equal("Silver Comet", bets(1).selection)
        Assert.Equal(3, bets(1).stake)
        Assert.Equal(501, bets(1).selectionId)
    End Sub

    <Fact>
    Public Sub CancelOneBetThenAllBets()
        Dim ba As ComClass = client(12, 1001)
        ba.placeBet(501, "B", 3, 2)
        ba.placeBet(501, "B", 5, 3)
        ba.placeBet(501, "B", 6, 4)
        ' cancelBet returns the stake it cancelled, which is 3 for the unmatched bet at odds 5.
        Assert.Equal(3, ba.cancelBet(ba.getBets()(1).ref))
        Assert.Equal(2, ba.getBets().Length)
        ba.cancelAllBets()
        Dim bets() As Object = ba.getBets()
        ' cancelAllBets removes only unmatched bets, so the bet matched at odds 3 is the one left.
        Assert.Single(bets)
        Assert.True(bets(0).matched)
    End Sub

    <Fact>
    Public Sub GetBet()
        Dim ba As ComClass = client(13, 1001)
        ba.placeBet(501, "B", 5, 3)
        Dim detail As Object = ba.getBet(ba.getBets()(0).ref)
        Assert.Equal("U", detail.betStatus)
        ' The bet is unmatched at odds of 5, so its status is U and its remaining size is the full
        ' stake of 3.
        Assert.Equal(5, detail.price)
        Assert.Equal(3, detail.remainingSize)
        Assert.Equal("Silver Comet", detail.selectionName)
    End Sub

    <Fact>
    Public Sub UpdateBetReplacesAnUnmatchedBet()
        Dim ba As ComClass = client(14, 1001)
        ba.placeBet(501, "B", 5, 3)
        Dim ref As String = ba.getBets()(0).ref
        ' The arguments are the old odds and stake (5 and 3), then the new ones (6 and 4). The old
        ' bet is cancelled, giving a stakeCancelled of 3, and a new bet is placed, which becomes
        ' the only listed bet.
        Dim result As Object = ba.updateBet(ref, 5, 3, 6, 4)
        Assert.Equal("OK", result.resultCode)
        Assert.Equal(3, result.stakeCancelled)
        Dim bet As Object = ba.getBets()(0)
        Assert.Equal(result.newRef, bet.ref)
        Assert.Equal(6, bet.odds)
    End Sub

    <Fact>
    Public Sub UpdateBetAnswersALoneResultCode()
        Dim ba As ComClass = client(15, 1001)
        ba.placeBet(501, "B", 3, 2)
        ' A matched bet is not open, so the reply is a lone result code, and newRef is left empty.
        Dim result As Object = ba.updateBet(ba.getBets()(0).ref, 3, 2, 4, 2)
        Assert.Equal("BET_NOT_UPDATABLE", result.resultCode)
        Assert.Equal("", result.newRef)
    End Sub

    <Fact>
    Public Sub UpdateBetWhenTheServerIsGone()
        Dim ba As ComClass = client(16)
        ba.setIPAddress("127.0.0.1", "8500")
        ' Nothing answers at this address, so the call fails. updateBet then reports UNKNOWN ERROR
        ' in resultCode instead of throwing.
        Assert.Equal("UNKNOWN ERROR", ba.updateBet("1", 3, 2, 4, 2).resultCode)
    End Sub

    <Fact>
    Public Sub GetBalanceCountsTheOpenBets()
        Dim ba As ComClass = client(150, 1001)
        Dim before As Object = ba.getBalance(1)
        ' Odds of 50 are above 3.2, so the bet stays unmatched. Exposure still rises by the back
        ' stake of 5, available balance falls by 5, and the balance stays at 1000.
        ba.placeBet(501, "B", 50, 5)
        Dim after As Object = ba.getBalance(1)
        Assert.Equal(1000, after.balance)
        Assert.Equal(before.exposure + 5, after.exposure)
        Assert.Equal(before.availBalance - 5, after.availBalance)
    End Sub

End Class
