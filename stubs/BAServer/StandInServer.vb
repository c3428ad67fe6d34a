' Stand-in for the BA server: answers IRemoteLib from the data file and from the calls it receives.
' Data file lines, fields split by "|":
'   user|name|balance
'   sport|id|name
'   event|id|parent id|name|start time|exchange id|turn in play|market type ("" when not a market)
'   runner|market id|selection id|name|back odds/money 3, 2, 1|lay odds/money 1, 2, 3|last matched|
'          total matched|non-runner (0/1)|withdrawal time|reduction factor|form|saddle cloth|
'          days since last run|actual BSP|near SP|far SP|BSP back|BSP lay|traded odds|amount|...
' Lines of any other kind, such as a comment beginning with "#", are not read.
Public Class StandInServer
    Inherits MarshalByRefObject
    Implements IRemoteLib.IRemoteLib

    Private Class TabState
        Public market() As String
        Public refreshRate As Double = 1
        Public keepBetType As Integer
        Public quickPickList As New List(Of Integer)
        Public waitUntilAfterOff As Boolean
        Public timeBeforeOff As Integer
        Public lastUpdate As Date
    End Class

    Private Class BetRecord
        Public ref As Long
        Public tabIndex As Integer
        Public runner() As String
        Public betType As String
        Public odds As Double
        Public stake As Double
        Public avgPrice As Double
        Public sizeMatched As Double
        Public placed As Date
        Public cancelled As Boolean
    End Class

    Private records As New List(Of String())
    Private tabs As New Dictionary(Of Integer, TabState)
    Private placedBets As New List(Of BetRecord)
    Private lastRef As Long
    Private betPlaced, pricesUpdated, marketDepthComplete, tradedVolumeComplete As [Delegate]

    Public Sub New(ByVal lines() As String)
        For Each line As String In lines
            If line <> "" Then records.Add(Split(line, "|"))
        Next
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

