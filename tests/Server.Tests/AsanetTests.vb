' S6, the Asanet TCP channel: the order list for the main application's Asanet page, and the state of the
' order it runs. The main application's side is played through the messages it sends (ce_SendEventData).
<Collection("Server")>
Public Class AsanetTests
    Private Const ROW1 As String = "AB123CD;Fiat;Panda;312;0000;000;12000;ZFA31200000123456;4711;2;New;Herr;Max;Müller;Hauptstr. 1;Berlin;10115;030123;01.02.2024"
    Private Const ROW2 As String = "XY987ZZ;VW;Golf;1K;0603;AAB;80000;WVWZZZ1KZAW000001;4712;1;Active;Frau;Eva;Schmidt;Ring 2;Köln;50667;0221456;02.02.2024"
    Private ReadOnly unit As ServerUnit

    Public Sub New(ByVal unit As ServerUnit)
        Me.unit = unit
    End Sub

    Private Shared Function Connect() As TcpClient
        AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
        Return Client.Connect(ServerUnit.PORT_ASANET_TCP, Function() AsynchronousSocketListenerAsanet.handler)
    End Function

    <Fact>
    Public Sub OrderListLandsInAsanetServices()
        Using cl As TcpClient = Connect()
            MainAppWindow.SendEventData("ASANETLIST_REQUEST")
            Assert.Equal("ASANETLIST_REQUEST", Client.ReadLine(cl))
            Client.SendLine(cl, "ASANETLIST;2")
            Client.SendLine(cl, ROW1)
            Client.SendLine(cl, ROW2)
            Assert.Equal("ASANETLIST;2;OK", Client.ReadLine(cl))
            Dim astr As String() = File.ReadAllLines(unit.U.Host("NANDFlash/ac/AsanetServices.txt"))
            Assert.Equal(New String() {ROW1, ROW2}, astr)
            Assert.Equal(19, astr(0).Split(";"c).Length)
            Assert.True(Client.WaitFor(Function() unit.AppWindow.Seen(MSG_ASANET_SERVICES)))
        End Using
    End Sub

    <Fact>
    Public Sub OrderStateAndResultGoToTheClient()
        Dim strStop As String = unit.U.Host("NANDFlash/ac/4711_2.STOP")
        Using cl As TcpClient = Connect()
            ' The operator starts the order; the client takes it.
            MainAppWindow.SendEventData("4711/2;START")
            Assert.Equal("ORDERSTATE;4711/2;START", Client.ReadLine(cl))
            Assert.True(File.Exists(strStop))
            Client.SendLine(cl, "SELECT_ITEM_OK;4711/2")
            Assert.Equal("SELECT_ITEM_OK;4711/2;OK", Client.ReadLine(cl))
            Assert.True(Client.WaitFor(Function() unit.AppWindow.Seen(MSG_ASANET_SELECT_ITEM_OK)))
            ' Asked by MSG_ASANET_STATUS_PROGRAM, the main application still runs it.
            MainAppWindow.SendEventData("ASANET_RUNNING")
            Assert.Equal("ACUNITSTATE;4711/2;START", Client.ReadLine(cl))
            ' It writes the result (in \NANDFlash\AC\, as 001 spells it) and deletes the STOP mark; then it no
            ' longer runs the order.
            File.WriteAllText(unit.U.Host("NANDFlash/ac/4711_2_Y_AsanetResult.xml"), "<RESULTS VERSION=""5.0""/>")
            File.Delete(strStop)
            MainAppWindow.SendEventData("ASANET_NOT_RUNNING")
            Assert.Equal("ORDERSTATE;4711/2;END", Client.ReadLine(cl))
            Assert.Equal("ORDERRESULT;4711/2;Y;24", Client.ReadLine(cl))
            Assert.Equal("<RESULTS VERSION=""5.0""/>", Encoding.UTF8.GetString(Client.ReadBytes(cl, 24)))

            ' Started again, but the procedure ends without a result: the STOP mark is still there.
            MainAppWindow.SendEventData("4711/2;START")
            Assert.Equal("ORDERSTATE;4711/2;START", Client.ReadLine(cl))
            MainAppWindow.SendEventData("ASANET_NOT_RUNNING")
            Assert.Equal("ORDERSTATE;4711/2;STOP", Client.ReadLine(cl))
            Assert.False(File.Exists(strStop))

            ' The operator leaves the order before it runs.
            MainAppWindow.SendEventData("4712/1;START")
            Assert.Equal("ORDERSTATE;4712/1;START", Client.ReadLine(cl))
            MainAppWindow.SendEventData("4712/1;STOP")
            Assert.Equal("ORDERSTATE;4712/1;STOP", Client.ReadLine(cl))
            Assert.False(File.Exists(unit.U.Host("NANDFlash/ac/4712_1.STOP")))
        End Using
    End Sub

End Class
