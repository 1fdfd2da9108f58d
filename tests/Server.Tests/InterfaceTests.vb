' S5, the Interface (IXTEVIO) TCP channel: a job packet becomes \Server\TaskIXTEVIODetails.txt and a job for
' the main application; the job's status (TODXP_MESSAGE) goes back to the client.
Public Class InterfaceTests

    Private Shared Function Client() As TcpClient
        TestUnit.Prepare()
        AsynchronousSocketListener.LaunchListeningInterface()
        Return TestUnit.Connect(TestUnit.PORT_INTERFACE_TCP, Function() AsynchronousSocketListener.handler)
    End Function

    <Fact>
    Public Sub JobPacketWritesTheTaskDetails()
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "SPXACSTATION;JOB;RECOVERY;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            ' OK once the main application got the job (MSG_AC_EU_LOGIC 96); ERROR while the coredll stand-in
            ' is not there to carry the message.
            Assert.StartsWith("SPXACSTATION;JOB;96;", TestUnit.ReadLine(cl))
            Assert.Equal(New String() {"Mario Rossi", "Fiat", "Panda", "AB123CD", "12000", "ZFA31200000123456"},
                         File.ReadAllLines("\Server\TaskIXTEVIODetails.txt"))

            TestUnit.SendLine(cl, "SPXACSTATION;JOB;TEA;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            Assert.Equal("SPXACSTATION;JOB;0;ERROR", TestUnit.ReadLine(cl))
        End Using
    End Sub

    <Fact>
    Public Sub JobStatusGoesBackToTheClient()
        File.WriteAllLines(PATH_APPLICATION & NF_IXTEVIO_XML, New String() {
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
        Using cl As TcpClient = Client()
            TestUnit.SendLine(cl, "SPXACSTATION;JOB;VACUUM;Mario Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456")
            Assert.StartsWith("SPXACSTATION;JOB;99;", TestUnit.ReadLine(cl))

            AsynchronousSocketListener.SendJobStatusToIXTEVIO("VUOTO", "PRC_START")
            Assert.Equal("TODXP_MESSAGE;VUOTO;PRC_START;", TestUnit.ReadLine(cl))
            AsynchronousSocketListener.SendJobStatusToIXTEVIO("VUOTO", "PRC_END")
            Assert.Equal("TODXP_MESSAGE;VUOTO;PRC_END;1", TestUnit.ReadLine(cl))
        End Using
    End Sub

End Class
