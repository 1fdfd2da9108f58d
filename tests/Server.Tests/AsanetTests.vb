' S6, the Asanet TCP channel: the order list for the main application, and the state of the order it runs.
Public Class AsanetTests

    Private Const ROW1 As String = "AB123CD;Fiat;Panda;312;0000;000;12000;ZFA31200000123456;4711;2;New;Herr;Max;Müller;Hauptstr. 1;Berlin;10115;030123;01.02.2024"
    Private Const ROW2 As String = "XY987ZZ;VW;Golf;1K;0603;AAB;80000;WVWZZZ1KZAW000001;4712;1;Active;Frau;Eva;Schmidt;Ring 2;Köln;50667;0221456;02.02.2024"

    Private Shared Function Client() As TcpClient
        TestUnit.Prepare()
        AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
        Return TestUnit.Connect(TestUnit.PORT_ASANET_TCP, Function() AsynchronousSocketListenerAsanet.handler)
    End Function

    <Fact>
    Public Sub OrderListLandsInAsanetServices()
        Using cl As TcpClient = Client()
            AsynchronousSocketListenerAsanet.SendRequestAsaList()
            Assert.Equal("ASANETLIST_REQUEST", TestUnit.ReadLine(cl))
            TestUnit.SendLine(cl, "ASANETLIST;2")
            TestUnit.SendLine(cl, ROW1)
            TestUnit.SendLine(cl, ROW2)
            ' OK once the main application was told (MSG_AC_EU_LOGIC 93); ERROR while the coredll stand-in is
            ' not there to carry the message.
            Assert.StartsWith("ASANETLIST;2;", TestUnit.ReadLine(cl))
            Dim astr As String() = File.ReadAllLines(PATH_APPLICATION & "AsanetServices.txt")
            Assert.Equal(New String() {ROW1, ROW2}, astr)
            Assert.Equal(19, astr(0).Split(";"c).Length)
        End Using
    End Sub

    <Fact>
    Public Sub OrderStateAndResultGoToTheClient()
        Dim strStop As String = PATH_APPLICATION & "4711_2.STOP"
        Dim strResult As String = PATH_APPLICATION & "4711_2_Y_AsanetResult.xml"
        Using cl As TcpClient = Client()
            ' The main application starts the order: "4711/2;START" (fmsgWindow keeps the order).
            gstrOrderTest = "4711/2"
            AsynchronousSocketListenerAsanet.SendOrderState("4711/2", "START")
            Assert.Equal("ORDERSTATE;4711/2;START", TestUnit.ReadLine(cl))
            Assert.True(File.Exists(strStop))
            ' ASANET_RUNNING
            AsynchronousSocketListenerAsanet.SendOrderACUnitState(gstrOrderTest, "START")
            Assert.Equal("ACUNITSTATE;4711/2;START", TestUnit.ReadLine(cl))
            ' The main application writes the result and deletes the STOP mark, then answers ASANET_NOT_RUNNING.
            File.WriteAllText(strResult, "<RESULTS VERSION=""5.0""/>")
            File.Delete(strStop)
            AsynchronousSocketListenerAsanet.ManageSTOPEvent()
            Assert.Equal("ORDERSTATE;4711/2;END", TestUnit.ReadLine(cl))
            Assert.Equal("ORDERRESULT;4711/2;Y;24", TestUnit.ReadLine(cl))
            Assert.Equal("<RESULTS VERSION=""5.0""/>", Encoding.UTF8.GetString(TestUnit.ReadBytes(cl, 24)))
            Assert.Equal("", gstrOrderTest)

            ' Started again, but the procedure ends without a result: the mark is still there.
            gstrOrderTest = "4711/2"
            AsynchronousSocketListenerAsanet.SendOrderState("4711/2", "START")
            Assert.Equal("ORDERSTATE;4711/2;START", TestUnit.ReadLine(cl))
            AsynchronousSocketListenerAsanet.ManageSTOPEvent()
            Assert.Equal("ORDERSTATE;4711/2;STOP", TestUnit.ReadLine(cl))
            Assert.False(File.Exists(strStop))
        End Using
    End Sub

End Class
