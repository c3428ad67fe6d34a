''' <summary>
''' A server channel sink that puts the caller's IP address into the call context as
''' "ClientIPAddress", for the called object to read, and hands the call on to the next sink.
''' </summary>
Public Class IpInjectorSink
    Implements IServerChannelSink

    ''' <summary>
    ''' The sink that follows this one in the server chain; every message and the NextChannelSink
    ''' property go through it, so it must not be Nothing.
    ''' </summary>
    Private _nextSink As IServerChannelSink

    Public Sub New(ByVal nextSink As IServerChannelSink)
        _nextSink = nextSink
    End Sub

    Public Function ProcessMessage(ByVal sinkStack As IServerChannelSinkStack, ByVal requestMsg As IMessage, ByVal requestHeaders As ITransportHeaders, ByVal requestStream As Stream, ByRef responseMsg As IMessage, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As Stream) As ServerProcessing Implements IServerChannelSink.ProcessMessage
        ' Stored before the call is forwarded, so the remoted method further down the chain can
        ' read it with CallContext.GetData; StandInServer.addCallBack reads it this way when a
        ' callback is handed over.
        CallContext.SetData("ClientIPAddress", requestHeaders(CommonTransportKeys.IPAddress))
        Return _nextSink.ProcessMessage(sinkStack, requestMsg, requestHeaders, requestStream, responseMsg, responseHeaders, responseStream)
    End Function

    Public Sub AsyncProcessResponse(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders, ByVal stream As Stream) Implements IServerChannelSink.AsyncProcessResponse
        ' The response is not read or changed here; it is handed back to the sink stack as it is.
        sinkStack.AsyncProcessResponse(msg, headers, stream)
    End Sub

    Public Function GetResponseStream(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders) As Stream Implements IServerChannelSink.GetResponseStream
        ' Returning Nothing offers no stream of this sink's own, so the response stream has to
        ' come from elsewhere in the chain.
        Return Nothing
    End Function

    Public ReadOnly Property NextChannelSink() As IServerChannelSink Implements IServerChannelSink.NextChannelSink
        Get
            Return _nextSink
        End Get
    End Property

    Public ReadOnly Property Properties() As IDictionary Implements IServerChannelSink.Properties
        Get
            Return Nothing
        End Get
    End Property

End Class
