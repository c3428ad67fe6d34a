''' <summary>
''' Result of a bet update: new reference, stake cancelled and result code, each given a starting
''' value.
''' </summary>
Public Class UpdateBetResult
    Public newRef As String = ""
    Public stakeCancelled As Double = 0
    Public resultCode As String = ""
End Class
