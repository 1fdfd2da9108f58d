' N04: a job of the remote job station reaches the station as MSG_AC_EU_LOGIC 95-99 (IOMSG.DXP*). The
' job's vehicle is read from \Server\TaskIXTEVIODetails.txt as the server writes it; while a procedure
' runs a new job is answered busy; at the end the result page writes ResultIXTEVIO.xml and reports
' PRC_END, as wEsiti does.
Imports System.IO
Imports R1234YFapp

Public Class RemoteJobTests

    <Fact>
    Public Sub JobVehicleBusyAndResult()
        Using u As New Unit()
            ServerSide.Start()
            File.WriteAllLines(u.Host("Server/TaskIXTEVIODetails.txt"), New String() {"Rossi Mario", "Fiat", "Panda", "AB123CD", "12000", "ZFA31200000123456"})
            Dim cliente As String = "", marca As String = "", modello As String = "", targa As String = "", km As String = "", vin As String = ""
            app_GetTaskIXTEVIODetails(cliente, marca, modello, targa, km, vin)
            Assert.Equal({"Rossi Mario", "Fiat", "Panda", "AB123CD", "12000", "ZFA31200000123456"}, {cliente, marca, modello, targa, km, vin})

            ' The recovery of the job runs (not standby): a second job is answered busy.
            gPag = PAG.R00
            gblnIXTEVIOTask = True
            gstrTitleProcedure = PAG.RECUPERO.ToString()
            ServerSide.PostLogic(IOMSG.DXPEVAC)
            Assert.True(ServerSide.Received("TODXP_MESSAGE;RECUPERO;PRC_BUSY;"))

            ' Its end.
            app_IniSetup()
            gastrCliente(0) = cliente : gastrCliente(1) = marca : gastrCliente(2) = modello : gastrCliente(3) = targa : gastrCliente(4) = km
            app_IXTEVIOObject_WriteResultDataFile(PAG.RECUPERO)
            gstrPhaseProcedure = "PRC_END"
            app_SendIXTEVIOMessageToServerApp(False)
            Assert.True(ServerSide.Received("TODXP_MESSAGE;RECUPERO;PRC_END;"))
            Dim xml As String = File.ReadAllText(u.Host("NANDFlash/ac/ResultIXTEVIO.xml"))
            Assert.Contains("<REGISTRATION>AB123CD</REGISTRATION>", xml)
            Assert.Contains("RECOVERY", xml)
            gPag = PAG.init
            gblnIXTEVIOTask = False
        End Using
    End Sub

End Class