#Region "Data"
    Private Function rows(ByVal kind As String) As List(Of String())
        Return records.FindAll(Function(r) r(0) = kind)
    End Function

    Private Function tab(ByVal tabIndex As Integer) As TabState
        If Not tabs.ContainsKey(tabIndex) Then tabs(tabIndex) = New TabState
        Return tabs(tabIndex)
    End Function

    Private Function runners(ByVal tabIndex As Integer) As List(Of String())
        Dim market() As String = tab(tabIndex).market
        Return rows("runner").FindAll(Function(r) market IsNot Nothing AndAlso r(1) = market(1))
    End Function

    ' Profit or loss of the tab's matched bets if the runner wins.
    Private Function liability(ByVal tabIndex As Integer, ByVal winner() As String) As Double
        Dim total As Double = 0
        For Each b As BetRecord In placedBets.FindAll(Function(x) x.tabIndex = tabIndex And Not x.cancelled And x.sizeMatched > 0 And x.runner(1) = winner(1))
            Dim win As Double = b.sizeMatched * (b.avgPrice - 1)
            If b.runner(2) = winner(2) Then total += If(b.betType = "B", win, -win) Else total += If(b.betType = "B", -b.sizeMatched, b.sizeMatched)
        Next
        Return total
    End Function

    ' Back at or below the best back price, or lay at or above the best lay price, is matched in full
    ' at that price; any other bet stays unmatched.
    Private Function place(ByVal selecId As Integer, ByVal betType As String, ByVal odds As Double, ByVal stake As Double, ByVal tabIndex As Integer) As BetRecord
        Dim runner() As String = runners(tabIndex).Find(Function(r) r(2) = CStr(selecId))
        If runner Is Nothing Or (betType <> "B" And betType <> "L") Then Return Nothing
        lastRef += 1
        Dim b As New BetRecord With {.ref = lastRef, .tabIndex = tabIndex, .runner = runner, .betType = betType, .odds = odds, .stake = stake, .placed = Now}
        Dim best As Double = Val(runner(If(betType = "B", 8, 10)))
        ' A bet that reaches the best price is matched in full at that price in this stub,
        ' whatever money the runner's data line offers there. On a real exchange, only the money
        ' on offer is matched and the rest of the stake stays unmatched.
        If best > 0 And ((betType = "B" And odds <= best) Or (betType = "L" And odds >= best)) Then
            b.avgPrice = best
            b.sizeMatched = stake
        End If
        placedBets.Add(b)
        Return b
    End Function

    Private Function findBet(ByVal ref As String) As BetRecord
        Return placedBets.Find(Function(b) CStr(b.ref) = ref)
    End Function

    Private Function isOpen(ByVal b As BetRecord) As Boolean
        Return b IsNot Nothing AndAlso Not b.cancelled And b.sizeMatched = 0
    End Function

    Private Function cancel(ByVal b As BetRecord) As Double
        b.cancelled = True
        Return b.stake
    End Function

    Private Function tradedVolume(ByVal tabIndex As Integer) As String
        Dim result As String = ""
        For Each r As String() In runners(tabIndex)
            result &= r(2) & "~0~" & r(24) & "~" & r(27) & "~" & r(28)
            For x As Integer = 29 To r.Length - 2 Step 2
                result &= "|" & r(x) & "~" & r(x + 1)
            Next
            result &= ":"
        Next
        Return result
    End Function

    Private Function marketDepth(ByVal tabIndex As Integer) As String
        Dim market() As String = tab(tabIndex).market
        If market Is Nothing Then Return ""
        Dim marketRunners As List(Of String()) = runners(tabIndex)
        Dim result As String = "ACTIVE;" & market(1) & ";~" & marketRunners.Count
        For Each r As String() In marketRunners
            Dim levels As New List(Of String)
            For Each x As Integer In New Integer() {8, 6, 4, 10, 12, 14}
                If Val(r(x)) > 0 Then levels.Add(r(x) & "~" & If(x < 10, r(x + 1) & "~0", "0~" & r(x + 1)) & "~" & r(27) & "~" & r(28))
            Next
            result &= ":" & r(2) & "~0~" & r(17) & "~" & r(16) & "~0~" & r(20) & "~0~0~" & r(26) & "~" & r(25) & "~" & r(24) & "|" & Join(levels.ToArray, "~")
        Next
        Return result
    End Function

    ' Callbacks run on another thread, outside any lock; a client that is gone is skipped.
    Private Sub callBack(ByVal d As [Delegate], ByVal ParamArray args() As Object)
        If d Is Nothing Then Exit Sub
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         For Each target As [Delegate] In d.GetInvocationList()
                                             Try
                                                 target.DynamicInvoke(args)
                                             Catch ex As Exception
                                             End Try
                                         Next
                                     End Sub)
    End Sub

    Private Sub addCallBack(ByRef callBacks As [Delegate], ByVal value As [Delegate], ByVal name As String)
        SyncLock Me
            callBacks = [Delegate].Combine(callBacks, value)
        End SyncLock
        Console.WriteLine(name & " callback handed over by " & CallContext.GetData("ClientIPAddress").ToString)
    End Sub

    Private Sub removeCallBack(ByRef callBacks As [Delegate], ByVal value As [Delegate])
        SyncLock Me
            callBacks = [Delegate].Remove(callBacks, value)
        End SyncLock
    End Sub

    ' Called by Main every 100 ms: each tab with an open market gets pricesUpdated every refreshRate seconds.
    Public Sub refreshDueTabs()
        Dim due As New List(Of Integer)
        SyncLock Me
            For Each pair As KeyValuePair(Of Integer, TabState) In tabs
                If pair.Value.market IsNot Nothing And Now >= pair.Value.lastUpdate.AddSeconds(pair.Value.refreshRate) Then due.Add(pair.Key)
            Next
        End SyncLock
        For Each tabIndex As Integer In due
            invokePricesUpdated(tabIndex)
        Next
    End Sub
#End Region

