' Exposes a COM-visible wrapper around a remote server object that is reached over .NET TCP
' remoting at serverIP:serverPort, so COM clients can drive it. Most members call Init, then
' forward the request with serverIP and tabIndex, and turn the reply into objects such as Price,
' Bet, BfEvent or MarketDepthSelection. Replies arrive as strings split on "|", "~" and ":", and
' numeric text goes through getVal. Callbacks from ListenerObject are re-raised as COM events only
' when their tab index equals tabIndex. The two decompress functions decode market depth and
' traded volume for both the direct calls and the completion events.
Imports IRemoteLib
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.InteropServices

<ComSourceInterfaces(GetType(baEvents))> _
Partial Public Class ComClass
#Region "Class Declaration"
    ''' <summary>
    ''' Remote object behind nearly every call. The decompress functions also use it to look up
    ''' selection names, so it must be ready before any reply is decoded.
    ''' </summary>
    Private server As IRemoteLib.IRemoteLib
    ''' <summary>
    ''' The default endpoint is used until setIPAddress changes it. The port also sets the base of
    ''' the range that registerTcpChannel searches.
    ''' </summary>
    Private serverIP As String = "127.0.0.1"
    Private serverPort As String = "8000"
    Public Event pricesUpdated()
    ''' <summary>
    ''' ref is a String here, while the listener supplies a Long; serverBetPlaced converts it.
    ''' </summary>
    Public Event betPlaced(ByVal ref As String, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String)
    Public Event getMarketDepthComplete(ByVal marketDepth As Object, ByVal resultCode As String)
    Public Event getAllTradedVolumeComplete(ByVal tradedVolume As Object, ByVal resultCode As String)
    ''' <summary>
    ''' Used only by getPrices to filter non-runners locally. It is never sent to the server.
    ''' </summary>
    Private inclNonRunners As Boolean = False
    ''' <summary>
    ''' getVal treats any value other than "." as a comma locale, including when this is unset.
    ''' </summary>
    Private decimalSeparator As String
    ''' <summary>
    ''' Selects the server tab that calls address, and the callbacks that pass the event filters.
    ''' Several instances with different values each see only their own tab.
    ''' </summary>
    Public tabIndex As Integer
    ''' <summary>
    ''' Created as a field initialiser, so it exists before the constructor attaches its four
    ''' handlers.
    ''' </summary>
    Private ListenerObject As Listener = New Listener
    ''' <summary>
    ''' Holds the channel that setIPAddress unregisters before it registers one for the new port.
    ''' </summary>
    Private tcpChannel As TcpChannel
    ''' <summary>
    ''' Handlers are attached once per instance, after the first Init. setIPAddress never adds them
    ''' again.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Init()
        AddHandler ListenerObject.betPlaced, AddressOf serverBetPlaced
        AddHandler ListenerObject.pricesUpdated, AddressOf serverPricesUpdated
        AddHandler ListenerObject.getMarketDepthComplete, AddressOf serverGetMarketDepthComplete
        AddHandler ListenerObject.getAllTradedVolumeComplete, AddressOf serverGetAllTradedVolumeComplete
    End Sub

    ''' <summary>
    ''' Val only understands "." and stops at the first comma, so commas are swapped first. For
    ''' example, "1,5" becomes "1.5" and gives 1.5. Unparseable or empty text gives 0. The Double
    ''' from Val is widened to Decimal.
    ''' </summary>
    Private Function getVal(ByVal s As String) As Decimal
        If decimalSeparator = "." Then
            Return Val(s)
        Else
            s = Replace(s, ",", ".")
            Return Val(s)
        End If
    End Function
