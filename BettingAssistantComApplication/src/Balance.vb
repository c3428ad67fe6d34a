''' <summary>
''' Plain holder for account figures: available balance, balance and exposure, each starting at
''' zero.
''' </summary>
Public Class Balance

    Public availBalance As Double = 0
    Public balance As Double = 0
    Public exposure As Double = 0

End Class
