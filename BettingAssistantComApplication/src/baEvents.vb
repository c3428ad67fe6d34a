' Callbacks exposed to COM clients through a dispatch-only interface, so late-bound clients
' receive them by name.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface baEvents
    Sub pricesUpdated()
    ''' <summary>
    ''' Here ref is a String, whereas Listener.betPlaced passes a Long, and no tab index is carried.
    ''' </summary>
    Sub betPlaced(ByVal ref As String, ByVal selecId As Integer, ByVal avgPriceMatched As Double, ByVal sizeMatched As Double, ByVal resultCode As String, ByVal token As String)
    Sub getMarketDepthComplete(ByVal marketDepth As Object, ByVal resultCode As String)
    Sub getAllTradedVolumeComplete(ByVal tradedVolume As Object, ByVal resultCode As String)
End Interface
