''' <summary>
''' One selection's actual BSP and BSP matched totals, with its traded volumes as an untyped Object
''' array.
''' </summary>
Public Class TradedVolumeSelection

    Public selection As String
    Public actualBsp As Double
    Public totalBspBackMatchedAmount As Double
    Public totalBspLiabilityMatchedAmount As Double
    Public tradedVolumes() As Object

End Class
