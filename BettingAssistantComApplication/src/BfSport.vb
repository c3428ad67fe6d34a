''' <summary>
''' Pairs a sport name with its integer id. The constructor sets both, and the properties read and
''' write the private fields with no checks, so either can be replaced later.
''' </summary>
Public Class BfSport

    Public Sub New(ByVal sportValue As String, ByVal sportIdValue As Integer)
        _sport = sportValue
        _sportId = sportIdValue
    End Sub

    Private _sport As String
    Private _sportId As Integer

    Public Property sport() As String
        Get
            Return _sport
        End Get
        Set(ByVal value As String)
            _sport = value
        End Set
    End Property


    Public Property sportId() As Integer
        Get
            Return _sportId
        End Get
        Set(ByVal value As Integer)
            _sportId = value
        End Set
    End Property

End Class
