''' <summary>
''' A server channel named in a remoting configuration records each caller's IP address.
''' </summary>
<Collection("stand-in")>
Public Class IpInjectorSinkTests

    ''' <summary>
    ''' Deriving from MarshalByRefObject lets the class be published at a URL and called through a
    ''' proxy.
    ''' </summary>
    Public Class IpReader
        Inherits MarshalByRefObject

        Public Function callerAddress() As String
            ' Reads the "ClientIPAddress" slot that the sink provider named in the configuration
            ' is meant to fill.
            Return CallContext.GetData("ClientIPAddress").ToString
        End Function
    End Class

    <Fact>
    Public Sub ServerChannelRecordsTheCallersAddress()
        Dim config As String = Path.GetTempFileName()
        File.WriteAllText(config, "<configuration><system.runtime.remoting><application><channels>" & _
            "<channel ref=""tcp"" name=""ipInjector"" port=""8400"" bindTo=""127.0.0.1""><serverProviders>" & _
            "<provider type=""BettingAssistantCom.IpInjectorSinkProvider, BettingAssistantComApplication"" />" & _
            "<formatter ref=""binary"" /></serverProviders></channel></channels></application></system.runtime.remoting></configuration>")
        RemotingConfiguration.Configure(config, False)
        ' Configure has already read the file, so the temp copy can be deleted at once.
        File.Delete(config)
        RemotingServices.Marshal(New IpReader, "ipReader")
        Dim reader As IpReader = Activator.GetObject(GetType(IpReader), "tcp://127.0.0.1:8400/ipReader")
        ' The call goes through the tcp URL, so the address the test expects is the loopback
        ' address.
        Assert.Equal("127.0.0.1", reader.callerAddress())
    End Sub

End Class
