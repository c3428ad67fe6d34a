''' <summary>
''' Declares, with no implementation here, the operations for reading exchange data and for placing,
''' updating and cancelling bets. Most methods take an ip string, and many methods and all four
''' indexed properties take a tabIndex that selects which open market the member applies to. Per-tab
''' state is read and written through the indexed properties prices, bets, lastPriceUpdateTime and
''' horseForm, the default property. The three methods with a waitForResult flag (placeBet,
''' getAllTradedVolume and getMarketDepth) each have a matching delegate that carries a resultCode
''' and the tabIndex. The betPlacedDeleg delegate also returns the token string that placeBet
''' accepts, so a placed bet can be matched to its request. Callbacks are attached and detached
''' through paired write-only properties, one to add and one to remove, and invokePricesUpdated
''' takes the same tabIndex as the pricesUpdated delegate.
''' </summary>
Public Interface IRemoteLib

    '****************************************************************************************************************
    ' Basic Betfair API calls
    '****************************************************************************************************************
    Function getUserName(ByVal ip As String) As String
    Function getSports(ByVal ip As String) As String()
    Function getMarket(ByVal marketId As Integer, ByVal ip As String) As String()
    Function getEvents(ByVal eventId As Integer, ByVal ip As String) As String()

    '****************************************************************************************************************
    ' BA Specific functions
    '****************************************************************************************************************
    Function openMarket(ByVal eventId As Integer, ByVal exchangeId As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String
    Function layField(ByVal odds As Double, ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer) As String()
    Function placeBet(ByVal selecId As Integer, ByVal betType As String, ByVal odds As Double, _
                      ByVal stake As Double, ByVal ip As String, ByVal tabIndex As Integer, _
                      ByVal waitForResult As Boolean, ByVal token As String) As String
    Sub setRefreshRate(ByVal refRate As Double, ByVal ip As String, ByVal tabIndex As Integer)
    Function getRefreshRate(ByVal ip As String, ByVal tabIndex As Integer) As Double
    Function getMarketId(ByVal tabIndex As Integer) As Integer
    Function getStartTime(ByVal tabIndex As Integer) As Date
    Function cancelAllBets(ByVal ip As String, ByVal tabIndex As Integer) As String
    Function cancelBet(ByVal ref As String, ByVal tabIndex As Integer, ByVal ip As String) As Double
    Function getBalance(ByVal exchangeId As Integer, ByVal ip As String) As String
    Function getBet(ByVal ip As String, ByVal ref As String, ByVal exchangeId As Integer) As String
    Function updateBet(ByVal ip As String, _
                       ByVal ref As String, _
                       ByVal oldOdds As Double, _
                       ByVal oldStake As Double, _
                       ByVal newOdds As Double, _
                       ByVal newStake As Double, _
                       ByVal exchangeId As Integer) As String
    Function loadQuickPickList(ByVal marketType As Byte, ByVal ip As String, ByVal tabIndex As Integer, ByVal clearExisting As Boolean) As String
    Function setQuickPickAutoSelect(ByVal waitUntilAfterOff As Boolean, ByVal timeBeforeOff As Integer, ByVal ip As String, ByVal tabIndex As Integer) As String

    '****************************************************************************************************************
    ' Properties
    '****************************************************************************************************************    
    Default Property horseForm(ByVal tabIndex As Integer) As String
    Property prices(ByVal tabIndex As Integer) As String
    Property bets(ByVal tabIndex As Integer) As String
    Property lastPriceUpdateTime(ByVal tabIndex As Integer) As Date

    '****************************************************************************************************************
    ' Additional functions for specific exchanges
    '****************************************************************************************************************
    Sub setKeepBetType(ByVal keepBetType As Integer, ByVal ip As String, ByVal tabIndex As Integer)
    Function getKeepBetType(ByVal tabIndex As Integer) As Integer
    Function getTradedVolume(ByVal selection As String, ByVal ip As String, ByVal tabIndex As Integer) As String()
    Function getAllTradedVolume(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String
    Function getSelectionName(ByVal selecId As String, ByVal tabIndex As Integer) As String
    Function getMarketDepth(ByVal ip As String, ByVal tabIndex As Integer, ByVal waitForResult As Boolean) As String

    '****************************************************************************************************************
    ' Callback/delegate declarations
    '****************************************************************************************************************
    Delegate Sub pricesUpdatedDeleg(ByVal tabIndex As Integer)
    Delegate Sub getAllTradedVolumeCompleteDeleg(ByVal tradedVolume As String, ByVal resultCode As String, ByVal tabIndex As Integer)
    Delegate Sub getMarketDepthCompleteDeleg(ByVal marketDepth As String, ByVal resultCode As String, ByVal tabIndex As Integer)
    Delegate Sub betPlacedDeleg(ByVal ref As Long, _
                    ByVal selecId As Integer, _
                    ByVal avgPriceMatched As Double, _
                    ByVal sizeMatched As Double, _
                    ByVal resultCode As String, _
                    ByVal token As String, _
                    ByVal tabIndex As Integer)
    WriteOnly Property getMarketDepthCompleteCallBack() As getMarketDepthCompleteDeleg
    WriteOnly Property removeGetMarketDepthCompleteCallBack() As getMarketDepthCompleteDeleg
    WriteOnly Property getAllTradedVolumeCompleteCallBack() As getAllTradedVolumeCompleteDeleg
    WriteOnly Property removeGetAllTradedVolumeCompleteCallBack() As getAllTradedVolumeCompleteDeleg
    WriteOnly Property betPlacedCallBack() As betPlacedDeleg
    WriteOnly Property removeBetPlacedCallBack() As betPlacedDeleg
    WriteOnly Property pricesUpdatedCallBack() As pricesUpdatedDeleg
    WriteOnly Property removePricesUpdatedCallBack() As pricesUpdatedDeleg
    Sub invokePricesUpdated(ByVal tabIndex As Integer)

    '****************************************************************************************************************
    ' Other API information
    '****************************************************************************************************************
    ReadOnly Property baVersion() As String

End Interface
