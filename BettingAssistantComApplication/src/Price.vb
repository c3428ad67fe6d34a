''' <summary>
''' Snapshot of one selection's prices: three back and three lay levels, each an odds and money
''' pair. It also holds liability, reduction factor, and last and total matched figures, plus flags
''' for in play, suspended, closed and non-runner. The market id is stored as text.
''' </summary>
Public Class Price
    Public selection As String

    Public backOdds3 As Double
    Public backMoney3 As Double
    Public backOdds2 As Double
    Public backMoney2 As Double
    Public backOdds1 As Double
    Public backMoney1 As Double

    Public layOdds1 As Double
    Public layMoney1 As Double
    Public layOdds2 As Double
    Public layMoney2 As Double
    Public layOdds3 As Double
    Public layMoney3 As Double

    Public liability As Double
    Public reductionFactor As Double
    Public lastMatched As Double
    Public totalMatched As Double

    Public inPlay As Boolean
    Public suspended As Boolean
    Public closed As Boolean
    Public timeOfWithdrawal As String
    Public nonRunner As Boolean
    Public marketId As String
    Public numberOfWinners As Integer
    Public inPlayDelay As Integer

End Class
