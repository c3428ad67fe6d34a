''' <summary>
''' Holds one event or market exactly as given to the constructor. Name, id, start time and exchange
''' id are exposed through read-only properties. isMarket is set once, to True only when marketType
''' equals "M" and False for any other value. turnInPlay is stored unchanged as text and, unlike the
''' rest, stays a public writable field.
''' </summary>
Public Class BfEvent

    Public Sub New(ByVal eventValue As String, ByVal eventIdValue As Integer, ByVal startTimeValue As DateTime, ByVal exchangeId As Integer, ByVal marketType As String, ByVal turnInPlayValue As String)
        _event = eventValue
        _eventId = eventIdValue
        If marketType = "M" Then
            isMarket = True
        Else
            isMarket = False
        End If
        _startTime = startTimeValue
        _exchangeId = exchangeId
        turnInPlay = turnInPlayValue
    End Sub

    Public ReadOnly isMarket As Boolean
    Private _event As String
    Private _eventId As Integer
    Private _startTime As DateTime
    Private _exchangeId As Integer
    Public turnInPlay As String


    Public ReadOnly Property eventName() As String
        Get
            Return _event
        End Get
    End Property

    Public ReadOnly Property eventId() As Integer
        Get
            Return _eventId
        End Get
    End Property

    Public ReadOnly Property exchangeId() As Integer
        Get
            Return _exchangeId
        End Get
    End Property

    Public ReadOnly Property startTime() As DateTime
        Get
            Return _startTime
        End Get
    End Property


End Class
