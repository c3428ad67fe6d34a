' Server channel sink provider for .NET Remoting. When the channel builds its sink chain,
' CreateSink asks the next provider for its sink and wraps that sink in an IpInjectorSink, putting
' the new sink ahead of the rest of the chain. Next must be set before CreateSink runs; otherwise
' _nextProvider is Nothing and the call throws.
Imports BettingAssistantCom.Application
Imports System.Runtime.Remoting.Channels

Namespace Global.BettingAssistantCom
Class IpInjectorSinkProvider
    Implements IServerChannelSinkProvider

    Private _nextProvider As IServerChannelSinkProvider

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Remoting builds providers declared in configuration through this constructor signature. Both
    ''' arguments are ignored.
    ''' </summary>
    Public Sub New(ByVal properties As System.Collections.IDictionary, ByVal providerData As System.Collections.ICollection)

    End Sub

    Public Function CreateSink(ByVal channel As IChannelReceiver) As IServerChannelSink Implements IServerChannelSinkProvider.CreateSink
        Dim nextSink As IServerChannelSink

        nextSink = _nextProvider.CreateSink(channel)

        Return New IpInjectorSink(nextSink)
    End Function

    Public Property [Next]() As IServerChannelSinkProvider Implements IServerChannelSinkProvider.Next
        Get
            Return _nextProvider
        End Get
        Set(ByVal Value As IServerChannelSinkProvider)
            _nextProvider = Value
        End Set
    End Property

    Public Sub GetChannelData(ByVal channelData As IChannelDataStore) Implements IServerChannelSinkProvider.GetChannelData

    End Sub

End Class
End Namespace
