' S5, the Interface (IXTEVIO) TCP channel: a job packet becomes \Server\TaskIXTEVIODetails.txt and a job for
' the main application (MSG_AC_EU_LOGIC); the job's status that the main application reports (TODXP_MESSAGE)
' goes back to the client.
<Collection("Server")>
Public Class InterfaceTests
    Private ReadOnly unit As ServerUnit

    Public Sub New(ByVal unit As ServerUnit)
        Me.unit = unit
    End Sub

    ''' <summary>
    ''' Starts the listener and returns a client only once AsynchronousSocketListener.handler has
    ''' taken this connection, so the packets below aren't sent early.
    ''' </summary>
    Private Shared Function Connect() As TcpClient
        AsynchronousSocketListener.LaunchListeningInterface()
        Return Client.Connect(ServerUnit.PORT_INTERFACE_TCP, Function() AsynchronousSocketListener.handler)
    End Function

    <Fact>
    Public Sub JobPacketWritesTheTaskDetailsAndStartsTheJob()
        Using cl As TcpClient = Connect()
            ' After JOB and the job type come six fields (name, make, model, plate, kilometres,
            ' VIN), which the server writes one per line in that order.
            Client.SendLine(cl, "SPXACSTATION;JOB;RECOVERY;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            ' The RECOVERY job is answered with code 96.
            Assert.Equal("SPXACSTATION;JOB;96;OK", Client.ReadLine(cl))
            Assert.Equal(New String() {"Mario Rossi", "Fiat", "Panda", "AB123CD", "12000", "ZFA31200000123456"},
                         File.ReadAllLines(unit.U.Host("Server/TaskIXTEVIODetails.txt")))
            ' The main application's window must see a MSG_AC_EU_LOGIC message whose WParam is
            ' MSG_IXTEVIO_RECOVERY.
            Assert.True(Client.WaitFor(Function() unit.AppWindow.Seen(MSG_IXTEVIO_RECOVERY)))

            Client.SendLine(cl, "SPXACSTATION;JOB;TEA;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            ' TEA is answered with code 0 and ERROR.
            Assert.Equal("SPXACSTATION;JOB;0;ERROR", Client.ReadLine(cl))
        End Using
    End Sub

    <Fact>
    Public Sub JobStatusGoesBackToTheClient()
        ' Written before the job, so that at PRC_END the server can read the RESULT attribute of
        ' the vacuum SUMMARY, here 1.
        File.WriteAllLines(unit.U.Host("NANDFlash/ac/ResultIXTEVIO.xml"), New String() {
            "<?xml version=""1.0"" encoding=""ISO-8859-1""?>",
            "<RESULTS VERSION=""5.0"">",
            "  <RESULT OBJECT=""AIRCONDITION"">",
            "    <SECTION OBJECT=""VACUUM"">",
            "      <TITLE>Vuoto</TITLE>",
            "      <MEAS OBJECT=""TIME"">",
            "        <TITLE>Tempo di vuoto</TITLE>",
            "        <VALUE TYPE=""TIME"" UNIT=""TIME"">00:15:00</VALUE>",
            "      </MEAS>",
            "      <SUMMARY>",
            "        <MEAS OBJECT=""VACUUM"">",
            "          <TITLE>Esito vuoto</TITLE>",
            "          <VALUE RESULT=""1""></VALUE>",
            "        </MEAS>",
            "      </SUMMARY>",
            "    </SECTION>",
            "  </RESULT>",
            "</RESULTS>"})
        Using cl As TcpClient = Connect()
            Client.SendLine(cl, "SPXACSTATION;JOB;VACUUM;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            ' VACUUM is answered with code 99.
            Assert.Equal("SPXACSTATION;JOB;99;OK", Client.ReadLine(cl))

            ' What 001's app_SendIXTEVIOMessageToServerApp sends.
            MainAppWindow.SendEventData("TODXP_MESSAGE;VUOTO;PRC_START;")
            ' PRC_START is passed to the client unchanged.
            Assert.Equal("TODXP_MESSAGE;VUOTO;PRC_START;", Client.ReadLine(cl))
            ' A job sent meanwhile is refused as busy; the running job's result stays its own.
            Client.SendLine(cl, "SPXACSTATION;JOB;RECOVERY;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            ' The reply still reads 96;OK, so the refusal shows only in what follows: the PRC_END
            ' line still carries the vacuum result.
            Assert.Equal("SPXACSTATION;JOB;96;OK", Client.ReadLine(cl))
            MainAppWindow.SendEventData("TODXP_MESSAGE;VUOTO;PRC_BUSY;")
            Assert.Equal("TODXP_MESSAGE;VUOTO;PRC_BUSY;", Client.ReadLine(cl))
            MainAppWindow.SendEventData("TODXP_MESSAGE;VUOTO;PRC_END;")
            ' At PRC_END the RESULT from ResultIXTEVIO.xml is put after the last semicolon:
            ' "TODXP_MESSAGE;VUOTO;PRC_END;" plus "1".
            Assert.Equal("TODXP_MESSAGE;VUOTO;PRC_END;1", Client.ReadLine(cl))
        End Using
    End Sub

End Class
