' N04: a job of the remote job station, as the server program passes it on: the vehicle in
' \Server\TaskIXTEVIODetails.txt and MSG_AC_EU_LOGIC 96 (IOMSG.DXPRECOVERY). From standby the station
' starts the recovery with that vehicle and reports its phases to the server (TODXP_MESSAGE): started,
' busy for another job, ended with ResultIXTEVIO.xml written.
Imports System.IO
Imports System.Windows.Forms
Imports R1234YFapp

Public Class RemoteJobTests

    <Fact>
    Public Sub RecoveryJobStartsWithItsVehicleAndReportsItsPhases()
        Station.Run(Sub()
                        Station.Standby()
                        ServerSide.Start()
                        Station.Sensor("vehicle_refrigerant", "0.45")
                        Station.Sensor("vehicle_oil", "15")
                        Station.Sensor("airpurge_seconds", "4")
                        File.WriteAllLines(Station.Host("Server/TaskIXTEVIODetails.txt"), New String() {"Rossi Mario", "Fiat", "Panda", "AB123CD", "12000", "ZFA31200000123456"})
                        ServerSide.PostLogic(IOMSG.DXPRECOVERY)
                        Station.WaitPage(PAG.IUP)
                        Assert.True(ServerSide.Received("TODXP_MESSAGE;RECUPERO;PRC_START;"))
                        Assert.Contains("Rossi Mario|Fiat|Panda|AB123CD|12000|ZFA31200000123456", Station.Shown().Replace("|Marca|", "|").Replace("|Modello|", "|").Replace("|Targa|", "|").Replace("|Km|", "|").Replace("|VIN|", "|"))
                        Station.Wait(Function() False, 3.5)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.R00)
                        ServerSide.PostLogic(IOMSG.DXPEVAC)
                        Assert.True(ServerSide.Received("TODXP_MESSAGE;RECUPERO;PRC_BUSY;"))
                        Station.WaitPage(PAG.ESI, 30)
                        Assert.True(ServerSide.Received("TODXP_MESSAGE;RECUPERO;PRC_END;"))
                        Dim xml As String = File.ReadAllText(Station.Host("NANDFlash/ac/ResultIXTEVIO.xml"))
                        Assert.Contains("<REGISTRATION>AB123CD</REGISTRATION>", xml)
                        Assert.Contains("0.450", xml)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.STBY, 20)
                    End Sub)
    End Sub

End Class
