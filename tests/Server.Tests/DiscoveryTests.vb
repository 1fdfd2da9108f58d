' S2, S3, S4: UDP discovery on the three channels; the reply carries the serial number of \Server\unitinfo.txt.
Public Class DiscoveryTests

    Private Shared ReadOnly strReply As String = "SPXACSTATION#UDP#AC1234#" & TestUnit.SN & "#" & TestUnit.VERSION

    <Fact>
    Public Sub InterfaceChannelAnswersOn3005()
        TestUnit.Prepare()
        UDPTestBroadcastInterface.LaunchInterfaceUdpThread()
        Assert.Equal(strReply, TestUnit.Discover(3004, 3005))
    End Sub

    <Fact>
    Public Sub ACSPCChannelAnswersOn3015()
        TestUnit.Prepare()
        UDPTestBroadcastACSPC.LaunchInterfaceUdpThread()
        Assert.Equal(strReply, TestUnit.Discover(3014, 3015))
    End Sub

    <Fact>
    Public Sub AsanetChannelAnswersOnItsSendPort()
        TestUnit.Prepare()
        UDPTestBroadcastAsanet.LaunchAsanetUdpThread()
        Assert.Equal(strReply, TestUnit.Discover(TestUnit.PORT_ASANET_UDP_LISTEN, TestUnit.PORT_ASANET_UDP_SEND))
    End Sub

End Class
