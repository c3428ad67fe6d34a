' Plays the COM client's part, as a spreadsheet macro would: finds a market, opens it in tab 0,
' prints its prices, places a bet without waiting and prints the betPlaced event, the bets and the balance.
Module Example

    ' The selection to back, as a sheet would hold it: a runner of the stand-in's markets.txt.
    Const selectionId As Integer = 501
    Private WithEvents ba As BettingAssistantCom.Application.ComClass
    Private eventArrived As New Threading.ManualResetEvent(False)

    Sub Main()
        ba = CreateObject("BettingAssistantCom.Application.ComClass")
        ba.tabIndex = 0
        Dim sport As Object = ba.getSports()(0)
        Dim meeting As Object = ba.getEvents(sport.sportId)(0)
        Dim market As Object = ba.getEvents(meeting.eventId)(0)
        Console.WriteLine(sport.sport & " / " & meeting.eventName & " / " & market.eventName)
        ba.openMarket(market.eventId, market.exchangeId)
        For Each p As Object In ba.getPrices()
            Console.WriteLine(p.selection & ": back " & p.backOdds1 & ", lay " & p.layOdds1)
        Next
        ba.placeBet(selectionId, "B", 3, 10, False, "example")
        eventArrived.WaitOne(5000)
        For Each b As Object In ba.getBets()
            Console.WriteLine("bet " & b.ref & ": " & b.betType & " " & b.selection & " " & b.stake & " at " & b.odds & If(b.matched, ", matched", ""))
        Next
        Dim balance As Object = ba.getBalance(1)
        Console.WriteLine("available " & balance.availBalance & ", exposure " & balance.exposure)
    End Sub

    Private Sub ba_betPlaced(ByVal ref As String, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String) Handles ba.betPlaced
        Console.WriteLine("betPlaced " & ref & ": " & resultCode & ", " & sizeMatched & " matched at " & avgPriceMatched & ", token " & token)
        eventArrived.Set()
    End Sub

End Module
