''' <summary>
''' Event arguments carrying a single message string, set by the constructor.
''' </summary>
Public Class MessageEventArgs
    Inherits EventArgs

    Public Message As String

    Public Sub New(ByVal message As String)
        Me.Message = message
    End Sub

End Class
