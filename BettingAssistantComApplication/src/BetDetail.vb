''' <summary>
''' Plain record of one bet's details: prices, sizes, status, type, category, matched time,
''' selection, error code and profit and loss. Only ref is given a starting value, so it is never
''' Nothing.
''' </summary>
Public Class BetDetail
    Public [ref] As String = ""
    Public avgPrice As Double
    Public betStatus As String
    Public betType As String
    Public betCategoryType As String
    Public matchedDate As DateTime
    Public matchedSize As Double
    Public price As Double
    Public remainingSize As Double
    Public requestedSize As Double
    Public selectionId As Integer
    Public selectionName As String
    Public errorCode As String
    Public profitAndLoss As Double
End Class
