' N05: the companion server program asks the station whether an Asanet order still runs
' (MSG_AC_EU_LOGIC 91); the station's message window answers through ce_SendEventData, as coded.
Imports R1234YFapp

Public Class ServerProcessTests

    <Fact>
    Public Sub StatusRequestIsAnswered()
        Station.Run(Sub()
                        Station.Standby()
                        ServerSide.Start()
                        ServerSide.PostLogic(91)
                        Assert.True(ServerSide.Received("ASANET_NOT_RUNNING"))
                        gblnAsanetProcedure = True
                        ServerSide.PostLogic(91)
                        Assert.True(ServerSide.Received("ASANET_RUNNING"))
                        gblnAsanetProcedure = False
                    End Sub)
    End Sub

End Class
