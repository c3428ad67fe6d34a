Partial Public Class ComClass

    ''' <summary>
    ''' Connects this object to the server once: the local callback channel (one per process,
    ''' shared by every Listener), the server proxy and the four callbacks. Errors are swallowed,
    ''' and a server that is not running yet is tried again on the next call.
    ''' </summary>
    Private Sub Init()
        If initialised Then Exit Sub
        Try
            decimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            tcpChannel = ChannelServices.GetChannel("tcp")
            If tcpChannel Is Nothing Then registerTcpChannel()
            server = Activator.GetObject(GetType(IRemoteLib.IRemoteLib), "tcp://" & serverIP & ":" & serverPort & "/BettingAssistant")
            server.betPlacedCallBack = AddressOf ListenerObject.betPlacedCallBack
            server.pricesUpdatedCallBack = AddressOf ListenerObject.pricesUpdatedCallBack
            server.getMarketDepthCompleteCallBack = AddressOf ListenerObject.getMarketDepthCompleteCallBack
            server.getAllTradedVolumeCompleteCallBack = AddressOf ListenerObject.getAllTradedVolumeCompleteCallBack
            initialised = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes the callbacks off the current server; a server that is gone is ignored.
    ''' </summary>
    Private Sub removeCallBacks()
        Try
            server.removeBetPlacedCallBack = AddressOf ListenerObject.betPlacedCallBack
            server.removePricesUpdatedCallBack = AddressOf ListenerObject.pricesUpdatedCallBack
            server.removeGetMarketDepthCompleteCallBack = AddressOf ListenerObject.getMarketDepthCompleteCallBack
            server.removeGetAllTradedVolumeCompleteCallBack = AddressOf ListenerObject.getAllTradedVolumeCompleteCallBack
        Catch ex As Exception
        End Try
    End Sub

End Class
