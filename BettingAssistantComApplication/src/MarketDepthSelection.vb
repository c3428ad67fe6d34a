''' <summary>
''' One selection's depth data: matched total, last price, handicap, reduction factor, three SP
''' prices, and prices as an untyped Object array.
''' </summary>
Public Class MarketDepthSelection

    Public selection As String
    Public totalAmountMatched As Double
    Public lastPriceMatched As Double
    Public handicap As Double
    Public reductionFactor As Double
    Public farSPPrice As Double
    Public nearSPPrice As Double
    Public actualSPPrice As Double
    Public prices() As Object
End Class
