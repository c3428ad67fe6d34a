''' <summary>
''' Traded amounts at one odds level: total matched, BSP back matched and BSP liability matched.
''' </summary>
Public Class TradedVolume

    Public odds As Double
    Public totalBspBackMatchedAmount As Double
    Public totalBspLiabilityMatchedAmount As Double
    Public totalMatchedAmount As Double
End Class
