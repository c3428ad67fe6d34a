''' <summary>
''' One price level: odds, with the back, lay, BSP back and BSP lay amounts available at it.
''' </summary>
Public Class MarketDepth

    Public odds As Double
    Public backAmountAvailable As Double
    Public layAmountAvailable As Double
    Public totalBSPBackAmountAvailable As Double
    Public totalBSPLayAmountAvailable As Double
End Class
