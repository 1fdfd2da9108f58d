' S2, S3, S4: UDP discovery on the three channels; the reply carries the serial number of \Server\unitinfo.txt.
<Collection("Server")>
Public Class DiscoveryTests
    Private Const REPLY As String = "SPXACSTATION#UDP#AC1234#" & ServerUnit.SN & "#" & ServerUnit.VERSION

    Public Sub New(ByVal unit As ServerUnit)
    End Sub

    <Fact>
    Public Sub InterfaceChannelAnswersOn3005()
        UDPTestBroadcastInterface.LaunchInterfaceUdpThread()
        Assert.Equal(REPLY, Client.Discover(3004, 3005))
    End Sub

    <Fact>
    Public Sub ACSPCChannelAnswersOn3015()
        UDPTestBroadcastACSPC.LaunchInterfaceUdpThread()
        Assert.Equal(REPLY, Client.Discover(3014, 3015))
    End Sub

    ' A datagram without the discovery prefix is skipped; each one used to end a listening thread.
    <Fact>
    Public Sub OtherDatagramsLeaveInterfaceAndACSPCChannelsListening()
        UDPTestBroadcastInterface.LaunchInterfaceUdpThread()
        UDPTestBroadcastACSPC.LaunchInterfaceUdpThread()
        Using c As New UdpClient()
            Dim other As Byte() = Encoding.ASCII.GetBytes("HELLO")
            For i As Integer = 1 To 10
                c.Send(other, other.Length, New IPEndPoint(IPAddress.Loopback, 3004))
                c.Send(other, other.Length, New IPEndPoint(IPAddress.Loopback, 3014))
            Next
        End Using
        Assert.Equal(REPLY, Client.Discover(3004, 3005))
        Assert.Equal(REPLY, Client.Discover(3014, 3015))
    End Sub

    <Fact>
    Public Sub AsanetChannelAnswersOnItsSendPort()
        UDPTestBroadcastAsanet.LaunchAsanetUdpThread()
        Assert.Equal(REPLY, Client.Discover(ServerUnit.PORT_ASANET_UDP_LISTEN, ServerUnit.PORT_ASANET_UDP_SEND))
    End Sub

End Class