#Region "IRemoteLib"
    Public Function getUserName(ByVal ip As String) As String Implements IRemoteLib.IRemoteLib.getUserName
        Return rows("user")(0)(1)
    End Function

    Public Function getSports(ByVal ip As String) As String() Implements IRemoteLib.IRemoteLib.getSports
        Return rows("sport").ConvertAll(Function(r) r(2) & "|" & r(1)).ToArray
    End Function

    Public Function getMarket(ByVal marketId As Integer, ByVal ip As String) As String() Implements IRemoteLib.IRemoteLib.getMarket
        Return rows("runner").FindAll(Function(r) r(1) = CStr(marketId)).ConvertAll(Function(r) r(2) & "|" & r(3)).ToArray
    End Function

    Public Function getEvents(ByVal eventId As Integer, ByVal ip As String) As String() Implements IRemoteLib.IRemoteLib.getEvents
        Return rows("event").FindAll(Function(r) r(2) = CStr(eventId)).ConvertAll(Function(r) If(r(7) = "", "E", "M") & "|" & r(3) & "|" & r(1) & "|" & r(4) & "|" & r(5) & "|" & r(6)).ToArray
    End Function

    Public Function openMarket(ByVal eventId As Integer, ByVal exchangeId As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.openMarket
        SyncLock Me
            Dim market() As String = rows("event").Find(Function(r) r(1) = CStr(eventId) And r(7) <> "")
            If market Is Nothing Then Return "MARKET_NOT_FOUND"
            tab(tabIndex).market = market
            tab(tabIndex).lastUpdate = Now
            Return "OK"
        End SyncLock
    End Function

    Public Function layField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String() Implements IRemoteLib.IRemoteLib.layField
        Dim running As List(Of String())
        SyncLock Me
            running = runners(tabIndex).FindAll(Function(x) x(18) = "0")
        End SyncLock
        Dim results As New List(Of String)
        For Each r As String() In running
            results.Add(placeBet(CInt(r(2)), "L", odds, stake, ip, tabIndex, True, ""))
        Next
        Return results.ToArray
    End Function

    Public Function placeBet(ByVal selecId As Integer, ByVal betType As String, ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean, ByVal token As String) As String Implements IRemoteLib.IRemoteLib.placeBet
        Dim b As BetRecord
        SyncLock Me
            b = place(selecId, betType, odds, stake, tabIndex)
        End SyncLock
        Dim resultCode As String = If(b Is Nothing, "INVALID_BET", "OK")
        If b Is Nothing Then b = New BetRecord
        callBack(betPlaced, b.ref, selecId, b.avgPrice, b.sizeMatched, resultCode, token, tabIndex)
        Return If(waitForResult, resultCode, "")
    End Function

    Public Sub setRefreshRate(ByVal refRate As Double, ByVal ip As String, ByVal tabIndex As Integer) Implements IRemoteLib.IRemoteLib.setRefreshRate
        SyncLock Me
            tab(tabIndex).refreshRate = refRate
        End SyncLock
    End Sub

    Public Function getRefreshRate(ByVal ip As String, ByVal tabIndex As Integer) As Double Implements IRemoteLib.IRemoteLib.getRefreshRate
        SyncLock Me
            Return tab(tabIndex).refreshRate
        End SyncLock
    End Function

    Public Function getMarketId(ByVal tabIndex As Integer) As Integer Implements IRemoteLib.IRemoteLib.getMarketId
        SyncLock Me
            If tab(tabIndex).market Is Nothing Then Return 0
            Return CInt(tab(tabIndex).market(1))
        End SyncLock
    End Function

    Public Function getStartTime(ByVal tabIndex As Integer) As Date Implements IRemoteLib.IRemoteLib.getStartTime
        SyncLock Me
            If tab(tabIndex).market Is Nothing Then Return Nothing
            Return CDate(tab(tabIndex).market(4))
        End SyncLock
    End Function

    Public Function cancelAllBets(ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.cancelAllBets
        SyncLock Me
            For Each b As BetRecord In placedBets.FindAll(Function(x) x.tabIndex = tabIndex And isOpen(x))
                cancel(b)
            Next
        End SyncLock
        Return "OK"
    End Function

    Public Function cancelBet(ByVal ref As String, ByVal tabIndex As Integer, ByVal ip As String) As Double Implements IRemoteLib.IRemoteLib.cancelBet
        SyncLock Me
            Dim b As BetRecord = findBet(ref)
            If Not isOpen(b) Then Return 0
            Return cancel(b)
        End SyncLock
    End Function

    ' Exposure is the liability of the open bets: a back bet's stake, a lay bet's stake times (odds - 1).
    Public Function getBalance(ByVal exchangeId As Integer, ByVal ip As String) As String Implements IRemoteLib.IRemoteLib.getBalance
        Dim balance As Double = Val(rows("user")(0)(2))
        Dim exposure As Double = 0
        SyncLock Me
            For Each b As BetRecord In placedBets.FindAll(Function(x) Not x.cancelled)
                exposure += If(b.betType = "B", b.stake, b.stake * (b.odds - 1))
            Next
        End SyncLock
        Return (balance - exposure) & "|" & balance & "|" & exposure
    End Function

    Public Function getBet(ByVal ip As String, ByVal ref As String, ByVal exchangeId As Integer) As String Implements IRemoteLib.IRemoteLib.getBet
        SyncLock Me
            Dim b As BetRecord = findBet(ref)
            If b Is Nothing Then Return "BET_ID_INVALID"
            Dim status As String = If(b.cancelled, "C", If(b.sizeMatched > 0, "M", "U"))
            Dim matchedDate As String = If(b.sizeMatched > 0, b.placed.ToString("yyyy-MM-dd HH:mm:ss"), "")
            Return Join(New String() {b.ref, b.avgPrice, status, b.betType, "E", matchedDate, b.sizeMatched, b.odds, If(isOpen(b), b.stake, 0), _
                                      b.stake, b.runner(2), b.runner(3), 0, "OK"}, "|")
        End SyncLock
    End Function

    ' Replaces an unmatched bet with a new one at the new odds and stake.
    Public Function updateBet(ByVal ip As String, ByVal ref As String, ByVal oldOdds As Double, ByVal oldStake As Double, ByVal newOdds As Double, ByVal newStake As Double, ByVal exchangeId As Integer) As String Implements IRemoteLib.IRemoteLib.updateBet
        SyncLock Me
            Dim b As BetRecord = findBet(ref)
            If Not isOpen(b) Then Return "BET_NOT_UPDATABLE"
            Dim stakeCancelled As Double = cancel(b)
            Dim newBet As BetRecord = place(CInt(b.runner(2)), b.betType, newOdds, newStake, b.tabIndex)
            Return newBet.ref & "|" & stakeCancelled & "|OK"
        End SyncLock
    End Function

    Public Function loadQuickPickList(ByVal marketType As Byte, ByVal ip As String, ByVal tabIndex As Integer, ByVal clearExisting As Boolean) As String Implements IRemoteLib.IRemoteLib.loadQuickPickList
        SyncLock Me
            Dim list As List(Of Integer) = tab(tabIndex).quickPickList
            If clearExisting Then list.Clear()
            For Each r As String() In rows("event").FindAll(Function(x) x(7) = CStr(marketType) And Not list.Contains(CInt(x(1))))
                list.Add(CInt(r(1)))
            Next
            Return CStr(list.Count)
        End SyncLock
    End Function

    Public Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.setQuickPickAutoSelect
        SyncLock Me
            tab(tabIndex).waitUntilAfterOff = waitUntilAfterOff
            tab(tabIndex).timeBeforeOff = timeBeforeOff
        End SyncLock
        Return "OK"
    End Function

    Default Public Property horseForm(ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.horseForm
        Get
            SyncLock Me
                Return Join(runners(tabIndex).ConvertAll(Function(r) r(3) & "|" & r(21) & "|" & r(22) & "|" & r(23)).ToArray, "~")
            End SyncLock
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ' One row a runner, each ending with "|"; the fields follow ComClass.getPrices.
    Public Property prices(ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.prices
        Get
            Dim result As String = ""
            SyncLock Me
                For Each r As String() In runners(tabIndex)
                    Dim levels(11) As String
                    Array.Copy(r, 4, levels, 0, 12)
                    result &= Join(New String() {r(3), Join(levels, "~"), liability(tabIndex, r), r(20), r(16), r(17), "False", "False", "False", _
                                                 r(18), r(19), r(1), "1", "0"}, "~") & "|"
                Next
            End SyncLock
            Return result
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property bets(ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.bets
        Get
            Dim result As String = ""
            SyncLock Me
                For Each b As BetRecord In placedBets.FindAll(Function(x) x.tabIndex = tabIndex And Not x.cancelled)
                    result &= Join(New String() {b.runner(3), b.ref, b.placed.ToString("yyyy-MM-dd HH:mm:ss"), b.betType, b.stake, b.odds, _
                                                 If(b.sizeMatched > 0, "F", "U"), b.runner(2), 0, b.runner(1)}, "~") & "|"
                Next
            End SyncLock
            Return result
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property lastPriceUpdateTime(ByVal tabIndex As Integer) As Date Implements IRemoteLib.IRemoteLib.lastPriceUpdateTime
        Get
            SyncLock Me
                Return tab(tabIndex).lastUpdate
            End SyncLock
        End Get
        Set(ByVal value As Date)
        End Set
    End Property

    Public Sub setKeepBetType(ByVal keepBetType As Integer, ByVal ip As String, ByVal tabIndex As Integer) Implements IRemoteLib.IRemoteLib.setKeepBetType
        SyncLock Me
            tab(tabIndex).keepBetType = keepBetType
        End SyncLock
    End Sub

    Public Function getKeepBetType(ByVal tabIndex As Integer) As Integer Implements IRemoteLib.IRemoteLib.getKeepBetType
        SyncLock Me
            Return tab(tabIndex).keepBetType
        End SyncLock
    End Function

    Public Function getTradedVolume(ByVal selection As String, ByVal ip As String, ByVal tabIndex As Integer) As String() Implements IRemoteLib.IRemoteLib.getTradedVolume
        SyncLock Me
            Dim r() As String = runners(tabIndex).Find(Function(x) x(3) = selection Or x(2) = selection)
            If r Is Nothing Then Return Nothing
            Dim result As New List(Of String)
            For x As Integer = 29 To r.Length - 2 Step 2
                result.Add(r(x) & "|" & r(27) & "|" & r(28) & "|" & r(x + 1))
            Next
            Return result.ToArray
        End SyncLock
    End Function

    Public Function getAllTradedVolume(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String Implements IRemoteLib.IRemoteLib.getAllTradedVolume
        Dim result As String
        SyncLock Me
            result = tradedVolume(tabIndex)
        End SyncLock
        If waitForResult Then Return result
        callBack(tradedVolumeComplete, result, "OK", tabIndex)
        Return ""
    End Function

    Public Function getSelectionName(ByVal selecId As String, ByVal tabIndex As Integer) As String Implements IRemoteLib.IRemoteLib.getSelectionName
        SyncLock Me
            Dim r() As String = rows("runner").Find(Function(x) x(2) = selecId)
            If r Is Nothing Then Return ""
            Return r(3)
        End SyncLock
    End Function

    Public Function getMarketDepth(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String Implements IRemoteLib.IRemoteLib.getMarketDepth
        Dim result As String
        SyncLock Me
            result = marketDepth(tabIndex)
        End SyncLock
        If waitForResult Then Return result
        callBack(marketDepthComplete, result, "OK", tabIndex)
        Return ""
    End Function

    Public WriteOnly Property getMarketDepthCompleteCallBack() As IRemoteLib.IRemoteLib.getMarketDepthCompleteDeleg Implements IRemoteLib.IRemoteLib.getMarketDepthCompleteCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.getMarketDepthCompleteDeleg)
            addCallBack(marketDepthComplete, value, "getMarketDepthComplete")
        End Set
    End Property

    Public WriteOnly Property removeGetMarketDepthCompleteCallBack() As IRemoteLib.IRemoteLib.getMarketDepthCompleteDeleg Implements IRemoteLib.IRemoteLib.removeGetMarketDepthCompleteCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.getMarketDepthCompleteDeleg)
            removeCallBack(marketDepthComplete, value)
        End Set
    End Property

    Public WriteOnly Property getAllTradedVolumeCompleteCallBack() As IRemoteLib.IRemoteLib.getAllTradedVolumeCompleteDeleg Implements IRemoteLib.IRemoteLib.getAllTradedVolumeCompleteCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.getAllTradedVolumeCompleteDeleg)
            addCallBack(tradedVolumeComplete, value, "getAllTradedVolumeComplete")
        End Set
    End Property

    Public WriteOnly Property removeGetAllTradedVolumeCompleteCallBack() As IRemoteLib.IRemoteLib.getAllTradedVolumeCompleteDeleg Implements IRemoteLib.IRemoteLib.removeGetAllTradedVolumeCompleteCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.getAllTradedVolumeCompleteDeleg)
            removeCallBack(tradedVolumeComplete, value)
        End Set
    End Property

    Public WriteOnly Property betPlacedCallBack() As IRemoteLib.IRemoteLib.betPlacedDeleg Implements IRemoteLib.IRemoteLib.betPlacedCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.betPlacedDeleg)
            addCallBack(betPlaced, value, "betPlaced")
        End Set
    End Property

    Public WriteOnly Property removeBetPlacedCallBack() As IRemoteLib.IRemoteLib.betPlacedDeleg Implements IRemoteLib.IRemoteLib.removeBetPlacedCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.betPlacedDeleg)
            removeCallBack(betPlaced, value)
        End Set
    End Property

    Public WriteOnly Property pricesUpdatedCallBack() As IRemoteLib.IRemoteLib.pricesUpdatedDeleg Implements IRemoteLib.IRemoteLib.pricesUpdatedCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.pricesUpdatedDeleg)
            addCallBack(pricesUpdated, value, "pricesUpdated")
        End Set
    End Property

    Public WriteOnly Property removePricesUpdatedCallBack() As IRemoteLib.IRemoteLib.pricesUpdatedDeleg Implements IRemoteLib.IRemoteLib.removePricesUpdatedCallBack
        Set(ByVal value As IRemoteLib.IRemoteLib.pricesUpdatedDeleg)
            removeCallBack(pricesUpdated, value)
        End Set
    End Property

    Public Sub invokePricesUpdated(ByVal tabIndex As Integer) Implements IRemoteLib.IRemoteLib.invokePricesUpdated
        SyncLock Me
            tab(tabIndex).lastUpdate = Now
        End SyncLock
        callBack(pricesUpdated, tabIndex)
    End Sub

    Public ReadOnly Property baVersion() As String Implements IRemoteLib.IRemoteLib.baVersion
        Get
            Return "stand-in " & GetType(StandInServer).Assembly.GetName().Version.ToString
        End Get
    End Property
#End Region

End Class