#End Region


    ''' <summary>
    ''' Switches to another endpoint only when the IP or the port differs, so repeat calls with the
    ''' same values do nothing. Every exception is discarded, so the caller gets no sign of whether
    ''' the switch happened.
    ''' </summary>
    Public Sub setIPAddress(ByVal ip As String, ByVal port As String)
        Try
            Init()
            If Not (ip = serverIP) Or Not (port = serverPort) Then
                ' Runs while serverIP and serverPort still hold the old endpoint.
                removeCallBacks()
                serverIP = ip
                serverPort = port
                ' The old channel is released before the new port range is tried, so the new range
                ' can't collide with the channel this instance already holds.
                ChannelServices.UnregisterChannel(tcpChannel)
                registerTcpChannel()

                ' Init makes the proxy for the new server and hands the callbacks to it.
                initialised = False
                Init()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tries ports port+1 to port+50 and keeps the first that registers; a failure moves on to the
    ''' next port. With "8000" the range is 8001 to 8050. A non-numeric port makes Val return 0,
    ''' which gives ports 1 to 50. If all fifty fail, no error is raised.
    ''' </summary>
    Private Sub registerTcpChannel()
        For idx As Integer = Val(serverPort) + 1 To Val(serverPort) + 50
            Try
                tcpChannel = New TcpChannel(idx)
                ChannelServices.RegisterChannel(tcpChannel, False)
                Exit For
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Init sits inside the Try, so a connection failure also yields "".
    ''' </summary>
    Public Function getUserName() As String
        Try
            Init()
            Return server.getUserName(serverIP)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' horseForm holds records split by "~", each with fields "name|form|saddle cloth|days since
    ''' last run". Only records with exactly four fields are checked. For example, "Star|1-2|7|14"
    ''' gives 7 for "Star". A missing horse gives 0, because Nothing is 0 for Integer. There is no
    ''' Try, so remote errors reach the caller.
    ''' </summary>
    Public Function getSaddleCloth(ByVal horse As String) As Integer
        Init()
        Dim horses() As String = Split(server.horseForm(tabIndex), "~")
        If horses.Length <> 0 Then
            For idx As Integer = 0 To horses.Length - 1
                Dim horseDetail() As String = Split(horses(idx), "|")
                If horseDetail.Length = 4 Then
                    If horseDetail(0) = horse Then
                        ' Convert.ToInt32 on a Decimal rounds to the nearest integer, with ties
                        ' going to the even value, so "7.5" gives 8.
                        Return Convert.ToInt32(getVal(horseDetail(2)))
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same record scan as getSaddleCloth, but it returns field 1 as text, or "" when the horse is
    ''' not found.
    ''' </summary>
    Public Function getHorseForm(ByVal horse As String) As String
        Init()
        Dim horses() As String = Split(server.horseForm(tabIndex), "~")
        If horses.Length <> 0 Then
            For idx As Integer = 0 To horses.Length - 1
                Dim horseDetail() As String = Split(horses(idx), "|")
                If horseDetail.Length = 4 Then
                    If horseDetail(0) = horse Then
                        Return horseDetail(1)
                    End If
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Field 3 of the matching record, or 0 when the horse is missing. Like the other two lookups,
    ''' it lets remote errors through.
    ''' </summary>
    Public Function getDaysSinceLastRun(ByVal horse As String) As Integer
        Init()
        Dim horses() As String = Split(server.horseForm(tabIndex), "~")
        If horses.Length <> 0 Then
            For idx As Integer = 0 To horses.Length - 1
                Dim horseDetail() As String = Split(horses(idx), "|")
                If horseDetail.Length = 4 Then
                    If horseDetail(0) = horse Then
                        Return Convert.ToInt32(getVal(horseDetail(3)))
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Each reply string is "id|name". For example, {"1|Soccer","7|Racing"} gives two BfSport
    ''' objects. An empty reply gives a one-element array holding Nothing. A string without "|"
    ''' throws to the caller.
    ''' </summary>
    Public Function getSports() As Object()
        Init()
        Dim arr() As Object = server.getSports(serverIP)
        Dim sports(0) As Object
        Dim intCounter As Integer = -1
        Dim strArr() As String
        sports(0) = Nothing
        For Each str As String In arr
            intCounter += 1
            ' The counter starts at -1, so the first pass resizes to one slot and overwrites the
            ' Nothing placeholder.
            ReDim Preserve sports(intCounter)
            strArr = Split(str, "|")
            sports(intCounter) = New BfSport(strArr(0), strArr(1))
        Next
        Return sports
    End Function

    ''' <summary>
    ''' Each record has six "|" fields. Wire fields 1 to 4 become the first four constructor
    ''' arguments, field 0 the fifth and field 5 the sixth. Any failure inside the Try returns one
    ''' placeholder BfEvent, so the result is never empty. Init is outside the Try, so its failures
    ''' propagate.
    ''' </summary>
    Public Function getEvents(ByVal eventId As Integer) As Object()
        Init()
        Try
            Dim arr() As Object = server.getEvents(eventId, serverIP)
            Dim events(0) As Object
            Dim intCounter As Integer = -1
            Dim strArr() As String
            events(0) = Nothing
            For Each str As String In arr
                intCounter += 1
                ReDim Preserve events(intCounter)
                strArr = Split(str, "|")
                events(intCounter) = New BfEvent(strArr(1), strArr(2), strArr(3), strArr(4), strArr(0), strArr(5))
            Next
            Return events
        Catch ex As Exception
            Dim events(0) As Object
            events(0) = New BfEvent("", 0, Nothing, 0, 0, "")
            Return events
        End Try
    End Function

    ''' <summary>
    ''' The server's answer is not passed back; the caller always receives "".
    ''' </summary>
    Public Function openMarket(ByVal eventId As Integer, ByVal exchangeId As Integer) As String
        Init()
        server.openMarket(eventId, exchangeId, serverIP, tabIndex)
        Return ""
    End Function

    Public Function layField(ByVal odds As Double, ByVal stake As Double) As String()
        Init()
        Return server.layField(odds, stake, serverIP, tabIndex)
    End Function

    ''' <summary>
    ''' A remote failure returns "", so callers can only detect failure through an empty reply.
    ''' </summary>
    Public Function placeBet(ByVal selecId As Integer, ByVal betType As String, ByVal odds As Double, ByVal stake As Double, Optional ByVal waitForResult As Boolean = True, Optional ByVal token As String = "") As String
        Init()
        Try
            Return server.placeBet(selecId, betType, odds, stake, serverIP, tabIndex, waitForResult, token)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rows are separated by "|" and columns by "~". Each row needs at least 25 columns. Column 20
    ''' flags a non-runner: "0" rows are kept, "1" rows are kept only when includeNonRunners is set,
    ''' and any other value drops the row. If every row is dropped, the result is Nothing. An empty
    ''' reply or an exception returns a one-element array holding Nothing.
    ''' </summary>
    Public Function getPrices() As Object()
        Init()
        Try
            Dim strPrices As String = server.prices(tabIndex)
            If strPrices <> "" Then
                Dim strRows() As String = Split(strPrices, "|")
                Dim strCols() As String
                Dim intCounter As Integer = -1
                Dim prices() As Object
                prices = Nothing
                ' Stops at Length-2 because the reply ends with "|"; the empty element after it is
                ' skipped.
                For idx As Integer = 0 To strRows.Length - 2
                    strCols = Split(strRows(idx), "~")
                    '# manage non-runners here
                    If strCols(20) = "0" Or (strCols(20) = "1" And inclNonRunners = True) Then
                        intCounter += 1
                        ReDim Preserve prices(intCounter)
                        prices(intCounter) = New Price
                        ' The array elements are typed Object, so these property sets are
                        ' late-bound and resolved at run time.
                        prices(intCounter).selection = strCols(0)
                        prices(intCounter).backOdds3 = getVal(strCols(1))
                        prices(intCounter).backMoney3 = getVal(strCols(2))
                        prices(intCounter).backOdds2 = getVal(strCols(3))
                        prices(intCounter).backMoney2 = getVal(strCols(4))
                        prices(intCounter).backOdds1 = getVal(strCols(5))
                        prices(intCounter).backMoney1 = getVal(strCols(6))
                        prices(intCounter).layOdds1 = getVal(strCols(7))
                        prices(intCounter).layMoney1 = getVal(strCols(8))
                        prices(intCounter).layOdds2 = getVal(strCols(9))
                        prices(intCounter).layMoney2 = getVal(strCols(10))
                        prices(intCounter).layOdds3 = getVal(strCols(11))
                        prices(intCounter).layMoney3 = getVal(strCols(12))
                        prices(intCounter).liability = getVal(strCols(13))
                        prices(intCounter).reductionFactor = getVal(strCols(14))
                        prices(intCounter).lastMatched = getVal(strCols(15))
                        prices(intCounter).totalMatched = getVal(strCols(16))
                        ' Only the exact text "False" gives False. Any other text, including "" or
                        ' "false", gives True.
                        If strCols(17) = "False" Then prices(intCounter).inPlay = False Else prices(intCounter).inPlay = True
                        If strCols(18) = "False" Then prices(intCounter).suspended = False Else prices(intCounter).suspended = True
                        If strCols(19) = "False" Then prices(intCounter).closed = False Else prices(intCounter).closed = True
                        prices(intCounter).timeOfWithdrawal = strCols(21)
                        ' The filter above lets only "0" or "1" through, so "1" is the only case
                        ' that sets nonRunner.
                        If strCols(20) = "0" Then prices(intCounter).nonRunner = False Else prices(intCounter).nonRunner = True
                        prices(intCounter).marketId = strCols(22)
                        prices(intCounter).numberOfWinners = getVal(strCols(23))
                        prices(intCounter).inPlayDelay = getVal(strCols(24))
                    End If
                Next
                Return prices
            Else
                Dim prices(0) As Object
                Return prices
            End If
        Catch ex As Exception
            Dim prices(0) As Object
            Return prices
        End Try
    End Function

    ''' <summary>
    ''' Expects each row to end with "|", so the array has one slot per row. For example, "a~…|b~…|"
    ''' splits into three parts and gives two bets. Without the trailing "|", the last row would be
    ''' lost. Failures and empty replies return a one-element array holding Nothing.
    ''' </summary>
    Public Function getBets() As Object()
        Init()
        Try
            Dim strBets As String = server.bets(tabIndex)
            If strBets <> "" Then
                Dim strRows() As String = Split(strBets, "|")
                Dim strCols() As String
                Dim bets(-2 + strRows.Length) As Object
                For idx As Integer = 0 To strRows.Length - 2
                    strCols = Split(strRows(idx), "~")
                    bets(idx) = New Bet
                    bets(idx).selection = strCols(0)
                    bets(idx).ref = strCols(1)
                    bets(idx).betDate = strCols(2)
                    bets(idx).betType = strCols(3)
                    bets(idx).stake = getVal(strCols(4))
                    bets(idx).odds = getVal(strCols(5))
                    ' matched is True exactly when column 6 is "F"; every other value gives False.
                    bets(idx).matched = strCols(6) = "F"
                    ' These id columns use Val directly, so no comma-to-dot normalising is done
                    ' for them.
                    bets(idx).selectionId = Val(strCols(7))
                    bets(idx).subMarket = Val(strCols(8))
                    bets(idx).marketId = Val(strCols(9))
                Next
                Return bets
            Else
                Dim bets(0) As Object
                Return bets
            End If
        Catch ex As Exception
            Dim bets(0) As Object
            Return bets
        End Try
    End Function

    ''' <summary>
    ''' Nothing is cached here; each get and set goes to the server for the current tab.
    ''' </summary>
    Public Property refreshRate() As Double
        Get
            Init()
            Return server.getRefreshRate(serverIP, tabIndex)
        End Get
        Set(ByVal Value As Double)
            Init()
            server.setRefreshRate(Value, serverIP, tabIndex)
        End Set
    End Property

    Public ReadOnly Property marketId() As Integer
        Get
            Init()
            Return server.getMarketId(tabIndex)
        End Get
    End Property

    Public ReadOnly Property startTime() As DateTime
        Get
            Init()
            Return server.getStartTime(tabIndex)
        End Get
    End Property

    Public Property keepBetType() As Integer
        Get
            Init()
            Return server.getKeepBetType(tabIndex)
        End Get
        Set(ByVal Value As Integer)
            Init()
            server.setKeepBetType(Value, serverIP, tabIndex)
        End Set
    End Property

    ''' <summary>
    ''' Stored locally and only read by later getPrices calls. Init is still called, although this
    ''' property doesn't touch the server.
    ''' </summary>
    Public Property includeNonRunners() As Boolean
        Get
            Init()
            Return inclNonRunners
        End Get
        Set(ByVal Value As Boolean)
            Init()
            inclNonRunners = Value
        End Set
    End Property

    Public ReadOnly Property baVersion() As String
        Get
            Init()
            Return server.baVersion
        End Get
    End Property

    Public Function cancelAllBets() As String
        Init()
        Return server.cancelAllBets(serverIP, tabIndex)
    End Function

    ''' <summary>
    ''' There is no Try here, so remote errors propagate. The argument order sends tabIndex before
    ''' serverIP.
    ''' </summary>
    Public Function cancelBet(ByVal ref As String) As Double
        Init()
        Return server.cancelBet(ref, tabIndex, serverIP)
    End Function

    ''' <summary>
    ''' The reply is "available|balance|exposure". On any failure, the result is a bare Object with
    ''' none of the Balance members.
    ''' </summary>
    Public Function getBalance(ByVal exchangeId As Integer) As Object
        Init()
        Try
            Dim balanceObj As Object = New Balance
            Dim strBalance As String = server.getBalance(exchangeId, serverIP)
            Dim strArr() As String = Split(strBalance, "|")
            balanceObj.availBalance = getVal(strArr(0))
            balanceObj.balance = getVal(strArr(1))
            balanceObj.exposure = getVal(strArr(2))
            Return balanceObj
        Catch ex As Exception
            Return New Object
        End Try
    End Function

    ''' <summary>
    ''' The reply has fourteen "|" fields in the order assigned below. An empty matched date leaves
    ''' matchedDate at its default. A failure returns an empty BetDetail.
    ''' </summary>
    Public Function getBet(ByVal ref As String, Optional ByVal exchangeId As Integer = 1) As Object
        Init()
        Try
            Dim detail As Object = New BetDetail
            Dim strBet As String = server.getBet(serverIP, ref, exchangeId)
            Dim strArr() As String = Split(strBet, "|")
            detail.ref = strArr(0)
            detail.avgPrice = getVal(strArr(1))
            detail.betStatus = strArr(2)
            detail.betType = strArr(3)
            detail.betCategoryType = strArr(4)
            If strArr(5) <> "" Then detail.matchedDate = strArr(5)
            detail.matchedSize = getVal(strArr(6))
            detail.price = getVal(strArr(7))
            detail.remainingSize = getVal(strArr(8))
            detail.requestedSize = getVal(strArr(9))
            detail.selectionId = getVal(strArr(10))
            detail.selectionName = strArr(11)
            detail.profitAndLoss = strArr(12)
            detail.errorCode = strArr(13)
            Return detail
        Catch ex As Exception
            Return New BetDetail
        End Try
    End Function

    ''' <summary>
    ''' The reply is either "newRef|stakeCancelled|resultCode" or just a result code. For example,
    ''' "123|2.5|OK" fills all three fields, while "ERROR" sets only resultCode. A two-field reply
    ''' fails on strArr(2) and ends up as "UNKNOWN ERROR".
    ''' </summary>
    Public Function updateBet(ByVal ref As String, ByVal oldOdds As Double, ByVal oldStake As Double, ByVal newOdds As Double, ByVal newStake As Double, Optional ByVal exchangeId As Integer = 1) As Object
        Init()
        Try
            Dim result As Object = New UpdateBetResult
            Dim strResult As String = server.updateBet(serverIP, ref, oldOdds, oldStake, newOdds, newStake, exchangeId)
            Dim strArr() As String = Split(strResult, "|")
            If strArr.Length > 1 Then
                result.newRef = getVal(strArr(0))
                result.stakeCancelled = getVal(strArr(1))
                result.resultCode = strArr(2)
            Else
                result.resultCode = strArr(0)
            End If
            Return result
        Catch ex As Exception
            Dim result As Object = New UpdateBetResult
            result.resultCode = "UNKNOWN ERROR"
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Each element is "odds|bspBack|bspLiability|total". A Nothing reply gives one all-zero
    ''' TradedVolume. An exception gives Nothing.
    ''' </summary>
    Public Function getTradedVolume(ByVal selection As String) As Object
        Init()
        Try
            Dim strTradedVolume As String() = server.getTradedVolume(selection, serverIP, tabIndex)
            If Not IsNothing(strTradedVolume) Then
                Dim strRows() As String
                Dim tradedVolume(strTradedVolume.Length - 1) As Object
                For idx As Integer = 0 To strTradedVolume.Length - 1
                    strRows = Split(strTradedVolume(idx), "|")
                    tradedVolume(idx) = New TradedVolume
                    tradedVolume(idx).odds = getVal(strRows(0))
                    tradedVolume(idx).totalBspBackMatchedAmount = getVal(strRows(1))
                    tradedVolume(idx).totalBspLiabilityMatchedAmount = getVal(strRows(2))
                    tradedVolume(idx).totalMatchedAmount = getVal(strRows(3))
                Next
                Return tradedVolume
            Else
                Dim tradedVolume(0) As Object
                tradedVolume(0) = New TradedVolume
                tradedVolume(0).odds = 0
                tradedVolume(0).totalBspBackMatchedAmount = 0
                tradedVolume(0).totalBspLiabilityMatchedAmount = 0
                tradedVolume(0).totalMatchedAmount = 0
                Return tradedVolume
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' With waitForResult the reply is decoded at once. Otherwise the call only starts the request,
    ''' Nothing is returned, and a later getAllTradedVolumeComplete event is decoded by the same
    ''' function.
    ''' </summary>
    Public Function getAllTradedVolume(Optional ByVal waitForResult As Boolean = True) As Object
        Init()
        Try
            If waitForResult Then
                Dim resStr As String = server.getAllTradedVolume(serverIP, tabIndex, waitForResult)
                Return decompressTradedVolume(resStr)
            Else
                server.getAllTradedVolume(serverIP, tabIndex, waitForResult)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same two modes as getAllTradedVolume, with the getMarketDepthComplete event as the deferred
    ''' path.
    ''' </summary>
    Public Function getMarketDepth(Optional ByVal waitForResult As Boolean = True) As Object
        Init()
        Try
            If waitForResult Then
                Dim resStr As String = server.getMarketDepth(serverIP, tabIndex, waitForResult)
                Return decompressMarketDepth(resStr)
            Else
                server.getMarketDepth(serverIP, tabIndex, waitForResult)
                Return Nothing
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' ":" splits the reply. Element 0 is the market header and is skipped, so a reply with no ":"
    ''' gives Nothing. Each selection has runner fields ("~"), then "|", then the price list. There
    ''' is no Try, so getMarketDepth swallows decoding errors but the completion event handler does
    ''' not.
    ''' </summary>
    Private Function decompressMarketDepth(ByVal resStr As String) As Object
        Dim marketDeps() As Object = Nothing
        Dim marketDepsCount As Integer = -1
        If resStr <> "" Then
            'Status;MarketId;~numberOfRunners(start)~selectionId|HCap|nearPrice|farPrice|batb|batl:selectionId~numberOfPrices~price1~qty1~qty2~qty3:price2~qty1~qty2~qty3: ..... etc
            If InStr(resStr, "\") <> 0 Then
                ' Escaped separators become "^" so that they can't split fields. A value that
                ' contained them keeps "^" in their place.
                resStr = Replace(resStr, "\:", "^")
                resStr = Replace(resStr, "\,", "^")
                resStr = Replace(resStr, "\;", "^")
                resStr = Replace(resStr, "\~", "^")
                resStr = Replace(resStr, "\|", "^")
            End If
            Dim selections() As String = Split(resStr, ":")
            Dim selectionDetail() As String
            Dim selInfo() As String
            Dim prices() As String
            For idx As Integer = 1 To selections.Length - 1
                marketDepsCount += 1
                'REDIM ARRAY BY 1 TO ADD A NEW ROW.
                ReDim Preserve marketDeps(marketDepsCount)
                marketDeps(marketDepsCount) = New MarketDepthSelection
                selectionDetail = selections(idx).Split("|")
                selInfo = selectionDetail(0).Split("~") 'Contains runner info
                ' Runner field 0 is the selection id, resolved to a name by the server. The fields
                ' read below are 2, 3, 5, 8, 9 and 10.
                marketDeps(marketDepsCount).selection = server.getSelectionName(selInfo(0), tabIndex)
                marketDeps(marketDepsCount).totalAmountMatched = getVal(selInfo(2))
                marketDeps(marketDepsCount).lastPriceMatched = getVal(selInfo(3))
                marketDeps(marketDepsCount).reductionFactor = getVal(selInfo(5))
                marketDeps(marketDepsCount).farSPPrice = getVal(selInfo(8))
                marketDeps(marketDepsCount).nearSPPrice = getVal(selInfo(9))
                marketDeps(marketDepsCount).actualSPPrice = getVal(selInfo(10))
                prices = selectionDetail(1).Split("~")
                Dim pricesCount As Integer = -1
                ' Prices come in groups of five: odds, back available, lay available, BSP back and
                ' BSP lay. For example, ten values give two MarketDepth entries. A short last
                ' group fills only the fields that are present, because of the length checks.
                For x As Integer = 0 To prices.Length - 1 Step 5
                    pricesCount += 1
                    ReDim Preserve marketDeps(marketDepsCount).prices(pricesCount)
                    marketDeps(marketDepsCount).prices(pricesCount) = New MarketDepth
                    If prices.Length > x Then
                        marketDeps(marketDepsCount).prices(pricesCount).odds = getVal(prices(x))
                    End If
                    If prices.Length > x + 1 Then
                        marketDeps(marketDepsCount).prices(pricesCount).backAmountAvailable = getVal(prices(x + 1))
                    End If
                    If prices.Length > x + 2 Then
                        marketDeps(marketDepsCount).prices(pricesCount).layAmountAvailable = getVal(prices(x + 2))
                    End If
                    If prices.Length > x + 3 Then
                        marketDeps(marketDepsCount).prices(pricesCount).totalBSPBackAmountAvailable = getVal(prices(x + 3))
                    End If
                    If prices.Length > x + 4 Then
                        marketDeps(marketDepsCount).prices(pricesCount).totalBSPLayAmountAvailable = getVal(prices(x + 4))
                    End If
                Next
            Next
            Return marketDeps
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' ":" separates selections, and empty pieces such as one after a trailing ":" are skipped.
    ''' Part 0 of a selection holds id~?~actualBsp~bspBack~bspLiability. Each later "|" part is
    ''' "odds~matched". For example, "9~x~4.1~50~20|2.0~100|2.2~40" gives two TradedVolume entries,
    ''' each carrying BSP back 50 and liability 20.
    ''' </summary>
    Private Function decompressTradedVolume(ByVal resStr As String) As Object
        Dim tradedVolumes() As Object = Nothing
        Dim tVolCount As Integer = -1
        If resStr <> "" Then
            Dim selections() As String = Split(resStr, ":")
            Dim selInfo() As String
            Dim volInfo() As String
            For idx As Integer = 0 To selections.Length - 1
                If selections(idx) <> "" Then
                    tVolCount += 1
                    'REDIM ARRAY BY 1 TO ADD A NEW ROW.
                    ReDim Preserve tradedVolumes(tVolCount)
                    tradedVolumes(tVolCount) = New TradedVolumeSelection
                    selInfo = Split(selections(idx), "|")
                    For x As Integer = 0 To selInfo.Length - 1
                        volInfo = Split(selInfo(x), "~")
                        If x = 0 Then
                            tradedVolumes(tVolCount).selection = server.getSelectionName(volInfo(0), tabIndex)
                            tradedVolumes(tVolCount).actualBsp = getVal(volInfo(2))
                            tradedVolumes(tVolCount).totalBspBackMatchedAmount = getVal(volInfo(3))
                            tradedVolumes(tVolCount).totalBspLiabilityMatchedAmount = getVal(volInfo(4))
                            ' The array has exactly one slot per price part. A selection with no
                            ' price parts gets a zero-length array, because the upper bound is -1.
                            Dim tvols(selInfo.Length - 2) As Object
                            tradedVolumes(tVolCount).tradedVolumes = tvols
                        Else
                            tradedVolumes(tVolCount).tradedVolumes(x - 1) = New TradedVolume
                            tradedVolumes(tVolCount).tradedVolumes(x - 1).odds = getVal(volInfo(0))
                            tradedVolumes(tVolCount).tradedVolumes(x - 1).totalMatchedAmount = getVal(volInfo(1))
                            ' The selection-level BSP totals are copied into every price entry.
                            tradedVolumes(tVolCount).tradedVolumes(x - 1).totalBspBackMatchedAmount = tradedVolumes(tVolCount).totalBspBackMatchedAmount
                            tradedVolumes(tVolCount).tradedVolumes(x - 1).totalBspLiabilityMatchedAmount = tradedVolumes(tVolCount).totalBspLiabilityMatchedAmount
                        End If
                    Next
                End If
            Next
            Return tradedVolumes
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Errors come back as exception text instead of being thrown, so the returned string may be an
    ''' error description.
    ''' </summary>
    Public Function loadQuickPickList(ByVal marketType As Byte, Optional ByVal clearExisting As Boolean = True) As String
        Init()
        Try
            Return server.loadQuickPickList(marketType, serverIP, tabIndex, clearExisting)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' As with loadQuickPickList, failures are reported as exception text in the returned string.
    ''' </summary>
    Public Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer) As String
        Init()
        Try
            Return server.setQuickPickAutoSelect(waitUntilAfterOff, timeBeforeOff, serverIP, tabIndex)
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

#Region "Events"
    ''' <summary>
    ''' idx is the server tab whose prices changed. Other tabs' updates are ignored.
    ''' </summary>
    Private Sub serverPricesUpdated(ByVal idx As Integer)
        Init()
        If idx = tabIndex Then
            RaiseEvent pricesUpdated()
        End If
    End Sub

    ''' <summary>
    ''' The Long ref is turned into a String for the COM event. Exceptions from Init or from client
    ''' handlers are discarded.
    ''' </summary>
    Public Sub serverBetPlaced(ByVal ref As Long, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String, ByVal idx As Integer)
        Try
            Init()
            If idx = tabIndex Then
                RaiseEvent betPlaced(ref.ToString, selecId, avgPriceMatched, sizeMatched, resultCode, token)
            End If
        Catch exp As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The string is decoded before it is raised, so clients receive objects. A decoding error is
    ''' not caught here.
    ''' </summary>
    Public Sub serverGetMarketDepthComplete(ByVal marketDepth As String, ByVal resultCode As String, ByVal idx As Integer)
        Init()
        If idx = tabIndex Then
            RaiseEvent getMarketDepthComplete(decompressMarketDepth(marketDepth), resultCode)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same decoding as getAllTradedVolume's waiting path.
    ''' </summary>
    Public Sub serverGetAllTradedVolumeComplete(ByVal tradedVolume As String, ByVal resultCode As String, ByVal idx As Integer)
        Init()
        If idx = tabIndex Then
            RaiseEvent getAllTradedVolumeComplete(decompressTradedVolume(tradedVolume), resultCode)
        End If
    End Sub
#End Region

#Region "Declarations"
    ''' <summary>
    ''' setIPAddress clears this just before its second Init call, so a changed endpoint gets a
    ''' fresh proxy.
    ''' </summary>
    Private initialised As Boolean
#End Region
End Class
