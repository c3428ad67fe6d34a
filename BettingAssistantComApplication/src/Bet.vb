''' <summary>
''' Plain record of one bet: selection, reference, date, type, stake, odds, matched flag, and
''' selection, sub-market and market ids.
''' </summary>
Public Class Bet
    Public selection As String
    Public [ref] As String
    Public betDate As String
    Public betType As String
    Public stake As Double
    Public odds As Double
    Public matched As Boolean
    Public selectionId As Integer
    Public subMarket As Integer
    Public marketId As Integer
End Class
