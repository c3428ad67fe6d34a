''' <summary>
''' Remotable object that turns incoming callback calls into .NET events. Each CallBack method
''' raises its matching event with the same arguments, so handlers run synchronously inside the
''' remote call. Only betPlacedCallBack catches exceptions, and it discards any that a handler
''' throws; the other callbacks let them reach the caller. Deriving from MarshalByRefObject lets it
''' be passed by reference, and returning Nothing from InitializeLifetimeService gives it an
''' unlimited lease, so its proxy stays valid for the life of the process.
''' </summary>
Public Class Listener
    Inherits MarshalByRefObject

    Public Event betPlaced(ByVal ref As Long, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String, ByVal tabIndex As Integer)
    Public Event pricesUpdated(ByVal tabIndex As Integer)
    Public Event getMarketDepthComplete(ByVal marketDepth As String, ByVal resultCode As String, ByVal tabIndex As Integer)
    Public Event getAllTradedVolumeComplete(ByVal tradedVolume As String, ByVal resultCode As String, ByVal tabIndex As Integer)

    Public Sub betPlacedCallBack(ByVal ref As Long, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String, ByVal tabIndex As Integer)
        Try
            RaiseEvent betPlaced(ref, selecId, avgPriceMatched, sizeMatched, resultCode, token, tabIndex)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub pricesUpdatedCallBack(ByVal tabIndex As Integer)
        RaiseEvent pricesUpdated(tabIndex)
    End Sub

    Public Sub getMarketDepthCompleteCallBack(ByVal marketDepth As String, ByVal resultCode As String, ByVal tabIndex As Integer)
        RaiseEvent getMarketDepthComplete(marketDepth, resultCode, tabIndex)
    End Sub

    Public Sub getAllTradedVolumeCompleteCallBack(ByVal tradedVolume As String, ByVal resultCode As String, ByVal tabIndex As Integer)
        RaiseEvent getAllTradedVolumeComplete(tradedVolume, resultCode, tabIndex)
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class
